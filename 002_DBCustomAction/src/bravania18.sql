-- The bravania18 database: tables, the site owner, the top unit and the root course (id 1, under
-- which the course trees hang), and the stored procedures that the
-- site calls. The setup lays it at c:\sql\bravania18_data.mdf, where BCustomAction attaches it.
-- The site owner signs in as system with the password system and changes it on the site.

CREATE TABLE [user] (id nvarchar(20) NOT NULL PRIMARY KEY, password varchar(50) NULL, dwid bigint NOT NULL,
  name nvarchar(12) NULL, sj varchar(20) NULL, email nvarchar(50) NULL, business nvarchar(10) NULL,
  tkgl bit NOT NULL DEFAULT 0, ksgl bit NOT NULL DEFAULT 0, kcgl bit NOT NULL DEFAULT 0, cjks bit NOT NULL DEFAULT 0,
  zjgl bit NOT NULL DEFAULT 0, yhgl bit NOT NULL DEFAULT 0)
GO
CREATE TABLE dw (id bigint IDENTITY(1,1) PRIMARY KEY, dwmc nvarchar(255) NOT NULL, bdwdm bigint NOT NULL, adm nvarchar(20) NULL)
GO
CREATE TABLE kcxx (id bigint IDENTITY(1,1) PRIMARY KEY, dwmc nvarchar(255) NOT NULL, bdwdm bigint NOT NULL, adm nvarchar(20) NULL)
GO
CREATE TABLE exam_paper (id bigint IDENTITY(1,1) PRIMARY KEY, biaoti nvarchar(428) NOT NULL, zz nvarchar(20) NOT NULL,
  kcid bigint NOT NULL, mink smallint NOT NULL, maxk smallint NOT NULL, sjjg ntext NOT NULL,
  creat_time datetime NOT NULL DEFAULT getdate(), fz real NULL)
GO
CREATE TABLE tt0 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL,
  a nvarchar(450) NULL, b nvarchar(450) NULL, c nvarchar(450) NULL, d nvarchar(450) NULL, e nvarchar(450) NULL, f nvarchar(450) NULL, da char(1) NULL)
GO
CREATE TABLE tt1 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL,
  a nvarchar(450) NULL, b nvarchar(450) NULL, c nvarchar(450) NULL, d nvarchar(450) NULL, e nvarchar(450) NULL, f nvarchar(450) NULL, da varchar(6) NULL)
GO
CREATE TABLE tt2 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL, gz nvarchar(1000) NULL, kuohao int NOT NULL DEFAULT 0)
GO
CREATE TABLE tt3 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL, da bit NOT NULL DEFAULT 0)
GO
CREATE TABLE tt4 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL, da ntext NULL)
GO
CREATE TABLE tt5 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL,
  a nvarchar(450) NULL, b nvarchar(450) NULL, c nvarchar(450) NULL, d nvarchar(450) NULL, da char(1) NULL)
GO
CREATE TABLE tt6 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NULL)
GO
CREATE TABLE tt7 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NULL)
GO
CREATE TABLE tt8 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, nr ntext NULL)
GO
CREATE TABLE t0 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL,
  a nvarchar(450) NULL, b nvarchar(450) NULL, c nvarchar(450) NULL, d nvarchar(450) NULL, e nvarchar(450) NULL, f nvarchar(450) NULL, da char(1) NULL,
  mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0, zrenshu int NOT NULL DEFAULT 0, crenshu int NOT NULL DEFAULT 0)
GO
CREATE TABLE t1 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL,
  a nvarchar(450) NULL, b nvarchar(450) NULL, c nvarchar(450) NULL, d nvarchar(450) NULL, e nvarchar(450) NULL, f nvarchar(450) NULL, da varchar(6) NULL,
  mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0, zrenshu int NOT NULL DEFAULT 0, crenshu int NOT NULL DEFAULT 0)
GO
CREATE TABLE t2 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL, gz nvarchar(1000) NULL, kuohao int NOT NULL DEFAULT 0,
  mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0, zrenshu int NOT NULL DEFAULT 0, crenshu int NOT NULL DEFAULT 0)
GO
CREATE TABLE t3 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL, da bit NOT NULL DEFAULT 0,
  mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0, zrenshu int NOT NULL DEFAULT 0, crenshu int NOT NULL DEFAULT 0)
GO
CREATE TABLE t4 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL, da ntext NULL,
  mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0, zrenshu int NOT NULL DEFAULT 0, crenshu int NOT NULL DEFAULT 0)
GO
CREATE TABLE t5 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL,
  a nvarchar(450) NULL, b nvarchar(450) NULL, c nvarchar(450) NULL, d nvarchar(450) NULL, da char(1) NULL,
  mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0, zrenshu int NOT NULL DEFAULT 0, crenshu int NOT NULL DEFAULT 0)
GO
CREATE TABLE t6 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NULL, mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0)
GO
CREATE TABLE t7 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NULL, mink smallint NOT NULL, maxk smallint NOT NULL, difficulty tinyint NOT NULL DEFAULT 0)
GO
CREATE TABLE t8 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, nr nvarchar(440) NULL, [text] ntext NULL, [key] ntext NULL,
  mink smallint NOT NULL, maxk smallint NOT NULL)
GO
CREATE TABLE exam (dh nvarchar(50) NOT NULL PRIMARY KEY, zz nvarchar(20) NOT NULL, dwid bigint NOT NULL, kksj datetime NOT NULL,
  jssj smalldatetime NOT NULL, sc smallint NULL, jc bit NOT NULL DEFAULT 0, kh1 nvarchar(20) NULL, kh2 nvarchar(20) NULL,
  dsh char(1) NULL, [local] bit NOT NULL DEFAULT 0, path nvarchar(150) NULL)
GO
CREATE TABLE chengji (examid nvarchar(50) NOT NULL, ksid nvarchar(20) NOT NULL, cj real NULL,
  jiaojuan bit NOT NULL DEFAULT 0, jjsj datetime NULL, PRIMARY KEY (examid, ksid))
GO
CREATE TABLE totalerror (examid nvarchar(50) NOT NULL, tx char(1) NOT NULL, stid bigint NOT NULL, [count] int NOT NULL DEFAULT 0)
GO
CREATE TABLE sms (id bigint IDENTITY(1,1) PRIMARY KEY, uid nvarchar(20) NOT NULL, fromUid nvarchar(20) NOT NULL, msg nvarchar(900) NOT NULL,
  ifRead bit NOT NULL DEFAULT 0, sendTime datetime NOT NULL DEFAULT getdate())
GO
CREATE TABLE [group] (examid nvarchar(50) NOT NULL, userid nvarchar(20) NOT NULL, groupNo int NOT NULL, PRIMARY KEY (examid, userid))
GO
CREATE TABLE CheckPaper (ExamId nvarchar(50) NOT NULL, GroupNo int NOT NULL, KeyId nvarchar(50) NOT NULL)
GO
CREATE TABLE CheckedPaper (ExamId nvarchar(50) NOT NULL, UserId nvarchar(20) NOT NULL, GroupNo int NOT NULL, Finished bit NOT NULL DEFAULT 0)
GO
INSERT dw (dwmc, bdwdm) VALUES (N'单位', 0)
INSERT [user] (id, password, dwid, name, tkgl, ksgl, kcgl, cjks, zjgl) VALUES ('system', '54B53072540EEEB8F8E9343E71F28176', 1, 'system', 1, 1, 1, 1, 1)
UPDATE dw SET adm = 'system' WHERE id = 1
INSERT kcxx (dwmc, bdwdm) VALUES (N'科目信息', 0)
GO

-- Users, units and courses
CREATE PROCEDURE dbo.updatekeyword @user nvarchar(50), @old varchar(50), @new varchar(50), @finish bit OUTPUT
AS
UPDATE [user] SET password = @new WHERE id = @user AND password = @old
IF @@ROWCOUNT > 0 SET @finish = 1 ELSE SET @finish = 0
GO
CREATE PROCEDURE dbo.insertuser @dwid bigint, @user nvarchar(20), @name nvarchar(12) = NULL, @pwd varchar(50),
  @ksgl bit = 0, @zjgl bit = 0, @dwgl bit = 0, @tkgl bit = 0, @kcgl bit = 0, @cjks bit = 0, @sj varchar(20) = NULL,
  @email nvarchar(50) = NULL, @finish bit OUTPUT, @business nvarchar(10) = NULL, @optionUser nvarchar(20) = NULL
AS
IF EXISTS (SELECT id FROM [user] WHERE id = @user)
BEGIN
  SET @finish = 0
  RETURN
END
INSERT [user] (id, password, dwid, name, sj, email, business, tkgl, ksgl, kcgl, cjks, zjgl)
SELECT @user, @pwd, @dwid, @name, @sj, @email, @business, @tkgl, @ksgl, @kcgl, @cjks, @zjgl FROM dw WHERE id = @dwid AND adm = @optionUser
SET @finish = 1
GO
CREATE PROCEDURE dbo.deleteuser @user nvarchar(20), @adm nvarchar(20)
AS
DELETE FROM [user] WHERE id = @user AND dwid IN (SELECT id FROM dw WHERE adm = @adm)
GO
CREATE PROCEDURE dbo.alluser @dwid bigint
AS
SELECT u.id, u.password, u.name, u.sj, u.email, u.business, u.dwid, dw.dwmc, u.tkgl, u.ksgl, u.kcgl, u.cjks, u.zjgl, u.yhgl, 0 AS dwgl
FROM [user] u JOIN dw ON dw.id = u.dwid WHERE u.dwid = @dwid ORDER BY u.id
GO
CREATE PROCEDURE dbo.updateuser @user nvarchar(20), @pwd varchar(50), @adm nvarchar(20)
AS
UPDATE [user] SET password = @pwd WHERE id = @user AND dwid IN (SELECT id FROM dw WHERE adm = @adm)
GO
CREATE PROCEDURE dbo.updateuserdata @optionUser nvarchar(20), @dwid bigint, @user nvarchar(20), @name nvarchar(12) = NULL,
  @ksgl bit = 0, @zjgl bit = 0, @business nvarchar(10) = NULL, @cjks bit = 0, @sj varchar(20) = NULL, @email nvarchar(50) = NULL
AS
UPDATE [user] SET name = @name, ksgl = @ksgl, zjgl = @zjgl, cjks = @cjks, sj = @sj, email = @email, business = @business
WHERE id = @user AND dwid = @dwid AND dwid IN (SELECT id FROM dw WHERE adm = @optionUser)
GO
CREATE PROCEDURE dbo.allksh @dwid bigint
AS
SELECT id AS [用户名], name AS [姓名], business AS [职务] FROM [user] WHERE dwid = @dwid AND cjks = 1 ORDER BY id
GO
CREATE PROCEDURE dbo.treedw
AS
SELECT id, dwmc, bdwdm, adm FROM dw ORDER BY id
GO
CREATE PROCEDURE dbo.NewInsertdw @dwmc nvarchar(255), @bdwdm bigint
AS
INSERT dw (dwmc, bdwdm) VALUES (@dwmc, @bdwdm)
GO
CREATE PROCEDURE dbo.deldw @id bigint
AS
IF EXISTS (SELECT id FROM dw WHERE bdwdm = @id) OR EXISTS (SELECT id FROM [user] WHERE dwid = @id)
BEGIN
  RAISERROR('The unit %d still holds units or users.', 16, 1, @id)
  RETURN
END
DELETE FROM dw WHERE id = @id
GO
CREATE PROCEDURE dbo.rendw @dwmc nvarchar(255), @id bigint
AS
UPDATE dw SET dwmc = @dwmc WHERE id = @id
GO
CREATE PROCEDURE dbo.updwadm @adm nvarchar(20), @id bigint
AS
IF NOT EXISTS (SELECT id FROM [user] WHERE id = @adm)
BEGIN
  RAISERROR('The user %s does not exist.', 16, 1, @adm)
  RETURN
END
UPDATE dw SET adm = @adm WHERE id = @id
GO
CREATE PROCEDURE dbo.dwlj @bdwdm bigint
AS
SELECT dwmc, bdwdm FROM dw WHERE id = @bdwdm
GO
CREATE PROCEDURE dbo.updatadwmc @newname nvarchar(250)
AS
UPDATE dw SET dwmc = @newname WHERE id = 1
GO
CREATE PROCEDURE dbo.treekc
AS
SELECT id, dwmc, bdwdm, adm FROM kcxx ORDER BY id
GO
CREATE PROCEDURE dbo.kctree
AS
SELECT id AS NODEID, dwmc AS NODENAME, bdwdm AS PARENTID FROM kcxx ORDER BY id
GO
CREATE PROCEDURE dbo.NewInsertkcxx @dwmc nvarchar(255), @bdwdm bigint
AS
INSERT kcxx (dwmc, bdwdm) VALUES (@dwmc, @bdwdm)
GO
CREATE PROCEDURE dbo.delkc @user nvarchar(20), @kcid bigint
AS
IF EXISTS (SELECT id FROM kcxx WHERE bdwdm = @kcid) OR EXISTS (SELECT id FROM exam_paper WHERE kcid = @kcid)
  OR EXISTS (SELECT id FROM t0 WHERE kemu = @kcid) OR EXISTS (SELECT id FROM t1 WHERE kemu = @kcid)
  OR EXISTS (SELECT id FROM t2 WHERE kemu = @kcid) OR EXISTS (SELECT id FROM t3 WHERE kemu = @kcid)
  OR EXISTS (SELECT id FROM t4 WHERE kemu = @kcid) OR EXISTS (SELECT id FROM t5 WHERE kemu = @kcid)
  OR EXISTS (SELECT id FROM t8 WHERE kemu = @kcid)
BEGIN
  RAISERROR('The course %d still holds courses, papers or questions.', 16, 1, @kcid)
  RETURN
END
DELETE FROM kcxx WHERE id = @kcid
GO
CREATE PROCEDURE dbo.renkcxx @dwmc nvarchar(255), @id bigint
AS
UPDATE kcxx SET dwmc = @dwmc WHERE id = @id
GO
CREATE PROCEDURE dbo.upkcadm @adm nvarchar(20), @id bigint
AS
IF NOT EXISTS (SELECT id FROM [user] WHERE id = @adm)
BEGIN
  RAISERROR('The user %s does not exist.', 16, 1, @adm)
  RETURN
END
UPDATE kcxx SET adm = @adm WHERE id = @id
GO
CREATE PROCEDURE dbo.sl_kcxx_adm @id bigint
AS
SELECT adm FROM kcxx WHERE id = @id
GO

-- Papers and their questions
CREATE PROCEDURE dbo.insertsj @kcid bigint, @title nvarchar(428), @author nvarchar(20), @mink smallint, @maxk smallint, @sjid bigint OUTPUT
AS
IF EXISTS (SELECT id FROM exam_paper WHERE biaoti = @title AND zz = @author)
BEGIN
  SET @sjid = NULL
  RETURN
END
INSERT exam_paper (kcid, biaoti, zz, mink, maxk, sjjg) VALUES (@kcid, @title, @author, @mink, @maxk, '<paper><main></main></paper>')
SET @sjid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.sjlist @zz nvarchar(20)
AS
SELECT id, biaoti, creat_time, fz FROM exam_paper WHERE zz = @zz ORDER BY id
GO
CREATE PROCEDURE dbo.delpaper @papername bigint, @author nvarchar(50)
AS
IF NOT EXISTS (SELECT id FROM exam_paper WHERE id = @papername AND zz = @author) RETURN
DELETE FROM tt0 WHERE sjid = @papername
DELETE FROM tt1 WHERE sjid = @papername
DELETE FROM tt2 WHERE sjid = @papername
DELETE FROM tt3 WHERE sjid = @papername
DELETE FROM tt4 WHERE sjid = @papername
DELETE FROM tt5 WHERE sjid = @papername
DELETE FROM tt8 WHERE sjid = @papername
DELETE FROM exam_paper WHERE id = @papername
GO
CREATE PROCEDURE dbo.sjtitle @sjid bigint, @title nvarchar(50) OUTPUT
AS
SELECT @title = biaoti FROM exam_paper WHERE id = @sjid
GO
CREATE PROCEDURE dbo.sjzz @sjid bigint, @zz nvarchar(20) OUTPUT
AS
SELECT @zz = zz FROM exam_paper WHERE id = @sjid
GO
CREATE PROCEDURE dbo.sjxx @sjid bigint, @title nvarchar(50) OUTPUT, @kcid bigint OUTPUT, @mink smallint OUTPUT, @maxk smallint OUTPUT
AS
SELECT @title = biaoti, @kcid = kcid, @mink = mink, @maxk = maxk FROM exam_paper WHERE id = @sjid
GO
CREATE PROCEDURE dbo.sjmsg @sjid bigint
AS
SELECT kcid, biaoti, zz, sjjg, mink, maxk FROM exam_paper WHERE id = @sjid
GO
CREATE PROCEDURE dbo.paperstru @sjid bigint
AS
SELECT sjjg FROM exam_paper WHERE id = @sjid
GO
CREATE PROCEDURE dbo.updatesjjg @sjid bigint, @sjjg ntext
AS
UPDATE exam_paper SET sjjg = @sjjg WHERE id = @sjid
GO
CREATE PROCEDURE dbo.paperkey @sjid bigint, @author nvarchar(20)
AS
SELECT sjjg FROM exam_paper WHERE id = @sjid AND zz = @author
GO
CREATE PROCEDURE dbo.selectst0 @sjid bigint, @stid bigint
AS
SELECT timu, a, b, c, d, e, f, da FROM tt0 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.selectst1 @sjid bigint, @stid bigint
AS
SELECT timu, a, b, c, d, e, f, da FROM tt1 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.selectst2 @sjid bigint, @stid bigint
AS
SELECT timu, gz FROM tt2 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.selectst3 @sjid bigint, @stid bigint
AS
SELECT timu, da FROM tt3 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.selectst4 @sjid bigint, @stid bigint
AS
SELECT timu, da FROM tt4 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.selectst5 @sjid bigint, @stid bigint
AS
SELECT a, b, c, d, da FROM tt5 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.selectst8 @sjid bigint, @stid bigint
AS
SELECT nr FROM tt8 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.sl_tt4_More @sjid bigint, @stid bigint
AS
SELECT timu, da FROM tt4 WHERE id = @stid AND sjid = @sjid
GO
CREATE PROCEDURE dbo.insertst0 @sjid bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key char(1), @stid bigint OUTPUT
AS
INSERT tt0 (sjid, timu, a, b, c, d, e, f, da) VALUES (@sjid, @timu, @a, @b, @c, @d, @e, @f, @key)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.insertst1 @sjid bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key varchar(6), @stid bigint OUTPUT
AS
INSERT tt1 (sjid, timu, a, b, c, d, e, f, da) VALUES (@sjid, @timu, @a, @b, @c, @d, @e, @f, @key)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.insertst2 @sjid bigint, @timu nvarchar(450), @rule nvarchar(1000) = NULL, @kuohao int, @stid bigint OUTPUT
AS
INSERT tt2 (sjid, timu, gz, kuohao) VALUES (@sjid, @timu, @rule, @kuohao)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.insertst3 @sjid bigint, @timu nvarchar(450), @key bit, @stid bigint OUTPUT
AS
INSERT tt3 (sjid, timu, da) VALUES (@sjid, @timu, @key)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.insertst4 @sjid bigint, @timu nvarchar(450), @key ntext = NULL, @stid bigint OUTPUT
AS
INSERT tt4 (sjid, timu, da) VALUES (@sjid, @timu, @key)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.insertst5 @sjid bigint, @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL, @d nvarchar(450) = NULL,
  @key char(1), @stid bigint OUTPUT
AS
INSERT tt5 (sjid, a, b, c, d, da) VALUES (@sjid, @a, @b, @c, @d, @key)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.insertst8 @sjid bigint, @timu ntext, @stid bigint OUTPUT
AS
INSERT tt8 (sjid, nr) VALUES (@sjid, @timu)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.entertt0 @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key char(1), @sjid bigint, @stid bigint OUTPUT
AS
EXEC dbo.insertst0 @sjid = @sjid, @timu = @timu, @a = @a, @b = @b, @c = @c, @d = @d, @e = @e, @f = @f, @key = @key, @stid = @stid OUTPUT
GO
CREATE PROCEDURE dbo.entertt1 @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key varchar(6), @sjid bigint, @stid bigint OUTPUT
AS
EXEC dbo.insertst1 @sjid = @sjid, @timu = @timu, @a = @a, @b = @b, @c = @c, @d = @d, @e = @e, @f = @f, @key = @key, @stid = @stid OUTPUT
GO
CREATE PROCEDURE dbo.entertt2 @timu nvarchar(450), @sjid bigint, @stid bigint OUTPUT, @rule nvarchar(1000) = NULL, @kuohao int
AS
EXEC dbo.insertst2 @sjid = @sjid, @timu = @timu, @rule = @rule, @kuohao = @kuohao, @stid = @stid OUTPUT
GO
CREATE PROCEDURE dbo.entertt3 @timu nvarchar(450), @key bit, @sjid bigint, @stid bigint OUTPUT
AS
EXEC dbo.insertst3 @sjid = @sjid, @timu = @timu, @key = @key, @stid = @stid OUTPUT
GO
CREATE PROCEDURE dbo.entertt5 @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL, @d nvarchar(450) = NULL,
  @key char(1), @sjid bigint, @stid bigint OUTPUT
AS
EXEC dbo.insertst5 @sjid = @sjid, @a = @a, @b = @b, @c = @c, @d = @d, @key = @key, @stid = @stid OUTPUT
GO
CREATE PROCEDURE dbo.in_tt4 @timu nvarchar(450), @key ntext = NULL, @sjid bigint, @stid bigint OUTPUT
AS
EXEC dbo.insertst4 @sjid = @sjid, @timu = @timu, @key = @key, @stid = @stid OUTPUT
GO
CREATE PROCEDURE dbo.updatest0 @sjid bigint, @id bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL,
  @c nvarchar(450) = NULL, @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @da char(1)
AS
UPDATE tt0 SET timu = @timu, a = @a, b = @b, c = @c, d = @d, e = @e, f = @f, da = @da WHERE id = @id AND sjid = @sjid
GO
CREATE PROCEDURE dbo.updatest1 @sjid bigint, @id bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL,
  @c nvarchar(450) = NULL, @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @da varchar(6)
AS
UPDATE tt1 SET timu = @timu, a = @a, b = @b, c = @c, d = @d, e = @e, f = @f, da = @da WHERE id = @id AND sjid = @sjid
GO
CREATE PROCEDURE dbo.updatest2 @sjid bigint, @rule nvarchar(1000) = NULL, @id bigint, @timu nvarchar(450), @kuohao int
AS
UPDATE tt2 SET timu = @timu, gz = @rule, kuohao = @kuohao WHERE id = @id AND sjid = @sjid
GO
CREATE PROCEDURE dbo.updatest3 @sjid bigint, @id bigint, @timu nvarchar(450), @da bit
AS
UPDATE tt3 SET timu = @timu, da = @da WHERE id = @id AND sjid = @sjid
GO
CREATE PROCEDURE dbo.updatest4 @sjid bigint, @id bigint, @timu nvarchar(450), @da ntext = NULL
AS
UPDATE tt4 SET timu = @timu, da = @da WHERE id = @id AND sjid = @sjid
GO
CREATE PROCEDURE dbo.updatest5 @sjid bigint, @id bigint, @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @da char(1)
AS
UPDATE tt5 SET a = @a, b = @b, c = @c, d = @d, da = @da WHERE id = @id AND sjid = @sjid
GO
CREATE PROCEDURE dbo.updatest8 @sjid bigint, @id bigint, @timu ntext
AS
UPDATE tt8 SET nr = @timu WHERE id = @id AND sjid = @sjid
GO
CREATE PROCEDURE dbo.deletest0 @sjid bigint, @stid bigint, @zz nvarchar(20)
AS
DELETE FROM tt0 WHERE id = @stid AND sjid = @sjid AND sjid IN (SELECT id FROM exam_paper WHERE zz = @zz)
GO
CREATE PROCEDURE dbo.deletest1 @sjid bigint, @stid bigint, @zz nvarchar(20)
AS
DELETE FROM tt1 WHERE id = @stid AND sjid = @sjid AND sjid IN (SELECT id FROM exam_paper WHERE zz = @zz)
GO
CREATE PROCEDURE dbo.deletest2 @sjid bigint, @stid bigint, @zz nvarchar(20)
AS
DELETE FROM tt2 WHERE id = @stid AND sjid = @sjid AND sjid IN (SELECT id FROM exam_paper WHERE zz = @zz)
GO
CREATE PROCEDURE dbo.deletest3 @sjid bigint, @stid bigint, @zz nvarchar(20)
AS
DELETE FROM tt3 WHERE id = @stid AND sjid = @sjid AND sjid IN (SELECT id FROM exam_paper WHERE zz = @zz)
GO
CREATE PROCEDURE dbo.deletest4 @sjid bigint, @stid bigint, @zz nvarchar(20)
AS
DELETE FROM tt4 WHERE id = @stid AND sjid = @sjid AND sjid IN (SELECT id FROM exam_paper WHERE zz = @zz)
GO
CREATE PROCEDURE dbo.deletest5 @sjid bigint, @stid bigint, @zz nvarchar(20)
AS
DELETE FROM tt5 WHERE id = @stid AND sjid = @sjid AND sjid IN (SELECT id FROM exam_paper WHERE zz = @zz)
GO
CREATE PROCEDURE dbo.deletest8 @sjid bigint, @stid bigint, @zz nvarchar(20)
AS
DELETE FROM tt8 WHERE id = @stid AND sjid = @sjid AND sjid IN (SELECT id FROM exam_paper WHERE zz = @zz)
GO
CREATE PROCEDURE dbo.autoinsertst0 @stid bigint OUTPUT, @sjid bigint, @rnid bigint
AS
INSERT tt0 (sjid, timu, a, b, c, d, e, f, da) SELECT @sjid, timu, a, b, c, d, e, f, da FROM t0 WHERE id = @rnid
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.autoinsertst1 @stid bigint OUTPUT, @sjid bigint, @rnid bigint
AS
INSERT tt1 (sjid, timu, a, b, c, d, e, f, da) SELECT @sjid, timu, a, b, c, d, e, f, da FROM t1 WHERE id = @rnid
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.autoinsertst2 @stid bigint OUTPUT, @sjid bigint, @rnid bigint, @kuohao smallint = 0 OUTPUT
AS
INSERT tt2 (sjid, timu, gz, kuohao) SELECT @sjid, timu, gz, kuohao FROM t2 WHERE id = @rnid
SET @stid = SCOPE_IDENTITY()
SELECT @kuohao = kuohao FROM t2 WHERE id = @rnid
GO
CREATE PROCEDURE dbo.autoinsertst3 @stid bigint OUTPUT, @sjid bigint, @rnid bigint
AS
INSERT tt3 (sjid, timu, da) SELECT @sjid, timu, da FROM t3 WHERE id = @rnid
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.autoinsertst5 @stid bigint OUTPUT, @sjid bigint, @rnid bigint
AS
INSERT tt5 (sjid, a, b, c, d, da) SELECT @sjid, a, b, c, d, da FROM t5 WHERE id = @rnid
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.autoinsertst8 @sjid bigint, @text ntext, @stid bigint OUTPUT
AS
INSERT tt8 (sjid, nr) VALUES (@sjid, @text)
SET @stid = SCOPE_IDENTITY()
GO
CREATE PROCEDURE dbo.sl_t0_Ranid @count bigint, @nandu tinyint, @mink smallint, @maxk smallint, @kcid bigint
AS
SELECT TOP (@count) id FROM t0 WHERE kemu = @kcid AND difficulty = @nandu AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t1_Ranid @count bigint, @nandu tinyint, @mink smallint, @maxk smallint, @kcid bigint
AS
SELECT TOP (@count) id FROM t1 WHERE kemu = @kcid AND difficulty = @nandu AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t2_Ranid @count bigint, @nandu tinyint, @mink smallint, @maxk smallint, @kcid bigint
AS
SELECT TOP (@count) id FROM t2 WHERE kemu = @kcid AND difficulty = @nandu AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t3_Ranid @count bigint, @nandu tinyint, @mink smallint, @maxk smallint, @kcid bigint
AS
SELECT TOP (@count) id FROM t3 WHERE kemu = @kcid AND difficulty = @nandu AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t4_Ranid @count bigint, @nandu tinyint, @mink smallint, @maxk smallint, @kcid bigint
AS
SELECT TOP (@count) id FROM t4 WHERE kemu = @kcid AND difficulty = @nandu AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t5_Ranid @count bigint, @nandu tinyint, @mink smallint, @maxk smallint, @kcid bigint
AS
SELECT TOP (@count) id FROM t5 WHERE kemu = @kcid AND difficulty = @nandu AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t8_Ranid @count bigint, @mink smallint, @maxk smallint, @kcid bigint
AS
SELECT TOP (@count) id FROM t8 WHERE kemu = @kcid AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.readtextkey @stid bigint
AS
SELECT [text], [key] FROM t8 WHERE id = @stid
GO
CREATE PROCEDURE dbo.sl_t4_More1 @id bigint
AS
SELECT timu, da FROM t4 WHERE id = @id
GO

-- Question bank
CREATE PROCEDURE dbo.in_t0 @kemu bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key char(1), @mink smallint, @maxk smallint,
  @succeed bit OUTPUT, @stid bigint OUTPUT
AS
SELECT @stid = id FROM t0 WHERE kemu = @kemu AND timu = @timu
IF @stid IS NOT NULL
BEGIN
  SET @succeed = 0
  RETURN
END
INSERT t0 (kemu, timu, a, b, c, d, e, f, da, mink, maxk) VALUES (@kemu, @timu, @a, @b, @c, @d, @e, @f, @key, @mink, @maxk)
SET @stid = SCOPE_IDENTITY()
SET @succeed = 1
GO
CREATE PROCEDURE dbo.in_t1 @kemu bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key varchar(6), @mink smallint, @maxk smallint,
  @succeed bit OUTPUT, @stid bigint OUTPUT
AS
SELECT @stid = id FROM t1 WHERE kemu = @kemu AND timu = @timu
IF @stid IS NOT NULL
BEGIN
  SET @succeed = 0
  RETURN
END
INSERT t1 (kemu, timu, a, b, c, d, e, f, da, mink, maxk) VALUES (@kemu, @timu, @a, @b, @c, @d, @e, @f, @key, @mink, @maxk)
SET @stid = SCOPE_IDENTITY()
SET @succeed = 1
GO
CREATE PROCEDURE dbo.in_t2 @kemu bigint, @timu nvarchar(450), @kuohao int, @rule nvarchar(1000) = NULL, @mink smallint, @maxk smallint,
  @succeed bit OUTPUT, @stid bigint OUTPUT
AS
SELECT @stid = id FROM t2 WHERE kemu = @kemu AND timu = @timu
IF @stid IS NOT NULL
BEGIN
  SET @succeed = 0
  RETURN
END
INSERT t2 (kemu, timu, gz, kuohao, mink, maxk) VALUES (@kemu, @timu, @rule, @kuohao, @mink, @maxk)
SET @stid = SCOPE_IDENTITY()
SET @succeed = 1
GO
CREATE PROCEDURE dbo.in_t5 @kemu bigint, @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL, @d nvarchar(450) = NULL,
  @key char(1), @mink smallint, @maxk smallint, @succeed bit OUTPUT, @stid bigint OUTPUT
AS
SELECT @stid = id FROM t5 WHERE kemu = @kemu AND a = @a AND b = @b AND ISNULL(c, '') = ISNULL(@c, '') AND ISNULL(d, '') = ISNULL(@d, '')
IF @stid IS NOT NULL
BEGIN
  SET @succeed = 0
  RETURN
END
INSERT t5 (kemu, a, b, c, d, da, mink, maxk) VALUES (@kemu, @a, @b, @c, @d, @key, @mink, @maxk)
SET @stid = SCOPE_IDENTITY()
SET @succeed = 1
GO
CREATE PROCEDURE dbo.up_t0 @id bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key char(1), @mink smallint, @maxk smallint
AS
UPDATE t0 SET timu = @timu, a = @a, b = @b, c = @c, d = @d, e = @e, f = @f, da = @key, mink = @mink, maxk = @maxk WHERE id = @id
GO
CREATE PROCEDURE dbo.up_t1 @id bigint, @timu nvarchar(450), @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key varchar(6), @mink smallint, @maxk smallint
AS
UPDATE t1 SET timu = @timu, a = @a, b = @b, c = @c, d = @d, e = @e, f = @f, da = @key, mink = @mink, maxk = @maxk WHERE id = @id
GO
CREATE PROCEDURE dbo.up_t2 @id bigint, @timu nvarchar(450), @rule nvarchar(1000) = NULL, @kuohao int, @mink smallint, @maxk smallint
AS
UPDATE t2 SET timu = @timu, gz = @rule, kuohao = @kuohao, mink = @mink, maxk = @maxk WHERE id = @id
GO
CREATE PROCEDURE dbo.up_t5 @id bigint, @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL, @d nvarchar(450) = NULL,
  @key char(1), @mink smallint, @maxk smallint
AS
UPDATE t5 SET a = @a, b = @b, c = @c, d = @d, da = @key, mink = @mink, maxk = @maxk WHERE id = @id
GO
CREATE PROCEDURE dbo.sl_t0_More @id bigint, @kcid bigint
AS
SELECT timu, a, b, c, d, e, f, da, mink, maxk FROM t0 WHERE id = @id AND kemu = @kcid
GO
CREATE PROCEDURE dbo.sl_t1_More @id bigint, @kcid bigint
AS
SELECT timu, a, b, c, d, e, f, da, mink, maxk FROM t1 WHERE id = @id AND kemu = @kcid
GO
CREATE PROCEDURE dbo.sl_t2_More @id bigint, @kcid bigint
AS
SELECT timu, mink, maxk, gz FROM t2 WHERE id = @id AND kemu = @kcid
GO
CREATE PROCEDURE dbo.sl_t5_More @id bigint, @kcid bigint
AS
SELECT a, b, c, d, da, mink, maxk FROM t5 WHERE id = @id AND kemu = @kcid
GO
CREATE PROCEDURE dbo.dl_t0_DelTest @executer nvarchar(20), @delid bigint, @succeed bit OUTPUT
AS
DELETE FROM t0 WHERE id = @delid AND kemu IN (SELECT id FROM kcxx WHERE adm = @executer)
IF @@ROWCOUNT > 0 SET @succeed = 1 ELSE SET @succeed = 0
GO
CREATE PROCEDURE dbo.dl_t1_DelTest @executer nvarchar(20), @delid bigint, @succeed bit OUTPUT
AS
DELETE FROM t1 WHERE id = @delid AND kemu IN (SELECT id FROM kcxx WHERE adm = @executer)
IF @@ROWCOUNT > 0 SET @succeed = 1 ELSE SET @succeed = 0
GO
CREATE PROCEDURE dbo.dl_t2_DelTest @executer nvarchar(20), @delid bigint, @succeed bit OUTPUT
AS
DELETE FROM t2 WHERE id = @delid AND kemu IN (SELECT id FROM kcxx WHERE adm = @executer)
IF @@ROWCOUNT > 0 SET @succeed = 1 ELSE SET @succeed = 0
GO
CREATE PROCEDURE dbo.dl_t5_DelTest @executer nvarchar(20), @delid bigint, @succeed bit OUTPUT
AS
DELETE FROM t5 WHERE id = @delid AND kemu IN (SELECT id FROM kcxx WHERE adm = @executer)
IF @@ROWCOUNT > 0 SET @succeed = 1 ELSE SET @succeed = 0
GO
CREATE PROCEDURE dbo.sl_t0_Ran @mink smallint, @maxk smallint, @count int, @difficulty varchar(2), @kcid bigint
AS
SELECT TOP (@count) timu, a, b, c, d, e, f, da, id FROM t0
WHERE kemu = @kcid AND (@difficulty = '-1' OR difficulty = @difficulty) AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t1_Ran @mink smallint, @maxk smallint, @count int, @difficulty varchar(2), @kcid bigint
AS
SELECT TOP (@count) timu, a, b, c, d, e, f, da, id FROM t1
WHERE kemu = @kcid AND (@difficulty = '-1' OR difficulty = @difficulty) AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t2_Ran @mink smallint, @maxk smallint, @count int, @difficulty varchar(2), @kcid bigint
AS
SELECT TOP (@count) timu, gz, id FROM t2
WHERE kemu = @kcid AND (@difficulty = '-1' OR difficulty = @difficulty) AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t3_Ran @mink smallint, @maxk smallint, @count int, @difficulty varchar(2), @kcid bigint
AS
SELECT TOP (@count) timu, da, id FROM t3
WHERE kemu = @kcid AND (@difficulty = '-1' OR difficulty = @difficulty) AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t4_Ran @mink smallint, @maxk smallint, @count int, @difficulty varchar(2), @kcid bigint
AS
SELECT TOP (@count) id, timu, da FROM t4
WHERE kemu = @kcid AND (@difficulty = '-1' OR difficulty = @difficulty) AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.sl_t5_Ran @mink smallint, @maxk smallint, @count int, @difficulty varchar(2), @kcid bigint
AS
SELECT TOP (@count) a, b, c, d, da, id FROM t5
WHERE kemu = @kcid AND (@difficulty = '-1' OR difficulty = @difficulty) AND mink >= @mink AND maxk <= @maxk ORDER BY NEWID()
GO
CREATE PROCEDURE dbo.shitiruku @timu nvarchar(450), @kemu bigint, @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key char(1), @mink smallint, @maxk smallint,
  @zrenshu int, @crenshu int
AS
IF EXISTS (SELECT id FROM t0 WHERE kemu = @kemu AND timu = @timu)
  UPDATE t0 SET zrenshu = zrenshu + @zrenshu, crenshu = crenshu + @crenshu WHERE kemu = @kemu AND timu = @timu
ELSE
  INSERT t0 (kemu, timu, a, b, c, d, e, f, da, mink, maxk, zrenshu, crenshu) VALUES (@kemu, @timu, @a, @b, @c, @d, @e, @f, @key, @mink, @maxk, @zrenshu, @crenshu)
UPDATE t0 SET difficulty = crenshu * 10 / zrenshu WHERE kemu = @kemu AND timu = @timu AND zrenshu > 0
GO
CREATE PROCEDURE dbo.shitiruku1 @timu nvarchar(450), @kemu bigint, @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL,
  @d nvarchar(450) = NULL, @e nvarchar(450) = NULL, @f nvarchar(450) = NULL, @key varchar(6), @mink smallint, @maxk smallint,
  @zrenshu int, @crenshu int
AS
IF EXISTS (SELECT id FROM t1 WHERE kemu = @kemu AND timu = @timu)
  UPDATE t1 SET zrenshu = zrenshu + @zrenshu, crenshu = crenshu + @crenshu WHERE kemu = @kemu AND timu = @timu
ELSE
  INSERT t1 (kemu, timu, a, b, c, d, e, f, da, mink, maxk, zrenshu, crenshu) VALUES (@kemu, @timu, @a, @b, @c, @d, @e, @f, @key, @mink, @maxk, @zrenshu, @crenshu)
UPDATE t1 SET difficulty = crenshu * 10 / zrenshu WHERE kemu = @kemu AND timu = @timu AND zrenshu > 0
GO
CREATE PROCEDURE dbo.shitiruku2 @timu nvarchar(450), @rule nvarchar(1000) = NULL, @kemu bigint, @tnxz int, @mink smallint, @maxk smallint,
  @zrenshu int, @crenshu int
AS
IF EXISTS (SELECT id FROM t2 WHERE kemu = @kemu AND timu = @timu)
  UPDATE t2 SET zrenshu = zrenshu + @zrenshu, crenshu = crenshu + @crenshu WHERE kemu = @kemu AND timu = @timu
ELSE
  INSERT t2 (kemu, timu, gz, kuohao, mink, maxk, zrenshu, crenshu) VALUES (@kemu, @timu, @rule, @tnxz, @mink, @maxk, @zrenshu, @crenshu)
UPDATE t2 SET difficulty = crenshu * 10 / zrenshu WHERE kemu = @kemu AND timu = @timu AND zrenshu > 0
GO
CREATE PROCEDURE dbo.shitiruku3 @timu nvarchar(450), @kemu bigint, @key bit, @mink smallint, @maxk smallint, @zrenshu int, @crenshu int
AS
IF EXISTS (SELECT id FROM t3 WHERE kemu = @kemu AND timu = @timu)
  UPDATE t3 SET zrenshu = zrenshu + @zrenshu, crenshu = crenshu + @crenshu WHERE kemu = @kemu AND timu = @timu
ELSE
  INSERT t3 (kemu, timu, da, mink, maxk, zrenshu, crenshu) VALUES (@kemu, @timu, @key, @mink, @maxk, @zrenshu, @crenshu)
UPDATE t3 SET difficulty = crenshu * 10 / zrenshu WHERE kemu = @kemu AND timu = @timu AND zrenshu > 0
GO
CREATE PROCEDURE dbo.shitiruku4 @timu nvarchar(450), @kemu bigint, @key ntext = NULL, @mink smallint, @maxk smallint, @zrenshu int, @crenshu int
AS
IF EXISTS (SELECT id FROM t4 WHERE kemu = @kemu AND timu = @timu)
  UPDATE t4 SET zrenshu = zrenshu + @zrenshu, crenshu = crenshu + @crenshu WHERE kemu = @kemu AND timu = @timu
ELSE
  INSERT t4 (kemu, timu, da, mink, maxk, zrenshu, crenshu) VALUES (@kemu, @timu, @key, @mink, @maxk, @zrenshu, @crenshu)
UPDATE t4 SET difficulty = crenshu * 10 / zrenshu WHERE kemu = @kemu AND timu = @timu AND zrenshu > 0
GO
CREATE PROCEDURE dbo.shitiruku5 @kemu bigint, @a nvarchar(450) = NULL, @b nvarchar(450) = NULL, @c nvarchar(450) = NULL, @d nvarchar(450) = NULL,
  @key char(1), @mink smallint, @maxk smallint, @zrenshu int, @crenshu int
AS
IF EXISTS (SELECT id FROM t5 WHERE kemu = @kemu AND a = @a AND b = @b)
  UPDATE t5 SET zrenshu = zrenshu + @zrenshu, crenshu = crenshu + @crenshu WHERE kemu = @kemu AND a = @a AND b = @b
ELSE
  INSERT t5 (kemu, a, b, c, d, da, mink, maxk, zrenshu, crenshu) VALUES (@kemu, @a, @b, @c, @d, @key, @mink, @maxk, @zrenshu, @crenshu)
UPDATE t5 SET difficulty = crenshu * 10 / zrenshu WHERE kemu = @kemu AND a = @a AND b = @b AND zrenshu > 0
GO
CREATE PROCEDURE dbo.shitiruku8 @kemu bigint, @nrzy nvarchar(200), @key ntext = NULL, @text ntext, @mink smallint, @maxk smallint
AS
IF NOT EXISTS (SELECT id FROM t8 WHERE kemu = @kemu AND nr = @nrzy)
  INSERT t8 (kemu, nr, [text], [key], mink, maxk) VALUES (@kemu, @nrzy, @text, @key, @mink, @maxk)
GO

-- Exams, candidates and scores
CREATE PROCEDURE dbo.newexam @ksid nvarchar(50), @zz nvarchar(20), @dwid bigint, @jc bit = 0, @kksj datetime, @jssj smalldatetime,
  @kh1 nvarchar(20) = NULL, @kh2 nvarchar(20) = NULL, @afect int OUTPUT, @dsh char(1) = NULL, @local bit = 0
AS
IF EXISTS (SELECT dh FROM exam WHERE dh = @ksid)
BEGIN
  RAISERROR('The exam %s already exists.', 16, 1, @ksid)
  RETURN
END
INSERT exam (dh, zz, dwid, kksj, jssj, sc, jc, kh1, kh2, dsh, [local])
VALUES (@ksid, @zz, @dwid, @kksj, @jssj, DATEDIFF(minute, @kksj, @jssj), @jc, @kh1, @kh2, @dsh, @local)
;WITH units (id) AS (SELECT id FROM dw WHERE bdwdm = @dwid UNION ALL SELECT dw.id FROM dw JOIN units ON dw.bdwdm = units.id)
INSERT chengji (examid, ksid) SELECT @ksid, id FROM [user]
WHERE cjks = 1 AND (dwid = @dwid OR (@local = 0 AND dwid IN (SELECT id FROM units)))
  AND (ISNULL(@kh1, '') = '' OR id >= @kh1) AND (ISNULL(@kh2, '') = '' OR id <= @kh2)
SET @afect = @@ROWCOUNT
GO
CREATE PROCEDURE dbo.allexam @zz varchar(50)
AS
SELECT dh, kksj, jssj, sc, jc FROM exam WHERE zz = @zz ORDER BY kksj DESC
GO
CREATE PROCEDURE dbo.jsexam @zz nvarchar(50)
AS
SELECT dh, kksj, jssj, sc, jc FROM exam WHERE zz = @zz AND jssj < GETDATE() ORDER BY kksj DESC
GO
CREATE PROCEDURE dbo.zzexam @zz nvarchar(50)
AS
SELECT dh, kksj, jssj, sc, jc FROM exam WHERE zz = @zz AND kksj <= GETDATE() AND jssj >= GETDATE() ORDER BY kksj DESC
GO
CREATE PROCEDURE dbo.delexam @examid nvarchar(50), @zz nvarchar(20)
AS
EXEC dbo.dl_exam @examid = @examid, @zz = @zz
GO
CREATE PROCEDURE dbo.exexam @examid nvarchar(50), @zz nvarchar(20), @cz bit OUTPUT
AS
IF EXISTS (SELECT dh FROM exam WHERE dh = @examid AND zz = @zz) SET @cz = 1 ELSE SET @cz = 0
GO
CREATE PROCEDURE dbo.updateexam @author nvarchar(20), @examid nvarchar(50), @kksj smalldatetime, @jssj smalldatetime
AS
UPDATE exam SET kksj = @kksj, jssj = @jssj, sc = DATEDIFF(minute, @kksj, @jssj) WHERE dh = @examid AND zz = @author
GO
CREATE PROCEDURE dbo.sl_exam_More @examid nvarchar(50)
AS
SELECT zz, path FROM exam WHERE dh = @examid
GO
CREATE PROCEDURE dbo.dl_exam @examid nvarchar(50), @zz nvarchar(20)
AS
IF NOT EXISTS (SELECT dh FROM exam WHERE dh = @examid AND zz = @zz) RETURN
DELETE FROM chengji WHERE examid = @examid
DELETE FROM totalerror WHERE examid = @examid
DELETE FROM [group] WHERE examid = @examid
DELETE FROM CheckPaper WHERE ExamId = @examid
DELETE FROM CheckedPaper WHERE ExamId = @examid
DELETE FROM exam WHERE dh = @examid
GO
CREATE PROCEDURE dbo.examauthor @examid nvarchar(50), @author nvarchar(20) OUTPUT
AS
SET @author = ''
SELECT @author = zz FROM exam WHERE dh = @examid
GO
CREATE PROCEDURE dbo.paperpath @examid nvarchar(50), @path nvarchar(150)
AS
UPDATE exam SET path = @path WHERE dh = @examid
GO
CREATE PROCEDURE dbo.readpaperpath @examid nvarchar(50)
AS
SELECT path FROM exam WHERE dh = @examid
GO
CREATE PROCEDURE dbo.examrenshu @examid nvarchar(50), @renshu int OUTPUT
AS
SELECT @renshu = COUNT(*) FROM chengji WHERE examid = @examid AND jiaojuan = 1
GO
CREATE PROCEDURE dbo.ksyj @dh nvarchar(50), @dwid bigint OUTPUT, @jc bit OUTPUT, @kksj smalldatetime OUTPUT, @jssj smalldatetime OUTPUT
AS
SELECT @dwid = dwid, @jc = jc, @kksj = kksj, @jssj = jssj FROM exam WHERE dh = @dh
GO
CREATE PROCEDURE dbo.userexam @examid nvarchar(50), @user nvarchar(20), @count smallint OUTPUT
AS
SELECT @count = COUNT(*) FROM chengji WHERE examid = @examid AND ksid = @user
GO
CREATE PROCEDURE dbo.examlist @userid varchar(20)
AS
SELECT e.dh AS [代号], e.kksj AS [开考时间], e.jssj AS [结束时间], e.sc AS [时长] FROM chengji c JOIN exam e ON e.dh = c.examid
WHERE c.ksid = @userid AND c.jiaojuan = 0 AND e.jssj > GETDATE() ORDER BY e.kksj
GO
CREATE PROCEDURE dbo.submit @examid nvarchar(50), @userid nvarchar(20), @jiaojuan bit OUTPUT
AS
UPDATE chengji SET jjsj = GETDATE() WHERE examid = @examid AND ksid = @userid AND jiaojuan = 0
IF @@ROWCOUNT > 0 SET @jiaojuan = 1 ELSE SET @jiaojuan = 0
GO
CREATE PROCEDURE dbo.Storepoints @examid nvarchar(50), @userid nvarchar(20), @points decimal(7,2)
AS
UPDATE chengji SET cj = @points, jiaojuan = 1 WHERE examid = @examid AND ksid = @userid
GO
CREATE PROCEDURE dbo.StoredTotalError @examid nvarchar(50), @tx char(1), @stid bigint
AS
IF EXISTS (SELECT stid FROM totalerror WHERE examid = @examid AND tx = @tx AND stid = @stid)
  UPDATE totalerror SET [count] = [count] + 1 WHERE examid = @examid AND tx = @tx AND stid = @stid
ELSE
  INSERT totalerror (examid, tx, stid, [count]) VALUES (@examid, @tx, @stid, 1)
GO
CREATE PROCEDURE dbo.stcwrs @examid nvarchar(50), @tx char(1), @stid bigint, @cwrenshu bigint OUTPUT
AS
DECLARE @letter char(1)
SET @letter = CASE @tx WHEN '0' THEN 'a' WHEN '1' THEN 'b' WHEN '2' THEN 'c' WHEN '3' THEN 'd' WHEN '4' THEN 'e' WHEN '5' THEN 'f' ELSE @tx END
SELECT @cwrenshu = ISNULL(SUM([count]), 0) FROM totalerror WHERE examid = @examid AND tx = @letter AND stid = @stid
GO
CREATE PROCEDURE dbo.sl_chengji_ksid @examid nvarchar(50)
AS
SELECT ksid FROM chengji WHERE examid = @examid AND jiaojuan = 0
GO
CREATE PROCEDURE dbo.up_chengji_0 @examid nvarchar(50), @uid nvarchar(20)
AS
UPDATE chengji SET cj = NULL, jiaojuan = 0, jjsj = NULL WHERE examid = @examid AND ksid = @uid
GO
CREATE PROCEDURE dbo.delksh @examid nvarchar(50), @uid nvarchar(20)
AS
DELETE FROM chengji WHERE examid = @examid AND ksid = @uid
GO
CREATE PROCEDURE dbo.examallstudent @examid nvarchar(50)
AS
SELECT c.ksid AS [用户名], u.name AS [姓名], c.cj AS [成绩], c.jiaojuan AS [交卷] FROM chengji c JOIN [user] u ON u.id = c.ksid
WHERE c.examid = @examid ORDER BY c.ksid
GO
CREATE PROCEDURE dbo.chengjidan @examid nvarchar(50)
AS
SELECT c.ksid AS [用户名], u.name AS [姓名], c.cj AS [成绩] FROM chengji c JOIN [user] u ON u.id = c.ksid
WHERE c.examid = @examid ORDER BY c.cj DESC
GO
CREATE PROCEDURE dbo.lcks
AS
SELECT dh AS [代号], kksj AS [开考时间], jssj AS [结束时间], zz AS [出题人] FROM exam WHERE jssj < GETDATE() ORDER BY jssj DESC
GO
CREATE PROCEDURE dbo.kstz
AS
SELECT dh AS [代号], kksj AS [开考时间], jssj AS [结束时间], sc AS [时长] FROM exam WHERE jssj >= GETDATE() ORDER BY kksj
GO
CREATE PROCEDURE dbo.zyb @examid nvarchar(50) OUTPUT, @kksj smalldatetime OUTPUT
AS
SET @examid = ''
SELECT TOP 1 @examid = dh, @kksj = kksj FROM exam
WHERE jssj < GETDATE() AND dh IN (SELECT examid FROM chengji WHERE cj IS NOT NULL) ORDER BY jssj DESC
SELECT TOP 10 c.ksid AS [用户名], u.name AS [姓名], c.cj AS [成绩] FROM chengji c JOIN [user] u ON u.id = c.ksid
WHERE c.examid = @examid AND c.cj IS NOT NULL ORDER BY c.cj DESC
GO

-- A small 1.7 database for the upgrade tool: [user] still has dwgl; unit 5 has a user flagged dwgl=1,
-- unit 1 has none.
CREATE DATABASE bravania17
GO
USE bravania17
GO
CREATE TABLE [user] (id nvarchar(20) NOT NULL PRIMARY KEY, password varchar(50) NULL, dwid bigint NOT NULL, name nvarchar(12) NULL,
  tkgl bit NOT NULL DEFAULT 0, ksgl bit NOT NULL DEFAULT 0, kcgl bit NOT NULL DEFAULT 0, cjks bit NOT NULL DEFAULT 0, zjgl bit NOT NULL DEFAULT 0, dwgl bit NOT NULL DEFAULT 0)
CREATE TABLE dw (id bigint IDENTITY(1,1) PRIMARY KEY, dwmc nvarchar(255) NOT NULL, bdwdm bigint NOT NULL, adm nvarchar(20) NULL)
CREATE TABLE kcxx (id bigint IDENTITY(1,1) PRIMARY KEY, dwmc nvarchar(255) NOT NULL, bdwdm bigint NOT NULL, adm nvarchar(20) NULL)
CREATE TABLE exam_paper (id bigint IDENTITY(1,1) PRIMARY KEY, biaoti nvarchar(428) NOT NULL, zz nvarchar(20) NOT NULL, kcid bigint NOT NULL,
  mink smallint NOT NULL, maxk smallint NOT NULL, sjjg ntext NOT NULL)
CREATE TABLE t0 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL, a nvarchar(450) NULL, b nvarchar(450) NULL,
  da char(1) NULL, mink smallint NOT NULL, maxk smallint NOT NULL)
CREATE TABLE t1 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL, mink smallint NOT NULL, maxk smallint NOT NULL)
CREATE TABLE t2 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL, mink smallint NOT NULL, maxk smallint NOT NULL)
CREATE TABLE t3 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, timu nvarchar(450) NOT NULL, mink smallint NOT NULL, maxk smallint NOT NULL)
CREATE TABLE t5 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, a nvarchar(450) NULL, mink smallint NOT NULL, maxk smallint NOT NULL)
CREATE TABLE t8 (id bigint IDENTITY(1,1) PRIMARY KEY, kemu bigint NOT NULL, nr nvarchar(440) NULL, mink smallint NOT NULL, maxk smallint NOT NULL)
CREATE TABLE tt0 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL, da char(1) NULL)
CREATE TABLE tt1 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL)
CREATE TABLE tt2 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL)
CREATE TABLE tt3 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NOT NULL)
CREATE TABLE tt5 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, a nvarchar(450) NULL)
CREATE TABLE tt6 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, timu nvarchar(450) NULL)
CREATE TABLE tt8 (id bigint IDENTITY(1,1) PRIMARY KEY, sjid bigint NOT NULL, nr ntext NULL)
CREATE TABLE exam (dh nvarchar(50) NOT NULL PRIMARY KEY, zz nvarchar(20) NOT NULL, dwid bigint NOT NULL, kksj datetime NOT NULL, jssj smalldatetime NOT NULL)
CREATE TABLE chengji (examid nvarchar(50) NOT NULL, ksid nvarchar(20) NOT NULL, cj real NULL)
CREATE TABLE totalerror (examid nvarchar(50) NOT NULL, tx char(1) NOT NULL, stid bigint NOT NULL, [count] int NOT NULL)
GO
SET IDENTITY_INSERT dw ON
INSERT dw (id, dwmc, bdwdm) VALUES (1, N'总部', 0)
INSERT dw (id, dwmc, bdwdm) VALUES (5, N'分部', 1)
SET IDENTITY_INSERT dw OFF
INSERT [user] (id, password, dwid, name, cjks, dwgl) VALUES ('boss', '098F6BCD4621D373CADE4E832627B4F6', 5, N'老板', 1, 1)
INSERT [user] (id, password, dwid, name, cjks, dwgl) VALUES ('clerk', '098F6BCD4621D373CADE4E832627B4F6', 1, N'职员', 1, 0)
SET IDENTITY_INSERT kcxx ON
INSERT kcxx (id, dwmc, bdwdm, adm) VALUES (3, N'数学', 1, 'boss')
SET IDENTITY_INSERT kcxx OFF
SET IDENTITY_INSERT t0 ON
INSERT t0 (id, kemu, timu, a, b, da, mink, maxk) VALUES (7, 3, N'1+1=?', '2', '3', 'a', 1, 2)
SET IDENTITY_INSERT t0 OFF
SET IDENTITY_INSERT exam_paper ON
INSERT exam_paper (id, biaoti, zz, kcid, mink, maxk, sjjg) VALUES (4, N'期中', 'boss', 3, 1, 2, '<paper><main></main></paper>')
SET IDENTITY_INSERT exam_paper OFF
INSERT tt0 (sjid, timu, da) VALUES (4, N'1+1=?', 'a')
INSERT exam (dh, zz, dwid, kksj, jssj) VALUES ('e1', 'boss', 1, '2005-01-01 08:00', '2005-01-01 09:00')
INSERT chengji (examid, ksid, cj) VALUES ('e1', 'clerk', 90)
INSERT totalerror (examid, tx, stid, [count]) VALUES ('e1', 'a', 1, 2)
GO

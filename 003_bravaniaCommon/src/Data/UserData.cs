/*
 * Defines DataSet classes that each hold one table. The table name and column names are public
 * constants, so other code can address tables and columns by name. The parameterless constructor
 * of each class builds its schema through BuildDataTables. The serialization constructor hands the
 * stream to DataSet and does not call BuildDataTables, so after deserialization the tables come
 * only from the serialized data. The column types, AllowDBNull settings and default values set
 * here are enforced by DataTable when rows are added or changed.
 */
using System;
using System.Web.Mail;
using System.Web;
using System.Runtime.Serialization;
using System.Data;

namespace bravania.Common.Data
{
	/// <summary>
	/// One Users table with 14 columns: a required string id, profile strings, an Int64 dwid and
	/// five Boolean columns.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class UserData : DataSet
    {
        public const String USERS_TABLE = "Users";
        public const String EMAIL_FIELD = "Email";
        public const string NAME_FIELD = "Name";
        public const string ADDRESS_FIELD = "Address";
        public const String COUNTRY_FIELD = "Country";
        public const String PASSWORD_FIELD = "password";
        public const String PHONE_FIELD = "PhoneNumber";
        public const String FAX_FIELD = "Fax";
        public const string ID_FIELD = "id";
        public const string CJKS_FIELD = "cjks";
        public const string ZJGL_FIELD = "zjgl";
        public const string KSGL_FIELD = "ksgl";
        public const string DWGL_FIELD = "dwgl";
        public const string TKGL_FIELD = "tkgl";
        public const string DWID_FIELD = "dwid";
        public const String KCGL_FIELD = "kcgl";
        /// <summary>
        /// These four are message strings, not column names; no column in the Users table has any
        /// of these names. The same four constants appear again in every class below.
        /// </summary>
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        /// <summary>
        /// Used when a serialized instance is restored, and DataSet rebuilds the tables from the
        /// stream. Calling BuildDataTables here as well would add a second table named Users, and
        /// DataTableCollection.Add throws on a duplicate table name.
        /// </summary>
        public UserData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public UserData()
        {
            BuildDataTables();
        }

        /// <summary>
        /// The order of the Add calls fixes the column ordinals: id is 0, Email 1, password 2, Name
        /// 3, Address 4, Country 5, PhoneNumber 6, Fax 7, dwid 8, tkgl 9, ksgl 10, kcgl 11, cjks 12
        /// and zjgl 13. Code that reads columns by index depends on this order.
        /// </summary>
        private void BuildDataTables()
        {
            DataTable table;
            DataColumn column;
            DataColumnCollection columns;

            table = new DataTable(USERS_TABLE);
            columns = table.Columns;
            column = columns.Add(ID_FIELD, typeof(String));
            // id is the only column in this table that rejects DBNull. Adding a row whose id is
            // unset makes DataTable throw.
            column.AllowDBNull = false;
            column = null;
            column = columns.Add(EMAIL_FIELD, typeof(String));
            column.AllowDBNull = true;
            column = null;
            // password keeps the DataColumn default of AllowDBNull true, so it can stay null just
            // like the columns set explicitly below.
            columns.Add(PASSWORD_FIELD, typeof(String));
            column = columns.Add(NAME_FIELD, typeof(String));
            column.AllowDBNull = true;
            column = null;
            columns.Add(ADDRESS_FIELD, typeof(String)).AllowDBNull = true;
            columns.Add(COUNTRY_FIELD, typeof(String)).AllowDBNull = true;
            columns.Add(PHONE_FIELD, typeof(String)).AllowDBNull = true;
            columns.Add(FAX_FIELD, typeof(String)).AllowDBNull = true;
            // dwid and the five Boolean columns have no DefaultValue, so a new row holds DBNull in
            // them until they are assigned. A direct cast of such a value to long or bool throws
            // InvalidCastException.
            columns.Add(DWID_FIELD, typeof(Int64));
            columns.Add(TKGL_FIELD, typeof(Boolean));
            columns.Add(KSGL_FIELD, typeof(Boolean));
            columns.Add(KCGL_FIELD, typeof(Boolean));
            columns.Add(CJKS_FIELD, typeof(Boolean));
            columns.Add(ZJGL_FIELD, typeof(Boolean));
            columns = null;
            // The table is added only after all its columns exist. It becomes Tables[0], the only
            // table in the set.
            Tables.Add(table);
        }
    }

	/// <summary>
	/// Holds a Units table with a single column: UnitName, a string that may not be null.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class UnitData : DataSet 
    {
        public const String UNITS_TABLE = "Units";
        public const string NAME_FIELD = "UnitName";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public UnitData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public UnitData()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(UNITS_TABLE);
            columns = table.Columns;
            columns.Add(NAME_FIELD, typeof(String)).AllowDBNull = false;
            columns = null;
            Tables.Add(table);
        }
    }
	/// <summary>
	/// One Smses table with six columns. uid, fromUid and msg are required strings, and ifRead
	/// defaults to false. id and sendTime have neither a default nor a null rule.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class SmsData : DataSet
    {
        public const string ID_FIELD = "id";
        public const string SMSES_TABLE = "Smses";
        public const string UID_FIELD = "uid";
        public const string MSG_FIELD = "msg";
        public const string IFREAD_FIELD = "ifRead";
        public const string FROMUID_FIELD = "fromUid";
        public const string SENDTIME_FIELD = "sendTime";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public SmsData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public SmsData()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(SMSES_TABLE);
            columns = table.Columns;
            // id has no AutoIncrement set, so it stays DBNull on a new row unless the caller
            // assigns it.
            columns.Add(ID_FIELD, typeof(Int64));
            columns.Add(UID_FIELD, typeof(String)).AllowDBNull = false;
            // DefaultValue makes each new row start with ifRead false. AllowDBNull stays true, so
            // an explicit DBNull can still be stored.
            columns.Add(IFREAD_FIELD, typeof(Boolean)).DefaultValue = false;
            columns.Add(FROMUID_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(MSG_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(SENDTIME_FIELD, typeof(DateTime));
            columns = null;
            Tables.Add(table);
        }
    }

	/// <summary>
	/// The chengji table holds three columns, and all of them accept DBNull. The constant UID_FIELD
	/// maps to the column ksid, not to a column named uid.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class ScoreData : DataSet
    {
        public const string CHENGJI_TABLE = "chengji";
        public const string EXAMID_FIELD = "examid";
        public const string UID_FIELD = "ksid";
        public const string SCORE_FIELD = "cj";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public ScoreData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public ScoreData()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(CHENGJI_TABLE);
            columns = table.Columns;
            columns.Add(EXAMID_FIELD, typeof(String));
            columns.Add(UID_FIELD, typeof(String));
            // typeof(float) is System.Single. A score such as 87.5 is stored exactly, while 0.1 is
            // held as the nearest single-precision value.
            columns.Add(SCORE_FIELD, typeof(float));
            columns = null;
            Tables.Add(table);
        }
    }

	/// <summary>
	/// A table named group with two string columns, examid and userid, and an Int32 groupNo. All
	/// three may not be null.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class GroupData : DataSet
    {
        public const string GROUP_TABLE = "group";
        public const string EXAMID_FIELD = "examid";
        public const string USERID_FIELD = "userid";
        public const string GROUPNO_FIELD = "groupNo";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public GroupData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public GroupData()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(GROUP_TABLE);
            columns = table.Columns;
            columns.Add(EXAMID_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(USERID_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(GROUPNO_FIELD, typeof(Int32)).AllowDBNull = false;
            columns = null;
            Tables.Add(table);
        }
    }

	/// <summary>
	/// The Exams table has three required columns: dh under EXAMID_FIELD, zz under EXAMADM_FIELD
	/// and the DateTime column jssj under ENDTIME_FIELD.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class ExamData : DataSet
    {
        public const string EXAMS_TABLE = "Exams";
        public const string EXAMID_FIELD = "dh";
        public const string EXAMADM_FIELD = "zz";
        public const string ENDTIME_FIELD = "jssj";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public ExamData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public ExamData()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(EXAMS_TABLE);
            columns = table.Columns;
            columns.Add(EXAMID_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(EXAMADM_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(ENDTIME_FIELD, typeof(DateTime)).AllowDBNull = false;
            columns = null;
            Tables.Add(table);
        }
    }

	/// <summary>
	/// The CheckPaper table has three required string columns. They are added in the order ExamId,
	/// GroupNo, KeyId, which differs from the order in which the constants are declared.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class CheckPaperData : DataSet
    {
        public const string CHECKPAPER_TABLE = "CheckPaper";
        public const string GROUPNO_FIELD = "GroupNo";
        public const string EXAMID_FIELD = "ExamId";
        public const string KEYID_FIELD = "KeyId";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public CheckPaperData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public CheckPaperData()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(CHECKPAPER_TABLE);
            columns = table.Columns;
            columns.Add(EXAMID_FIELD, typeof(String)).AllowDBNull = false;
            // GroupNo is a string here, while GroupData and CheckedPaperData store the group
            // number as Int32. Moving a value between these sets needs a conversion, for example
            // the text "3" to the integer 3.
            columns.Add(GROUPNO_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(KEYID_FIELD, typeof(String)).AllowDBNull = false;
            columns = null;
            Tables.Add(table);
        }
    }

	/// <summary>
	/// The CheckedPaper table has required ExamId and UserId strings, a required Int32 GroupNo, and
	/// a Boolean Finished.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
    public class CheckedPaperData : DataSet
    {
        public const string CHECKEDPAPER_TABLE = "CheckedPaper";
        public const string USERID_FIELD = "UserId";
        public const string EXAMID_FIELD = "ExamId";
        public const string GROUPNO_FIELD = "GroupNo";
        public const string FINISHED_FIELD = "Finished";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public CheckedPaperData(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public CheckedPaperData()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(CHECKEDPAPER_TABLE);
            columns = table.Columns;
            columns.Add(EXAMID_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(USERID_FIELD, typeof(String)).AllowDBNull = false;
            columns.Add(GROUPNO_FIELD, typeof(Int32)).AllowDBNull = false;
            // New rows start with Finished false. Because AllowDBNull stays true, the column can
            // still be set to DBNull explicitly.
            columns.Add(FINISHED_FIELD, typeof(Boolean)).DefaultValue = false;
            columns = null;
            Tables.Add(table);
        }
    }

	/// <summary>
	/// Holds one table, AdmTable, whose only column is id, an Int64 with no null rule and no
	/// default. A row added without an id holds DBNull there.
	/// </summary>
	[Serializable()]
	[System.ComponentModel.DesignerCategory("Code")]
	public class AdmUnit : DataSet
    {
        public const string ADMUNIT_TABLE = "AdmTable";
        public const string ID_FIELD = "id";
        public const String EMAIL_FIELD_NOT_UNIQUE = "Email Not Unique";
        public const String EMAIL_FIELD_INVALID_FORMAT = "Email Invalid Format";
        public const String INVALID_FIELD = "Invalid Field";
        public const String INVALID_FIELDS = "Invalid Fields";
        public AdmUnit(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
        
        public AdmUnit()
        {
            BuildDataTables();
        }

        private void BuildDataTables()
        {
            DataTable table;
            DataColumnCollection columns;

            table = new DataTable(ADMUNIT_TABLE);
            columns = table.Columns;
            columns.Add(ID_FIELD, typeof(Int64));
            columns = null;
            Tables.Add(table);
        }
    }

}

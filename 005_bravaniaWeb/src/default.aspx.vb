Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports bravania.Web.vb
Imports bravania.Common
Imports System.Data.SqlClient
Imports System.Data
Imports System.Resources
Imports System.Threading
Imports System.Globalization
Imports bravania.DataAccess
Imports bravania.BusinessFacade

''' <summary>
''' Code-behind page that, on first request only, binds DataListzyb to the zyb stored procedure and
''' ExamGrid to kstz, filling two labels from zyb's output parameters.
''' </summary>
Public Class _Default
    Inherits PageBase
    ''' <summary>
    ''' Set anew on each load and read with GetString for the sql and top10 texts.
    ''' </summary>
    Protected Resources As ResourceManager

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlContenet = New System.Data.SqlClient.SqlConnection
        Me.TopExamCommand = New System.Data.SqlClient.SqlCommand
        Me.ExamCommand = New System.Data.SqlClient.SqlCommand
        '
        'TopExamCommand
        '
        Me.TopExamCommand.CommandText = "dbo.[zyb]"
        Me.TopExamCommand.CommandType = System.Data.CommandType.StoredProcedure
        Me.TopExamCommand.Connection = Me.SqlContenet
        Me.TopExamCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))
        Me.TopExamCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@examid", System.Data.SqlDbType.NVarChar, 50, System.Data.ParameterDirection.Output, False, CType(0, Byte), CType(0, Byte), _
            "", System.Data.DataRowVersion.Current, Nothing))
        Me.TopExamCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@kksj", System.Data.SqlDbType.SmallDateTime, 0, System.Data.ParameterDirection.Output, False, CType(0, Byte), CType(0, Byte), _
            "", System.Data.DataRowVersion.Current, Nothing))
        '
        'ExamCommand
        '
        Me.ExamCommand.CommandText = "dbo.[kstz]"
        Me.ExamCommand.CommandType = System.Data.CommandType.StoredProcedure
        Me.ExamCommand.Connection = Me.SqlContenet
        Me.ExamCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@RETURN_VALUE", System.Data.SqlDbType.Int, 4, System.Data.ParameterDirection.ReturnValue, False, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Current, Nothing))

    End Sub

    ''' <summary>
    ''' The connection and both commands are created at Init, so they exist before Page_Load assigns
    ''' the connection string and runs them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The first Accept-Language entry sets the culture, so the resource strings such as
        ' sql and top10 follow the browser's preferred language.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(PageBase.UserLanguage())
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(PageBase.UserLanguage()) ' this is to set the culture name
        Resources = New ResourceManager("strings", GetType(_Default).Assembly)

        ' Both commands share this one connection, so its string is set before either runs.
        SqlContenet.ConnectionString = CStr(Application("cntstr"))

        If Not IsPostBack Then
            Dim dr As SqlDataReader

            Try
                SqlContenet.Open()
            Catch sqle As SqlException
                ' If the database cannot be opened, only the localized sql message is sent and
                ' the page stops.
                Response.Write(Resources.GetString("sql"))
                Response.End()
                Exit Sub
            End Try
            dr = TopExamCommand.ExecuteReader()
            DataListzyb.DataSource = dr
            DataListzyb.DataBind()
            SqlContenet.Close()
            dr.Close()
            ' The output parameters @examid and @kksj are only filled in once the reader is
            ' closed, so they are read after dr.Close.
            lblexam.Text = TopExamCommand.Parameters("@examid").Value & Resources.GetString("top10")
            ' @kksj is a SmallDateTime, so ToString formats it with the CurrentCulture set above.
            TimeLabel.Text = TopExamCommand.Parameters("@kksj").Value.ToString

            ' The connection was closed after the first query, so it is reopened here; this open
            ' is outside the Try, so a failure is not turned into the sql message.
            SqlContenet.Open()
            dr = ExamCommand.ExecuteReader()
            ExamGrid.DataSource = dr
            ExamGrid.DataBind()
            SqlContenet.Close()
            dr.Close()
        End If
    End Sub

End Class

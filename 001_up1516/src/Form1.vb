Imports System.Data.SqlClient

Public Class Form1

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
	End Sub

#Region "changes"
    ''' <summary>
    ''' Empties one table by name on SqlCnt2. The brackets let reserved words such as user and group
    ''' parse as table names. The connection is opened and closed around the statement, so it must
    ''' be closed when this is called.
    ''' </summary>
    Private Sub del_mdf(ByVal mdf As String)
        SqlCmd.Connection = SqlCnt2
        SqlCmd.CommandText = "delete from [" + mdf + "]"
        SqlCnt2.Open()
        SqlCmd.ExecuteNonQuery()
        SqlCnt2.Close()
    End Sub
    ''' <summary>
    ''' Clears tables tt0 through tt8 on SqlCnt2 with DELETE, one statement and one open/close per
    ''' table.
    ''' </summary>
    Private Sub del_tt()
        SqlCmd.Connection = SqlCnt2
        Dim x As Int16
        For x = 0 To 8
            ' Skipping x = 7 leaves tt7 as the only table in the range that is not cleared.
            If x = 7 Then Continue For
            SqlCmd.CommandText = "delete from tt" & x
            SqlCnt2.Open()
            SqlCmd.ExecuteNonQuery()
            SqlCnt2.Close()
        Next
    End Sub
    ''' <summary>
    ''' Clears all nine tables t0 through t8 with TRUNCATE TABLE rather than DELETE, which also
    ''' resets any identity seed in SQL Server.
    ''' </summary>
    Private Sub del_t()
        SqlCmd.Connection = SqlCnt2
        Dim x As Int16
        For x = 0 To 8
            SqlCmd.CommandText = "TRUNCATE TABLE t" & x
            SqlCnt2.Open()
            SqlCmd.ExecuteNonQuery()
            SqlCnt2.Close()
        Next
    End Sub
    ''' <summary>
    ''' Copies every row from source to target with one INSERT ... SELECT on SqlCnt1. The column
    ''' list is built from the source's field names, so the target must have the same columns. No
    ''' IDENTITY_INSERT is set here, so tables whose identity values must be kept go through
    ''' updatemdf_id.
    ''' </summary>
    Private Sub updatemdf(ByVal source As String, ByVal target As String)
        SqlCmd.Connection = SqlCnt1

        Dim sourcesql As String = "select * from " + source
        SqlCmd.CommandText = sourcesql
        SqlCnt1.Open()
        Dim reader As SqlDataReader = SqlCmd.ExecuteReader()
        Dim x As Int16
        Dim n_ct As Int16
        Dim str_fd As String
        ' The reader is opened only for its column names, and no rows are read.
        n_ct = reader.FieldCount
        str_fd = ""
        For x = 0 To n_ct - 1
            ' The dwgl column is left out of the copy only when the source string is exactly
            ' bravania17..[user]; that flag is carried over instead as dw.adm further down.
            If source = "bravania17..[user]" And reader.GetName(x) = "dwgl" Then
                Continue For
            End If
            str_fd = str_fd + "[" + reader.GetName(x) + "],"
        Next
        reader.Close()
        SqlCnt1.Close()
        ' Drops the trailing comma, e.g. "[a],[b]," becomes "[a],[b]".
        str_fd = Mid(str_fd, 1, str_fd.Length - 1)
        sourcesql = "insert " + target + " (" + str_fd + ") select " + str_fd + " from " + source + vbCrLf
        ' The statement is put in lblstate before it runs, so if it throws, the label still holds
        ' the SQL that failed.
        lblstate.Text = sourcesql
        SqlCmd.CommandText = sourcesql
        SqlCnt1.Open()
        SqlCmd.ExecuteNonQuery()
        SqlCnt1.Close()
    End Sub
    ''' <summary>
    ''' Works like updatemdf but skips no column, and wraps the insert in SET IDENTITY_INSERT on/off
    ''' so that identity values are copied unchanged.
    ''' </summary>
    Private Sub updatemdf_id(ByVal source As String, ByVal target As String)
        SqlCmd.Connection = SqlCnt1

        Dim sourcesql As String = "select * from " + source
        SqlCmd.CommandText = sourcesql
        SqlCnt1.Open()
        Dim reader As SqlDataReader = SqlCmd.ExecuteReader()
        Dim x As Int16
        Dim n_ct As Int16
        Dim str_fd As String
        n_ct = reader.FieldCount
        str_fd = ""
        For x = 0 To n_ct - 1
            str_fd = str_fd + "[" + reader.GetName(x) + "],"
        Next
        reader.Close()
        SqlCnt1.Close()
        str_fd = Mid(str_fd, 1, str_fd.Length - 1)
        ' IDENTITY_INSERT is per session, so the three statements are sent as one batch to make
        ' the setting cover the insert.
        sourcesql = "SET IDENTITY_INSERT " + target + " on" + vbCrLf
        sourcesql = sourcesql + "insert " + target + " (" + str_fd + ") select " + str_fd + " from " + source + vbCrLf
        sourcesql = sourcesql + "SET IDENTITY_INSERT " + target + " off" + vbCrLf
        lblstate.Text = sourcesql
        SqlCmd.CommandText = sourcesql
        SqlCnt1.Open()
        SqlCmd.ExecuteNonQuery()
        SqlCnt1.Close()
    End Sub
    ''' <summary>
    ''' Clears tables first, then fills bravania18 from bravania17 using three-part names. If any
    ''' statement throws, the handler stops, and the earlier deletes and copies stay done.
    ''' </summary>
    Private Sub btnupdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnupdate.Click
        del_mdf("CheckedPaper")
        del_mdf("CheckPaper")
        del_mdf("group")
        del_mdf("sms")
        del_mdf("chengji")
        del_mdf("totalerror")
        del_mdf("exam")
        del_tt()

        del_mdf("exam_paper")
        del_t()
        del_mdf("kcxx")
        del_mdf("dw")
        del_mdf("user")

        ' dw is copied first because the adm update below looks up bravania18 dw rows by these
        ' copied ids.
        updatemdf_id("bravania17..dw", "bravania18..dw")
        updatemdf("bravania17..[user]", "bravania18..[user]")

        Dim ds As New DataSet
        Dim dt As New DataTable("[user]")
        Dim dc As DataColumnCollection
        dc = dt.Columns
        dc.Add("dwid", GetType(Long))
        dc.Add("id", GetType(String))
        ds.Tables.Add(dt)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim cnt As New SqlConnection
        cnt.ConnectionString = "data source=(local);initial catalog=bravania17;integrated security=SSPI;persist security info=False;packet size=4096"
        cmd.Connection = cnt
        cmd.CommandText = "select id,dwid from [user] where dwgl=1"
        da.SelectCommand = cmd
        cnt.Open()
        da.Fill(ds.Tables.Item("[user]"))
        cnt.Close()
        Dim rows As Long
        Dim c As Long
        Dim userid As String
        Dim dwid As Long
        ' rows is the last index. With no users flagged dwgl=1 it is -1, and the loop does not
        ' run.
        rows = ds.Tables.Item("[user]").Rows.Count() - 1

        ' The connection string can only be changed while the connection is closed, as it is after
        ' the fill.
        cnt.ConnectionString = "data source=(local);initial catalog=bravania18;integrated security=SSPI;persist security info=False;packet size=4096"

        For c = 0 To rows
            userid = ds.Tables.Item("[user]").Rows.Item(c).Item("id")
            dwid = ds.Tables.Item("[user]").Rows.Item(c).Item("dwid")
            ' For each flagged user, sets adm on the dw row whose id equals that user's dwid. For
            ' example, user "u1" with dwid 5 sets adm of dw 5 to "u1". If two users share a dwid,
            ' the later row wins.
            cmd.CommandText = "UPDATE dw set adm = @adm WHERE (id = @id)"
            ' Clearing the parameters on each pass keeps @adm and @id from being added twice.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@adm", userid)
            cmd.Parameters.AddWithValue("@id", dwid)

            cnt.Open()
            cmd.ExecuteNonQuery()
            cnt.Close()
        Next

        ' t4, t6, t7 and tt4 were cleared above but are not copied, so they stay empty.
        updatemdf_id("bravania17..kcxx", "bravania18..kcxx")
        updatemdf_id("bravania17..t0", "bravania18..t0")
        updatemdf_id("bravania17..t1", "bravania18..t1")
        updatemdf_id("bravania17..t2", "bravania18..t2")
        updatemdf_id("bravania17..t3", "bravania18..t3")
        updatemdf_id("bravania17..t5", "bravania18..t5")
        updatemdf_id("bravania17..t8", "bravania18..t8")
        updatemdf_id("bravania17..exam_paper", "bravania18..exam_paper")

        updatemdf_id("bravania17..tt0", "bravania18..tt0")
        updatemdf_id("bravania17..tt1", "bravania18..tt1")
        updatemdf_id("bravania17..tt2", "bravania18..tt2")
        updatemdf_id("bravania17..tt3", "bravania18..tt3")
        updatemdf_id("bravania17..tt5", "bravania18..tt5")
        updatemdf_id("bravania17..tt6", "bravania18..tt6")
        updatemdf_id("bravania17..tt8", "bravania18..tt8")
        ' These three are copied without IDENTITY_INSERT. CheckedPaper, CheckPaper, group and sms
        ' were cleared but are not refilled.
        updatemdf("bravania17..exam", "bravania18..exam")
        updatemdf("bravania17..totalerror", "bravania18..totalerror")
        updatemdf("bravania17..chengji", "bravania18..chengji")

        ' The completion message replaces the last SQL only after every step has run without
        ' throwing.
        lblstate.Text = "祝贺您，升级成功完成"
    End Sub
#End Region
End Class

Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Public Class UpgradeTests

    ''' <summary>
    ''' The form's controls are reached as non-public instance properties by name. GetProperty
    ''' returns Nothing for an unknown name, and the GetValue call then throws.
    ''' </summary>
    Private Shared Function Member(ByVal form As Form, ByVal name As String) As Control
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Control)
    End Function

    ' Clicks the form's 开始升级 button as a user does.
    Private Shared Sub PressButton(ByVal form As Form)
        Dim button As Control = Member(form, "btnupdate")
        Try
            ' Calls the protected Control.OnClick as a click would. Invoke wraps any exception in
            ' TargetInvocationException, and the inner one is rethrown so that Assert.Throws can
            ' see the SqlException itself.
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(button, New Object() {EventArgs.Empty})
        Catch e As TargetInvocationException
            Throw e.InnerException
        End Try
    End Sub

    Private Shared Sub DropOldDatabase()
        Try
            ' Dropping a database that does not exist raises a SqlException, which is ignored, so
            ' the tests start without bravania17 either way.
            Db.Execute(Db.Master, "DROP DATABASE bravania17")
        Catch e As SqlException
        End Try
    End Sub

    <Fact>
    Public Sub PressingTheButtonCopiesTheOldDatabaseIntoTheNewOne()
        Db.EnsureInstalled()
        DropOldDatabase()
        ' Recreates bravania17 from the script, giving the form an old database to copy.
        Db.RunScript(Db.Master, "tests/bravania17.sql")
        Dim form As New up1._5_1._6.Form1()
        PressButton(form)
        Assert.Equal("祝贺您，升级成功完成", Member(form, "lblstate").Text)
        Assert.Equal("分部", Db.Scalar(Db.Bravania, "SELECT dwmc FROM dw WHERE id = 5"))
        Assert.Equal("boss", Db.Scalar(Db.Bravania, "SELECT adm FROM dw WHERE id = 5"))
        ' Unit 1 ends with no adm, while unit 5 keeps boss.
        Assert.Equal(DBNull.Value, Db.Scalar(Db.Bravania, "SELECT adm FROM dw WHERE id = 1"))
        Assert.Equal(2, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM [user]")))
        Assert.Equal(7L, Db.Scalar(Db.Bravania, "SELECT id FROM t0 WHERE kemu = 3"))
        Assert.Equal(90.0F, Db.Scalar(Db.Bravania, "SELECT cj FROM chengji WHERE ksid = 'clerk'"))
    End Sub

    <Fact>
    Public Sub WithoutTheOldDatabaseTheCopyFailsAfterTheNewOneIsEmptied()
        Db.EnsureInstalled()
        DropOldDatabase()
        Dim form As New up1._5_1._6.Form1()
        ' The label text before the press is kept, to show that a failed copy leaves it unchanged.
        Dim warning As String = Member(form, "lblstate").Text
        Assert.Throws(Of SqlException)(Sub() PressButton(form))
        Assert.Equal(warning, Member(form, "lblstate").Text)
        ' dw is empty afterwards: the new database was emptied before the copy failed.
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM dw")))
    End Sub

End Class

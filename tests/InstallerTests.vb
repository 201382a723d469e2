Imports System.Data.SqlClient
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class InstallerTests

    <Fact>
    Public Sub InstallAttachesTheDatabaseAndItsLoginSeesTheTables()
        ' Runs the installer action, then uses the bravania login to query exam and to call
        ' treedw, whose second column must be dwmc.
        Db.Install()
        Assert.Equal(0, CInt(Db.Scalar(Db.Bravania, "SELECT COUNT(*) FROM exam WHERE dh = 'none'")))
        Using cn As New SqlConnection(Db.Bravania)
            cn.Open()
            Dim cmd As New SqlCommand("dbo.treedw", cn)
            cmd.CommandType = CommandType.StoredProcedure
            Assert.Equal("dwmc", cmd.ExecuteReader().GetName(1))
        End Using
    End Sub

    <Fact>
    Public Sub InstallAgainIgnoresTheAttachAndLoginErrorsAndStillSetsThePassword()
        Db.EnsureInstalled()
        ' Changing the login's password makes Db.Bravania fail. Installing again must set the
        ' password back even though the attach and login steps meet existing objects.
        Db.Execute(Db.Bravania, "sp_password '<password>', 'changed', 'bravania'")
        Assert.Throws(Of SqlException)(Function() Db.Scalar(Db.Bravania, "SELECT 1"))
        Db.Install()
        Assert.Equal(1, CInt(Db.Scalar(Db.Bravania, "SELECT 1")))
    End Sub

End Class

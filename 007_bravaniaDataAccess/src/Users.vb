Imports bravania.Common.Data

Public Class Users

    ' The units that the user administers.
    Public Function IfUnitAdmByUid(ByVal uid As String) As AdmUnit
        Dim data As New AdmUnit
        ' An empty table means the user administers no unit. UnitManagePage sends such users away
        ' by this row count.
        Db.Fill(data, AdmUnit.ADMUNIT_TABLE, "SELECT id FROM dw WHERE adm = @uid", "@uid", uid)
        Return data
    End Function

End Class

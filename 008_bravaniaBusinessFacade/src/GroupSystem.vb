Imports bravania.Common.Data

Public Class GroupSystem

    Public Function InsertGroup(ByVal group As GroupData) As Boolean
        ' Returns the result of BusinessRules.Group's Insert unchanged.
        Return New BusinessRules.Group().Insert(group)
    End Function

End Class

' Unit management for a unit administrator (menu entry secure/dwgl.aspx): the unit tree beside the
' users of the chosen unit.
Public Class UnitManagePage
    Inherits PageBase
End Class

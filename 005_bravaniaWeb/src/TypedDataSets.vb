' The DataSets that the grids bind: the adapters' table mappings give them their tables.
Public Class dsExam
    Inherits DataSet
End Class

Public Class dsPaper
    Inherits DataSet
End Class

Public Class dsUser
    Inherits DataSet
End Class

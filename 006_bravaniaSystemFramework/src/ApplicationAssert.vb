' Assertions of the business rules and pages: a false condition throws with its message and the
' caller's line.
Public Class ApplicationAssert

    ' The line of the code that reads it, when the build carries line numbers; 0 otherwise.
    Public Shared ReadOnly Property LineNumber() As Integer
        Get
            Return New StackTrace(1, True).GetFrame(0).GetFileLineNumber()
        End Get
    End Property

    Public Shared Sub Check(ByVal condition As Boolean, ByVal errorText As String, ByVal lineNumber As Integer)
        If Not condition Then
            Throw New ApplicationException(errorText & " (line " & lineNumber & ")")
        End If
    End Sub

    Public Shared Sub CheckCondition(ByVal condition As Boolean, ByVal errorText As String, ByVal lineNumber As Integer)
        Check(condition, errorText, lineNumber)
    End Sub

End Class

Imports System.Collections.Specialized
Imports System.Configuration

' Reads the application's settings: the section handlers of web.config hand their
' NameValueCollection to ReadSetting, which falls back to the default when a key is absent or
' its value does not parse.
Public Class ApplicationConfiguration

    ' Called once when the site starts: loads the bravaniaConfiguration section, whose handler sets the
    ' connection string and page settings.
    Public Shared Sub OnApplicationStart(ByVal appPhysicalPath As String)
        ConfigurationManager.GetSection("bravaniaConfiguration")
    End Sub

    Public Shared Function ReadSetting(ByVal settings As NameValueCollection, ByVal key As String, ByVal defaultValue As String) As String
        Dim value As String = settings(key)
        If value Is Nothing Then Return defaultValue
        Return value
    End Function

    Public Shared Function ReadSetting(ByVal settings As NameValueCollection, ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim value As Integer
        If Integer.TryParse(settings(key), value) Then Return value
        Return defaultValue
    End Function

    Public Shared Function ReadSetting(ByVal settings As NameValueCollection, ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        Dim value As Boolean
        If Boolean.TryParse(settings(key), value) Then Return value
        Return defaultValue
    End Function

End Class

Namespace vb

    Public Class PageBase
        Inherits System.Web.UI.Page

#Region " Page Object 定义区 "

        Private Shared pageUrlBase As String = System.Web.HttpRuntime.AppDomainAppVirtualPath.TrimEnd("/"c)

#End Region

#Region " Const Event Function Property 定义区 "

        Public Shared ReadOnly Property UrlBase() As String
            Get
                Return pageUrlBase
            End Get
        End Property

        ' The first language the browser asks for, without its quality value; the thread's own
        ' culture when the browser names none, or none that the runtime knows.
        Public Shared Function UserLanguage() As String
            Dim languages() As String = System.Web.HttpContext.Current.Request.UserLanguages
            If Not languages Is Nothing AndAlso languages.Length > 0 Then
                Dim language As String = languages(0).Split(";"c)(0).Trim()
                Try
                    System.Globalization.CultureInfo.CreateSpecificCulture(language)
                    Return language
                Catch ex As ArgumentException
                End Try
            End If
            Return System.Threading.Thread.CurrentThread.CurrentCulture.Name
        End Function

        ' The signed-in user, kept in the session as ModuleBase keeps it; Nothing when nobody is.
        Public Property Customer() As DataSet
            Get
                Return TryCast(Session("Cache:Customer:"), DataSet)
            End Get
            Set(ByVal Value As DataSet)
                Session("Cache:Customer:") = Value
            End Set
        End Property

        ' The units the signed-in user administers.
        Public Property AdmUnit() As bravania.Common.Data.AdmUnit
            Get
                Return TryCast(Session("Cache:AdmUnit:"), bravania.Common.Data.AdmUnit)
            End Get
            Set(ByVal Value As bravania.Common.Data.AdmUnit)
                Session("Cache:AdmUnit:") = Value
            End Set
        End Property

#End Region

    End Class

End Namespace

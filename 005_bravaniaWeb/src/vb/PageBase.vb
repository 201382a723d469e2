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

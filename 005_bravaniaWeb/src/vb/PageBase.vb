Namespace vb

    Public Class PageBase
        Inherits System.Web.UI.Page

#Region " Page Object 定义区 "

        Private Shared pageUrlBase As String

#End Region

#Region " Const Event Function Property 定义区 "

        Public Shared ReadOnly Property UrlBase() As String
            Get
                Return pageUrlBase
            End Get
        End Property

#End Region

    End Class

End Namespace

' Keeps state shared by the application's user controls: a URL prefix and the current customer's
' dataset. The prefix falls back to PageBase.UrlBase when nothing has set it. The customer data
' lives in session state under a fixed key, so every control in the same session sees the same
' dataset.
Imports System.Web.UI
Imports bravania.Web.vb

''' <summary>
''' Base class of the application's user controls.
''' </summary>
Public Class ModuleBase
    Inherits UserControl

    Private Const UNHANDLED_EXCEPTION As String = "Unhandled Exception:"

    Private Const KEY_CACHECART As String = "Cache:ShoppingCart:"

    Private basePathPrefix As String

    ''' <summary>
    ''' Read lazily: the first get with no value set copies PageBase.UrlBase into the field, and
    ''' later gets return that cached copy.
    ''' </summary>
    Public Property PathPrefix() As String
        Get
            If (basePathPrefix Is Nothing) Then
                basePathPrefix = PageBase.UrlBase
            End If
            Return basePathPrefix
        End Get

        Set(ByVal Value As String)
            basePathPrefix = Value

        End Set

    End Property

    Private Const KEY_CACHECUSTOMER As String = "Cache:Customer:"
    ''' <summary>
    ''' Reading never throws: a missing or non-DataSet session entry gives Nothing.
    ''' </summary>
    Public Property Customer() As DataSet
        Get
            Try
                ' Assigning to the property name inside its own getter sets the value the getter
                ' returns.
                Customer = CType(Session(KEY_CACHECUSTOMER), DataSet)
            Catch
                Customer = Nothing
            End Try
        End Get
        Set(ByVal Value As DataSet)
            ' Setting Nothing removes the session entry rather than storing an empty value.
            If Value Is Nothing Then
                Session.Remove(KEY_CACHECUSTOMER)
            Else
                Session(KEY_CACHECUSTOMER) = Value
            End If
        End Set
    End Property

End Class

Option Strict On
Option Explicit On

Imports bravania.Common.Data
Imports bravania.DataAccess

''' <summary>
''' 返回组阅卷范围的xml描述.
''' </summary>
Public Class groupassign
	Inherits PageBase

#Region " Web 窗体设计器生成的代码 "

	'该调用是 Web 窗体设计器所必需的。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: Web 窗体设计器要求此方法调用
		'不要使用代码编辑器修改它
		InitializeComponent()
	End Sub

#End Region
	''' <summary>
	''' Writes the check-range data for the exam named by the "id" query value as XML. With no id
	''' the response body stays empty.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim id As String = Request.QueryString("id")
		If id = "" Or id Is Nothing Then
			Exit Sub
		End If
		Dim objdata As New CheckPaperData
		Dim objgroup As New CheckPapers
		' The CheckPaperData created above is replaced by the object the loader returns, and
		' GetXml turns that object into the body.
		objdata = objgroup.LoadCheckRangByExamId(id)
		objgroup = Nothing
		Dim s As String = objdata.GetXml

		' Content type, charset, encoding and the declaration all name GB2312 so they agree on the
		' bytes. Response.End keeps page markup out of the XML.
		Response.ContentType = "text/xml"
		Response.Charset = "GB2312"
		Response.ContentEncoding = System.Text.Encoding.GetEncoding("GB2312")
		Response.Write("<?xml version=""1.0"" encoding=""GB2312""?>" & s)
		Response.End()
	End Sub

End Class

Option Strict Off
Option Explicit On

Partial Public Class ExamEditPage

    '''<summary>
    '''SqlDataAdapter2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlDataAdapter2 As System.Data.SqlClient.SqlDataAdapter

    '''<summary>
    '''SqlSelectCommand2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlSelectCommand2 As System.Data.SqlClient.SqlCommand

    '''<summary>
    '''DataGrid2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DataGrid2 As System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''DsExam1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DsExam1 As bravania.Web.dsExam

    '''<summary>
    '''SqlContenet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection
End Class

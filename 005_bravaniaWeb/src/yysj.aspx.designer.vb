Option Strict Off
Option Explicit On

Partial Public Class PaperListPage

    '''<summary>
    '''SqlCommand3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlCommand3 As System.Data.SqlClient.SqlCommand

    '''<summary>
    '''SqlConnection1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection

    '''<summary>
    '''SqlCommand1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlCommand1 As System.Data.SqlClient.SqlCommand

    '''<summary>
    '''DsPaper1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DsPaper1 As bravania.Web.dsPaper

    '''<summary>
    '''SqlContenet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlContenet As System.Data.SqlClient.SqlConnection

    '''<summary>
    '''DataGrid1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''SqlDataAdapter1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlDataAdapter1 As System.Data.SqlClient.SqlDataAdapter

    '''<summary>
    '''SqlCommand2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlCommand2 As System.Data.SqlClient.SqlCommand
    '''<summary>
    '''SqlSelectCommand1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SqlSelectCommand1 As System.Data.SqlClient.SqlCommand
End Class

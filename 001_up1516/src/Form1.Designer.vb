Partial Class Form1
    Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
    Friend WithEvents SqlCmd As System.Data.SqlClient.SqlCommand

    'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	Friend WithEvents btnupdate As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlCnt1 = New System.Data.SqlClient.SqlConnection()
        Me.SqlCmd = New System.Data.SqlClient.SqlCommand()
        Me.btnupdate = New System.Windows.Forms.Button()
        Me.SqlCnt2 = New System.Data.SqlClient.SqlConnection()
        Me.lblstate = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        'SqlCnt1
        Me.SqlCnt1.ConnectionString = "data source=(local);initial catalog=master;integrated security=SSPI;persist secu" & _
            "rity info=False;packet size=4096"
        'btnupdate
        Me.btnupdate.Location = New System.Drawing.Point(112, 232)
        Me.btnupdate.Name = "btnupdate"
        Me.btnupdate.TabIndex = 0
        Me.btnupdate.Text = "开始升级"
        'SqlCnt2
        Me.SqlCnt2.ConnectionString = "data source=(local);initial catalog=bravania18;integrated security=SSPI;persist s" & _
            "ecurity info=False;packet size=4096"
        'lblstate
        Me.lblstate.Location = New System.Drawing.Point(24, 40)
        Me.lblstate.Name = "lblstate"
        Me.lblstate.Size = New System.Drawing.Size(256, 176)
        Me.lblstate.TabIndex = 1
        Me.lblstate.Text = "本程序将首先清除高版本的数据库内容，所以建议在升级完毕后，删除本程序，以防他人误用，导致高版本数据库" & _
            "数据丢失"
        'Form1
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 14)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblstate, Me.btnupdate})
        Me.Name = "Form1"
        Me.Text = "清正-专业网络考试系统1.7-1.8升级程序"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SqlCnt1 As System.Data.SqlClient.SqlConnection
    Friend WithEvents lblstate As System.Windows.Forms.Label
    Friend WithEvents SqlCnt2 As System.Data.SqlClient.SqlConnection
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsgTimeout
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents lblMsg As System.Windows.Forms.Label
	Friend WithEvents Button1 As System.Windows.Forms.Button
	Friend WithEvents Timer1 As System.Windows.Forms.Timer
	Friend WithEvents lblTime As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.lblMsg = New System.Windows.Forms.Label()
		Me.Button1 = New System.Windows.Forms.Button()
		Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
		Me.lblTime = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'lblMsg
		'
		Me.lblMsg.Location = New System.Drawing.Point(24, 22)
		Me.lblMsg.Name = "lblMsg"
		Me.lblMsg.Size = New System.Drawing.Size(398, 68)
		Me.lblMsg.TabIndex = 0
		Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'Button1
		'
		Me.Button1.Location = New System.Drawing.Point(328, 106)
		Me.Button1.Name = "Button1"
		Me.Button1.Size = New System.Drawing.Size(70, 22)
		Me.Button1.TabIndex = 1
		Me.Button1.Text = "OK"
		'
		'lblTime
		'
		Me.lblTime.Location = New System.Drawing.Point(30, 106)
		Me.lblTime.Name = "lblTime"
		Me.lblTime.Size = New System.Drawing.Size(252, 22)
		Me.lblTime.TabIndex = 2
		Me.lblTime.Text = "System will continue automatically in 20 seconds."
		'
		'frmMsgTimeout
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(446, 143)
		Me.ControlBox = False
		Me.Controls.Add(Me.lblTime)
		Me.Controls.Add(Me.Button1)
		Me.Controls.Add(Me.lblMsg)
		Me.Name = "frmMsgTimeout"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "QUAVOVEX Timed Message"
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class

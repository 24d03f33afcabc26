<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
    Inherits Form

    Private Sub InitializeComponent()
        Me.txtChannel = New TextBox()
        Me.btnOpen = New Button()
        Me.txtId = New TextBox()
        Me.txtData = New TextBox()
        Me.btnSend = New Button()
        Me.lstMessages = New ListBox()
        Me.lblStatus = New Label()
        Me.SuspendLayout()
        Me.txtChannel.Location = New Point(12, 12)
        Me.txtChannel.Text = "CAN-1"
        Me.btnOpen.Location = New Point(118, 10)
        Me.btnOpen.Text = "Open"
        Me.txtId.Location = New Point(12, 41)
        Me.txtId.Text = "123"
        Me.txtData.Location = New Point(118, 41)
        Me.txtData.Text = "01 02"
        Me.btnSend.Location = New Point(224, 39)
        Me.btnSend.Text = "Send"
        Me.lstMessages.Location = New Point(12, 70)
        Me.lstMessages.Size = New Size(300, 160)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New Point(12, 236)
        Me.ClientSize = New Size(324, 260)
        Me.Controls.AddRange(New Control() {Me.txtChannel, Me.btnOpen, Me.txtId, Me.txtData, Me.btnSend, Me.lstMessages, Me.lblStatus})
        Me.Text = "VbSample"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents txtChannel As TextBox
    Friend WithEvents btnOpen As Button
    Friend WithEvents txtId As TextBox
    Friend WithEvents txtData As TextBox
    Friend WithEvents btnSend As Button
    Friend WithEvents lstMessages As ListBox
    Friend WithEvents lblStatus As Label
End Class

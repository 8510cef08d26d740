<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmQuestionBox
    Inherits LANTAVIA_DX_Controls.LANTAVIA_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                If Not btnResponse Is Nothing Then btnResponse.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblMessage = New System.Windows.Forms.Label()
        btnCancel = New System.Windows.Forms.Button()
        lblSpacer = New System.Windows.Forms.Label()
        SuspendLayout()
        ' 
        ' lblMessage
        ' 
        lblMessage.AutoSize = True
        lblMessage.Location = New Drawing.Point(5, 25)
        lblMessage.MaximumSize = New Drawing.Size(575, 80)
        lblMessage.Name = "lblMessage"
        lblMessage.Size = New Drawing.Size(50, 13)
        lblMessage.TabIndex = 0
        lblMessage.Text = "Message"
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Drawing.Point(108, 53)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Drawing.Size(72, 24)
        btnCancel.TabIndex = 1
        btnCancel.Text = "&Cancel"
        btnCancel.UseVisualStyleBackColor = True
        btnCancel.Visible = False
        ' 
        ' lblSpacer
        ' 
        lblSpacer.AutoSize = True
        lblSpacer.Location = New Drawing.Point(5, 79)
        lblSpacer.MaximumSize = New Drawing.Size(575, 80)
        lblSpacer.Name = "lblSpacer"
        lblSpacer.Size = New Drawing.Size(0, 13)
        lblSpacer.TabIndex = 0
        lblSpacer.Tag = "This is a spacer to auto size the form correctly."
        ' 
        ' frmQuestionBox
        ' 
        AutoScaleDimensions = New Drawing.SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        AutoSize = True
        ClientSize = New Drawing.Size(584, 112)
        ControlBox = False
        Controls.Add(btnCancel)
        Controls.Add(lblSpacer)
        Controls.Add(lblMessage)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        MaximumSize = New Drawing.Size(600, 300)
        MinimumSize = New Drawing.Size(300, 100)
        Name = "frmQuestionBox"
        StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Text = "frmQuestionBox"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblSpacer As System.Windows.Forms.Label
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmErrorMessage
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents rtbErrorMessage As System.Windows.Forms.RichTextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FrmErrorMessage))
        Me.rtbErrorMessage = New System.Windows.Forms.RichTextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'rtbErrorMessage
        '
        Me.rtbErrorMessage.BackColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.rtbErrorMessage.Location = New System.Drawing.Point(0, 0)
        Me.rtbErrorMessage.Name = "rtbErrorMessage"
        Me.rtbErrorMessage.Size = New System.Drawing.Size(688, 368)
        Me.rtbErrorMessage.TabIndex = 0
        Me.rtbErrorMessage.Text = ""
        '
        'btnOK
        '
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Location = New System.Drawing.Point(272, 376)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(136, 48)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'FrmErrorMessage
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(688, 429)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.rtbErrorMessage)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmErrorMessage"
        Me.Text = "Error"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfig
    Inherits System.Windows.Forms.Form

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
    Public WithEvents OK As System.Windows.Forms.Button
    Public WithEvents Cancel As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
        Me.OK = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.sXML = New System.Windows.Forms.TextBox()
        Me.eLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'OK
        '
        Me.OK.BackColor = System.Drawing.SystemColors.Control
        Me.OK.Cursor = System.Windows.Forms.Cursors.Default
        Me.OK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OK.Location = New System.Drawing.Point(142, 135)
        Me.OK.Name = "OK"
        Me.OK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OK.Size = New System.Drawing.Size(73, 20)
        Me.OK.TabIndex = 7
        Me.OK.Text = "OK"
        Me.OK.UseVisualStyleBackColor = True
        '
        'Cancel
        '
        Me.Cancel.BackColor = System.Drawing.SystemColors.Control
        Me.Cancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Cancel.Location = New System.Drawing.Point(223, 135)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Cancel.Size = New System.Drawing.Size(73, 20)
        Me.Cancel.TabIndex = 8
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'sXML
        '
        Me.sXML.AcceptsReturn = True
        Me.sXML.BackColor = System.Drawing.SystemColors.Window
        Me.sXML.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.sXML.ForeColor = System.Drawing.SystemColors.WindowText
        Me.sXML.Location = New System.Drawing.Point(72, 48)
        Me.sXML.MaxLength = 0
        Me.sXML.Multiline = True
        Me.sXML.Name = "sXML"
        Me.sXML.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.sXML.Size = New System.Drawing.Size(224, 75)
        Me.sXML.TabIndex = 10
        '
        'eLabel
        '
        Me.eLabel.AutoSize = True
        Me.eLabel.BackColor = System.Drawing.Color.Transparent
        Me.eLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.eLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.eLabel.Location = New System.Drawing.Point(12, 51)
        Me.eLabel.Name = "eLabel"
        Me.eLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.eLabel.Size = New System.Drawing.Size(32, 13)
        Me.eLabel.TabIndex = 9
        Me.eLabel.Text = "&XML:"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(286, 26)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "This is not a user screen. It is the application's responsibility to provide the U" & _
    "I for CommonDevice configuration."
        '
        'frmConfig
        '
        Me.AcceptButton = Me.OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(308, 165)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.sXML)
        Me.Controls.Add(Me.eLabel)
        Me.Controls.Add(Me.OK)
        Me.Controls.Add(Me.Cancel)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(112, 117)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Unified Communications configuration"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents sXML As System.Windows.Forms.TextBox
    Public WithEvents eLabel As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
End Class

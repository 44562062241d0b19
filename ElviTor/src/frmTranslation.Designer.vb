<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmTranslation
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblApplication = New System.Windows.Forms.Label()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.lvPhrases = New System.Windows.Forms.ListView()
        Me.colContext = New System.Windows.Forms.ColumnHeader()
        Me.colEnglish = New System.Windows.Forms.ColumnHeader()
        Me.colTranslation = New System.Windows.Forms.ColumnHeader()
        Me.txtTranslation = New System.Windows.Forms.TextBox()
        Me.txtNotes = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblApplication
        '
        Me.lblApplication.Location = New System.Drawing.Point(12, 9)
        Me.lblApplication.Name = "lblApplication"
        Me.lblApplication.Size = New System.Drawing.Size(200, 16)
        '
        'lblLanguage
        '
        Me.lblLanguage.Location = New System.Drawing.Point(220, 9)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(200, 16)
        '
        'lvPhrases
        '
        Me.lvPhrases.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lvPhrases.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colContext, Me.colEnglish, Me.colTranslation})
        Me.lvPhrases.FullRowSelect = True
        Me.lvPhrases.HideSelection = False
        Me.lvPhrases.Location = New System.Drawing.Point(12, 30)
        Me.lvPhrases.MultiSelect = False
        Me.lvPhrases.Name = "lvPhrases"
        Me.lvPhrases.Size = New System.Drawing.Size(460, 250)
        Me.lvPhrases.View = System.Windows.Forms.View.Details
        Me.colContext.Text = "Context"
        Me.colContext.Width = 100
        Me.colEnglish.Text = "English"
        Me.colEnglish.Width = 170
        Me.colTranslation.Text = "Translation"
        Me.colTranslation.Width = 170
        '
        'txtTranslation
        '
        Me.txtTranslation.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtTranslation.Location = New System.Drawing.Point(12, 290)
        Me.txtTranslation.Name = "txtTranslation"
        Me.txtTranslation.Size = New System.Drawing.Size(379, 20)
        '
        'txtNotes
        '
        Me.txtNotes.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtNotes.Location = New System.Drawing.Point(12, 316)
        Me.txtNotes.Name = "txtNotes"
        Me.txtNotes.Size = New System.Drawing.Size(379, 20)
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(397, 288)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.Text = "Save"
        '
        'frmTranslation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 346)
        Me.Controls.Add(Me.lblApplication)
        Me.Controls.Add(Me.lblLanguage)
        Me.Controls.Add(Me.lvPhrases)
        Me.Controls.Add(Me.txtTranslation)
        Me.Controls.Add(Me.txtNotes)
        Me.Controls.Add(Me.btnSave)
        Me.Name = "frmTranslation"
        Me.Text = "Translation"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents lblApplication As System.Windows.Forms.Label
    Public WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents lvPhrases As System.Windows.Forms.ListView
    Friend WithEvents colContext As System.Windows.Forms.ColumnHeader
    Friend WithEvents colEnglish As System.Windows.Forms.ColumnHeader
    Friend WithEvents colTranslation As System.Windows.Forms.ColumnHeader
    Friend WithEvents txtTranslation As System.Windows.Forms.TextBox
    Friend WithEvents txtNotes As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
End Class

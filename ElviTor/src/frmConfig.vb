Option Strict On
Option Explicit On

Friend Class frmConfig

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo [Catch]

        sXML.Text = devCommon.ConfigTemp.OuterXml

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & " @ devUC.frmConfig.Form_Load")
        Resume Next
    End Sub
    ''' <summary>
    ''' Replaces the temporary configuration with the edited XML and closes with OK.
    ''' </summary>
    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
        On Error GoTo [Catch]

        ' Text that does not parse keeps the dialog open and the configuration as it was.
        If XmlHelper.StringToElement(sXML.Text) Is Nothing Then Exit Sub
        ' A packet holding only the caption is set first, then the edited one.
        devCommon.ConfigTemp = New dbPacket
        devCommon.ConfigTemp.Value("Caption") = "UC"
        devCommon.ConfigTemp = New dbPacket(XmlHelper.StringToElement(sXML.Text))

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & " @ devUC.frmConfig.OK_Click")
        Resume Next
    End Sub
    Private Sub Cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo [Catch]

        ' ConfigTemp is left unchanged on cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & " @ devUC.frmConfig.Cancel_Click")
        Resume Next
    End Sub

End Class

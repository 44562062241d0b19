Imports System.IO
Imports System.Runtime.Remoting.Activation
Imports System.Windows.Forms

Public Class ProgramTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        HangupAll()
    End Sub

    <Fact>
    Public Sub ElviTorStartsAndServesDeviceSrvOverIpc()
        ' The program is started from the folder of the assembly that holds Device. Running it
        ' without the shell gives a process handle that Kill can end.
        Dim oProgram As Process = Process.Start(New ProcessStartInfo(Path.Combine(Path.GetDirectoryName(GetType(Device).Assembly.Location), "ElviTor.exe")) With {.UseShellExecute = False})
        Try
            Dim oSrv As DeviceSrv = Nothing
            Assert.True(WaitFor(Function()
                                    Try
                                        oSrv = Activator.CreateInstance(GetType(DeviceSrv), Nothing, {New UrlAttribute("ipc://ElviTor")})
                                        Return oSrv.IsReady
                                    Catch
                                        Return False
                                    End Try
                                End Function, 60))
            ' One handset calls the other, which answers, holds, takes back and hangs up.
            Assert.Contains("<Result>SUCCESS</Result>", oSrv.MakeCall(NumberB))
            ' The ringing connection's id is used for the whole sequence: answer, hold, unhold,
            ' hang up. The state shown in Connections is checked after each step, and no
            ' connections remain at the end.
            Dim sRinging As String = oSrv.GetConnectionId("Ringing")
            Assert.Contains("<Result>SUCCESS</Result>", oSrv.Answer(sRinging))
            Assert.Contains("<State>CONNECTED</State>", CType(oSrv.GetProperty("Connections"), dbPacket).OuterXml)
            Assert.Contains("<Result>SUCCESS</Result>", oSrv.Hold(sRinging))
            Assert.Contains("<State>HELD</State>", CType(oSrv.GetProperty("Connections"), dbPacket).OuterXml)
            Assert.Contains("<Result>SUCCESS</Result>", oSrv.Unhold(sRinging))
            Assert.Contains("<Result>SUCCESS</Result>", oSrv.Hangup(sRinging))
            Assert.Equal(0, CType(oSrv.GetProperty("Connections"), dbPacket).Count)
            ' Contacts by name and by number, the directory's from the cache.
            Assert.True(WaitFor(Function() oSrv.Search("Contact", "<Filter><Who>alice</Who></Filter>").Contains("<Id>Directory:d1</Id>")))
            Assert.Contains("<Id>PhoneB:p1</Id>", oSrv.Search("Contact", "<Filter><Who>eve</Who></Filter>"))
            Assert.Contains("<Id>Directory:d2</Id>", oSrv.Search("Contact", "<Filter><Telephone>02071234002</Telephone></Filter>"))
            Assert.StartsWith("<Capabilities>", oSrv.GetProperty("Capabilities"))
            Assert.StartsWith("<Log>", oSrv.GetProperty("Log"))
            ' The configuration packet returned over the channel has three child entries.
            Assert.Equal(3, CType(oSrv.GetProperty("Configuration"), dbPacket).Count)
            ' No account grants the CRM or OPERATOR licence.
            oSrv.SetEventId("ElviTor-Start")
            Assert.Contains("<Event>ABORTED</Event>", oSrv.GetEvent())
        Finally
            ' Kill runs in Finally so the started program does not outlive a failed assertion.
            oProgram.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Acts on the configuration dialog once it is shown, from the dialog's own message loop.
    ''' </summary>
    Private Sub WhenShown(ByVal oAct As Action(Of Form))
        ' A Forms Timer ticks on the thread whose message loop runs the modal dialog. The tick
        ' checks every 100 ms for a form named "frmConfig", and it stops before acting so the
        ' action runs once.
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim frm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "frmConfig")
                                    If frm Is Nothing Then Exit Sub
                                    oTimer.Stop()
                                    oAct(frm)
                                End Sub
        oTimer.Start()
    End Sub

    <Fact>
    Public Sub ConfigureReturnsTheEditedXmlOrTheOldOne()
        Dim xConfig As New dbPacket("Configuration", "Caption=UC")
        WhenShown(Sub(frm)
                      Assert.Equal(xConfig.OuterXml, frm.Controls("sXML").Text)
                      frm.Controls("sXML").Text = "<Configuration><Caption>Edited</Caption></Configuration>"
                      CType(frm.Controls("OK"), Button).PerformClick()
                  End Sub)
        ' Configure blocks until the dialog closes and returns a result whose default property
        ' reads the edited caption.
        Assert.Equal("Edited", Dev.Configure(xConfig)("Caption"))

        Dim bRightToLeft As Boolean = False
        ' A Hebrew translation should lay the dialog out right to left. The layout is captured
        ' inside the callback because the form is gone once Configure returns.
        Dev.SetProperty("Translation", New Translation(gAppDisplayName, "Hebrew"))
        WhenShown(Sub(frm)
                      bRightToLeft = frm.RightToLeft = RightToLeft.Yes AndAlso frm.RightToLeftLayout
                      ' XML that does not parse keeps the dialog open.
                      frm.Controls("sXML").Text = "<Configuration><Caption>Lost"
                      ' Pressing OK with XML that does not parse leaves the dialog open, so the
                      ' text can still be replaced and Cancel pressed.
                      CType(frm.Controls("OK"), Button).PerformClick()
                      frm.Controls("sXML").Text = "<Configuration><Caption>Lost</Caption></Configuration>"
                      CType(frm.Controls("Cancel"), Button).PerformClick()
                  End Sub)
        Dim rCancel As dbResult = Dev.Configure(xConfig)
        ' The English translation is restored before the asserts, so a failing assert does not
        ' leave Hebrew set for later tests.
        Dev.SetProperty("Translation", New Translation(gAppDisplayName, "EnglishUK"))
        ' Cancel returns the configuration as it was passed in, not the text left in the dialog.
        Assert.Equal("UC", rCancel("Caption"))
        Assert.True(bRightToLeft)
    End Sub

    <Fact>
    Public Sub DeviceSrvAnswersInXmlBehindTheLicence()
        Dev()
        Dim oSrv As New DeviceSrv
        Assert.True(oSrv.IsReady)
        Assert.Contains("SUCCESS", oSrv.Load())
        oSrv.SetEventId("ElviTor-Licence")
        Dim sEvent As String = oSrv.GetEvent()
        Assert.Contains("<Event>ABORTED</Event>", sEvent)
        Assert.Contains("CRM", sEvent)
        ' The queue is empty once its only event has been taken, so the next GetEvent gives
        ' Nothing.
        Assert.Null(oSrv.GetEvent())
        ' Another client's handle is its own: taking this client's last event leaves it set.
        Dim oOther As New DeviceSrv
        oSrv.SetEventId("ElviTor-Licence")
        oOther.SetEventId("ElviTor-Other")
        Assert.NotNull(oSrv.GetEvent())
        ' WaitOne(0) only tests whether the other client's handle is signalled, without waiting.
        Assert.True(Threading.EventWaitHandle.OpenExisting("ElviTor-Other").WaitOne(0))
        Assert.NotNull(oOther.GetEvent())
        ' Without the licence no device event reaches the queue.
        oSrv.MakeCall(NumberB)
        Dim sRinging As String = oSrv.GetConnectionId("Ringing")
        Assert.Null(oSrv.GetEvent())
        Assert.Contains("<Result>SUCCESS</Result>", oSrv.Answer(sRinging))
        ' An empty destination is refused with MISSINGPARAMETER before any transfer is tried.
        Assert.Contains("<ErrorCode>MISSINGPARAMETER</ErrorCode>", oSrv.TransferComplete(sRinging, ""))
        Assert.Contains("<Result>SUCCESS</Result>", oSrv.Hangup(sRinging))
        ' ValidateDestination returns an Integer, so the enum is converted before comparing.
        Assert.Equal(CInt(ValidationResult.Valid), oSrv.ValidateDestination(NumberB, False))
        Assert.Contains("<Id>Directory:d2</Id>", oSrv.Search("Contact", "<Filter><Who>bob</Who></Filter>"))
        Assert.Contains("<Action>Dial</Action>", oSrv.GetActions(New dbPacket("Contact", "Id=Directory:d2"), "Contact"))
        Assert.StartsWith("<PeerTypes>", oSrv.GetProperty("PeerTypes"))
        Assert.Equal("ElviTor.CommonDevice", oSrv.GetProperty("ShortName"))
        ' The "Icon16" picture is 16 pixels wide.
        Assert.Equal(16, oSrv.GetPicture("Icon16", "AMBIGUOUS").Width)
        Assert.Contains("SUCCESS", oSrv.Unload())
    End Sub

End Class

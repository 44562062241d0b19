Option Strict Off
Option Explicit On

Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Text.RegularExpressions

Module Program

    ''' <summary>
    ''' The start of ElviTor.exe: the common device is set up with the accounts of the settings file
    ''' beside the program, in the language of the -language= switch, and is served to other
    ''' programs as DeviceSrv at ipc://ElviTor until the program is closed.
    ''' </summary>
    Public Sub Main()
        On Error GoTo [Catch]

        Dim oDevice As Device = Device.GetInstance
        oDevice.SetProperty("Translation", New Translation(gAppDisplayName, Regex.Match(Command(), "-language=(\S*)", RegexOptions.IgnoreCase).Groups(1).Value))
        oDevice.Initialize(Common.Settings.SubPacket("Configuration"))
        Dim rResult As dbResult = oDevice.Load()
        If Not rResult.Success Then DealError(rResult.ErrorText & "  @  Program.Load")

        ChannelServices.RegisterChannel(New IpcChannel("ElviTor"), False)
        RemotingConfiguration.RegisterActivatedServiceType(GetType(DeviceSrv))
        Application.Run()

        Exit Sub
[Catch]:
        DealError(Err.Description & "  @  Program.Main")
        Resume Next
    End Sub

End Module

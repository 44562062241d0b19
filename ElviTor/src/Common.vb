Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Helpers shared by the whole program and by the libraries that use it (ContactsLib calls them as
''' Common.). Settings come from the file that ships beside ElviTor.exe.
''' </summary>
Public Module Common

    Public gAppDisplayName As String = "ElviTor"

    Private Const SettingsFile As String = "ElviTor.xml"
    Private m_Settings As dbPacket = Nothing

    Public Sub DealError(ByVal sError As String)
        ' Errors are reported and the caller carries on, as every On Error handler here expects.
        Console.Error.WriteLine(Format(Now, "HH:mm:ss.fff") & " Error: " & sError)
    End Sub

    Public Sub DiagnosticsOutput(ByVal sText1 As String, ByVal sText2 As String, ByVal sText3 As String, ByVal sText4 As String)
        Trace.WriteLine(Format(Now, "HH:mm:ss.fff") & " " & Trim(sText1 & " " & sText2 & " " & sText3 & " " & sText4))
    End Sub

    ''' <summary>
    ''' A new id in Guid.ToString form, e.g. "0f8fad5b-d9cb-469f-a165-70867728950e", wrapped in
    ''' braces when bBraces is set.
    ''' </summary>
    Public Function GetGuid(ByVal bBraces As Boolean) As String
        If bBraces Then Return Guid.NewGuid.ToString("B")
        Return Guid.NewGuid.ToString
    End Function

    ''' <summary>
    ''' "1", "-1", "True", "Yes", "Y" and "On" in any case, or any other non-zero number.
    ''' </summary>
    Public Function IsTrue(ByVal oValue As Object) As Boolean
        On Error GoTo ErrHandler
        Dim sValue As String = UCase(Trim(oValue & ""))
        Select Case sValue
            Case "TRUE", "YES", "Y", "ON" : Return True
        End Select
        If IsNumeric(sValue) Then Return Val(sValue) <> 0
        Return False
ErrHandler:
        DealError(Err.Description & "  @  Common.IsTrue")
        Return False
    End Function

    Public Function Exist(ByVal sPath As String) As Boolean
        If Len(sPath) = 0 Then Return False
        Return File.Exists(sPath)
    End Function

    ''' <summary>
    ''' Capitals at the start of each word. The rest of each word is lower-cased unless bKeepCase,
    ''' so "ON THE PHONE" gives "On The Phone".
    ''' </summary>
    Public Function Proper(ByVal sText As String, ByVal bKeepCase As Boolean) As String
        If Not bKeepCase Then Return StrConv(sText & "", VbStrConv.ProperCase)
        sText = sText & ""
        For Each oMatch As Match In Regex.Matches(sText, "\b\w")
            Mid(sText, oMatch.Index + 1, 1) = UCase(oMatch.Value)
        Next
        Return sText
    End Function

    ''' <summary>
    ''' The words of a text, joined by commas: "Smith, John (Sales)" gives "Smith,John,Sales". With
    ''' bUpper the words are upper-cased, so searches can match them whatever their case.
    ''' </summary>
    Public Function WordsOnly(ByVal sText As String, ByVal bUpper As Boolean) As String
        Dim sWords As String = Replace(Trim(Regex.Replace(sText & "", "[^\p{L}\p{N}]+", " ")), " ", ",")
        If bUpper Then Return UCase(sWords)
        Return sWords
    End Function

    ''' <summary>
    ''' The name after the last folder separator: "c:\x\devUC.dll" gives "devUC.dll".
    ''' </summary>
    Public Function FileEnd(ByVal sPath As String) As String
        Return Mid(sPath, Math.Max(InStrRev(sPath, "\"), InStrRev(sPath, "/")) + 1)
    End Function

    ''' <summary>
    ''' A value from the settings file beside the program, by path, e.g. "Machine\Language\Directory";
    ''' the default when the file or the value is missing.
    ''' </summary>
    Public Function GetSetting(ByVal sPath As String, ByVal oDefault As Object) As Object
        On Error GoTo ErrHandler
        Return Settings.Value(sPath, oDefault)
ErrHandler:
        DealError(Err.Description & "  @  Common.GetSetting")
        Return oDefault
    End Function

    Public Function Settings() As dbPacket
        On Error GoTo ErrHandler
        If m_Settings Is Nothing Then
            Dim sFile As String = My.Application.Info.DirectoryPath & "\" & SettingsFile
            If Exist(sFile) Then
                m_Settings = UCDatabase.StringToPacket(File.ReadAllText(sFile))
            Else
                m_Settings = New dbPacket("Settings")
            End If
        End If
        Return m_Settings
ErrHandler:
        DealError(Err.Description & "  @  Common.Settings")
        Resume Next
    End Function

    ''' <summary>
    ''' Loads the assembly and creates the named class in it, the way account plug-ins are
    ''' started. Nothing when the file or the class cannot be had.
    ''' </summary>
    Public Function CreateNetObjectFrom(ByVal sAssemblyPath As String, ByVal sClassName As String) As Object
        On Error GoTo ErrHandler
        Return Assembly.LoadFrom(sAssemblyPath).CreateInstance(sClassName, True)
ErrHandler:
        DealError(Err.Description & "  @  Common.CreateNetObjectFrom: " & sAssemblyPath & " " & sClassName)
        Return Nothing
    End Function

End Module

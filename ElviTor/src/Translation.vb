' Translates user-interface text into one chosen language through a per-language dictionary file,
' opened over OLE DB, whose Words table maps English phrases to translations. Initialize must run
' first, either directly or through the two-argument constructor: it resolves the language, opens
' the dictionary and may show a debug window; without a dictionary file, text passes through
' unchanged. Translate takes off the decorations around a phrase (colon, trailing number,
' ellipsis, parentheses, accelerator, count tags), sends the core to TranslateWord for lookup,
' then rebuilds the phrase. TranslateComponent and TranslateControl walk forms, tool strips and
' control trees, translating captions and mirroring layouts for right-to-left languages, while
' FormatNice, TranslateDuration and TranslateDateTime build display strings. In create mode,
' phrases not yet in the dictionary are inserted along with the name of the form or control they
' came from, held in m_dbgContext.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports Microsoft.VisualBasic

''' <summary>
''' One instance serves one language at a time; every member shares its connection, language name
''' and debug state.
''' </summary>
Public Class Translation

    ''' <summary>
    ''' Two-letter code that GetLanguageCode derives from the resolved language name; it stays
    ''' without a value for names that table lacks, such as TEST.
    ''' </summary>
    Public LanguageCode As String = ""
    Private m_Application As String
    ''' <summary>
    ''' Upper-cased language name, which also names the dictionary file, e.g. DEUTSCH opens
    ''' DEUTSCH.dct in the language directory.
    ''' </summary>
    Private m_Language As String
    ''' <summary>
    ''' Nothing when no dictionary file exists, which makes TranslateWord return text unchanged and
    ''' TranslateComponent do nothing; otherwise an open dictionary connection, or for TEST a
    ''' connection that is never opened.
    ''' </summary>
    Private m_Conn As OleDbConnection
    ''' <summary>
    ''' Debug window, created only in debug, create or TEST mode; DebugOutput reports every
    ''' dictionary lookup to it.
    ''' </summary>
    Private m_dbgForm As frmTranslation = Nothing
    ''' <summary>
    ''' Name of the form or control whose text is being translated; in create mode it is written to
    ''' the Usage column so each phrase records where it appears.
    ''' </summary>
    Private m_dbgContext As String = ""
    ''' <summary>
    ''' When True, phrases missing from the dictionary are inserted with an empty translation, and
    ''' existing phrases collect usage context.
    ''' </summary>
    Private m_dbgCreate As Boolean = False
    ''' <summary>
    ''' Three letters that TranslateDuration takes one by one as the abbreviated hour, minute and
    ''' second suffixes; Initialize replaces them with the dictionary's translation of "hms".
    ''' </summary>
    Private m_HMS As String = "hms"
    ''' <summary>
    ''' True only for ARABIC and HEBREW; it drives the RightToLeft property, form layout mirroring
    ''' and image flipping.
    ''' </summary>
    Private m_RightToLeft As Boolean = False

    ''' <summary>
    ''' Windows API that returns the current user's language identifier; GetDefaultLanguage reads
    ''' it.
    ''' </summary>
    Public Declare Function GetUserDefaultLangID Lib "kernel32" () As Integer

    ''' <summary>
    ''' Leaves the instance unconfigured: m_Conn stays Nothing, so Translate still strips and
    ''' rebuilds phrases but never changes their words until Initialize is called.
    ''' </summary>
    Public Sub New()
    '******************************************************************************************
    '* Type      : Constructor
    '* Purpose   : Creates an instance of the Translation class.
    '******************************************************************************************

    End Sub

    Public Sub New(ByVal sApplication As String, ByVal sLanguage As String)
    '******************************************************************************************
    '* Type      : Constructor
    '* Purpose   : Creates an instance of the Translation class
    '* Inputs    : sApplication   - Application (e.g., GLReports)
    '*           : sLanguage      - Language (e.g., English)
    '* Collaboration: Called by various applications
    '******************************************************************************************

        Initialize(sApplication, sLanguage)
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: resolve the language, derive the code and direction, read
    ''' settings and command-line switches, show the debug window if asked, open the dictionary,
    ''' then translate the duration suffixes, which needs the connection.
    ''' </summary>
    Public Sub Initialize(ByVal sApplication As String, ByVal sLanguage As String)
    '******************************************************************************************
    '* Type      : Sub
    '* Purpose   : initializes variables
    '* Inputs    : sApplication - application name (CIC, TUI)
    '*           : sLanguage - English, German, etc.
    '******************************************************************************************

        On Error GoTo L0
        ' Error prologue: a runtime error below jumps to L0, is reported to Common.DealError with
        ' the routine name, and Resume Next carries on with the statement after the one that
        ' failed. Most routines in this class use the same pattern, so a failing step never aborts
        ' the caller.
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.Init")
        Resume Next
L1:

        Dim sExe As String = My.Application.Info.DirectoryPath

        m_Application = sApplication
        m_Language = UCase(sLanguage)
        ' An empty language falls back to the Windows user language, and to ENGLISHUS if that also
        ' comes back empty.
        If Len(m_Language) = 0 Or m_Language = "" Then
            m_Language = GetDefaultLanguage()
        End If
        If Len(m_Language) = 0 Then m_Language = "ENGLISHUS"

        LanguageCode = GetLanguageCode(m_Language)
        m_RightToLeft = (UCase(m_Language) = "ARABIC" Or UCase(m_Language) = "HEBREW")

        ' The -devicesource switch swaps the default directory for a fixed development folder; a
        ' Machine\Language\Directory setting still overrides either default.
        If InStr(Command(), "-devicesource", CompareMethod.Text) > 0 Then
            sExe = "c:\source\suite.30\Language\"
        End If
        sExe = CStr(Common.GetSetting("Machine\Language\Directory", sExe))
        ' Create mode is switched on by the Machine\Language\Create setting or by the
        ' -CreateDictionary switch.
        If Common.IsTrue(CStr(Common.GetSetting("Machine\Language\Create", "0"))) Or InStr(Command(), "-CreateDictionary", CompareMethod.Text) > 0 Then m_dbgCreate = True
        ' The debug window opens for the Debug setting, the TEST language, create mode or the
        ' -Translator switch, and it gets this instance so it can call back into it.
        If Common.IsTrue(CStr(Common.GetSetting("Machine\Language\Debug", "0"))) Or sLanguage = "TEST" Or m_dbgCreate Or InStr(Command(), "-Translator", CompareMethod.Text) > 0 Then
            m_dbgForm = New frmTranslation
            m_dbgForm.lblApplication.Text = m_Application
            m_dbgForm.lblLanguage.Text = m_Language
            m_dbgForm.oTranslation = Me
            m_dbgForm.Show()
        End If

        ' The "x" prefix keeps Right valid for an empty directory, which then becomes "\" so the
        ' file name can be appended directly.
        If Right("x" & sExe, 1) <> "\" Then sExe = sExe & "\"
        If Common.Exist(sExe & m_Language & ".dct") Then
            m_Conn = New OleDbConnection
            ' The ACE provider is used in 64-bit processes because the Jet 4.0 provider is
            ' available only to 32-bit processes.
            If Environment.Is64BitProcess Then
                m_Conn.ConnectionString = "Provider=Microsoft.Ace.OLEDB.12.0;Data source=" & sExe & m_Language & ".dct"
            Else
                m_Conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & sExe & m_Language & ".dct"
            End If
            m_Conn.Open()
        ElseIf sLanguage = "TEST" Then
            m_Conn = New OleDbConnection
        Else
            m_Conn = Nothing
        End If

        ' Must run after the connection is set up; before that, the lookup would always return
        ' "hms" unchanged.
        m_HMS = Translate("hms")

    End Sub

    ''' <summary>
    ''' Maps an upper-cased language name to its two-letter code; any name not listed leaves the
    ''' result as Nothing.
    ''' </summary>
    Public Function GetLanguageCode(ByVal sLanguage As String) As String
    '******************************************************************************************
    '* Procedure : GetLanguageCode
    '* Inputs    : sLanguage
    '******************************************************************************************

    On Error GoTo L0
    GoTo L1
L0:
    Common.DealError(Err.Description & "  @  Translation.GetLanguageCode")
    Resume Next
L1:

    Select Case UCase(sLanguage)
      Case "ARABIC"
        GetLanguageCode = "ar"
      Case "BRASILEIRO"
        GetLanguageCode = "br"
      Case "BULGARIAN"
        GetLanguageCode = "bg"
      Case "CHINESES"
        GetLanguageCode = "zs"
      Case "CHINESET"
        GetLanguageCode = "zt"
      Case "CROATIAN"
        GetLanguageCode = "hr"
      Case "CESKY"
        GetLanguageCode = "cz"
      Case "DANSK"
        GetLanguageCode = "da"
      Case "NEDERLANDS"
        GetLanguageCode = "nl"
      Case "ENGLISHUK"
        GetLanguageCode = "uk"
      Case "ENGLISHUS"
        GetLanguageCode = "us"
      Case "SUOMI"
        GetLanguageCode = "fi"
      Case "FRANCAIS"
        GetLanguageCode = "fr"
      Case "DEUTSCH"
        GetLanguageCode = "de"
      Case "GREEK"
        GetLanguageCode = "el"
      Case "HEBREW"
        GetLanguageCode = "he"
      Case "MAGYAR"
        GetLanguageCode = "hu"
      Case "ICELANDIC"
        GetLanguageCode = "is"
      Case "ITALIANO"
        GetLanguageCode = "it"
      Case "JAPANESE"
        GetLanguageCode = "ja"
      Case "KOREAN"
        GetLanguageCode = "ko"
      Case "LITHUANIAN"
        GetLanguageCode = "lt"
      Case "NORSK"
        GetLanguageCode = "no"
      Case "POLSKI"
        GetLanguageCode = "pl"
      Case "PORTUGUES"
        GetLanguageCode = "pt"
      Case "ROMANA"
        GetLanguageCode = "ro"
      Case "RUSSIAN"
        GetLanguageCode = "ru"
      Case "SERBIAN"
        GetLanguageCode = "sr"
      Case "SLOVENSKY"
        GetLanguageCode = "sk"
      Case "SLOVENSCINA"
        GetLanguageCode = "si"
      Case "ESPANOL"
        GetLanguageCode = "es"
      Case "SVENSK"
        GetLanguageCode = "sv"
      Case "TURKISH"
        GetLanguageCode = "tr"
      Case "CYMRAEG"
        GetLanguageCode = "cy"
    End Select

  End Function


    ''' <summary>
    ''' True only when a dictionary file was opened; both the missing-dictionary case and TEST's
    ''' unopened connection give False.
    ''' </summary>
    Public ReadOnly Property Ready() As Boolean
        Get
            If m_Conn Is Nothing Then Return False
            Return (m_Conn.State = ConnectionState.Open)
        End Get
    End Property

    ''' <summary>
    ''' Turns m_RightToLeft into the Windows Forms enum so the value can be assigned straight to
    ''' forms and controls.
    ''' </summary>
    Public ReadOnly Property RightToLeft() As System.Windows.Forms.RightToLeft
        Get
            Return CType(IIf(m_RightToLeft, System.Windows.Forms.RightToLeft.Yes, System.Windows.Forms.RightToLeft.No), System.Windows.Forms.RightToLeft)
        End Get
    End Property

    ''' <summary>
    ''' Translates a phrase with no accelerator handling and no count parameters.
    ''' </summary>
    Public Function Translate(ByVal sText As String) As String
    '******************************************************************************************
    '* Procedure : Translate
    '* Inputs    : sText
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.Translate")
        Resume Next
L1:

        Return Translate(sText, False, "")

    End Function

    Public Function Translate(ByVal sText As String, ByVal bAccelerator As Boolean) As String
    '******************************************************************************************
    '* Procedure : Translate
    '* Purpose   : Translates the text, keeping an accelerator key (&) when asked for.
    '* Inputs    : sText  - text string to change
    '*           : bAccelerator - boolean
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.Translate")
        Resume Next
L1:

        Return Translate(sText, bAccelerator, "")

    End Function

    ''' <summary>
    ''' Main translation path. The core words are separated from decorations, looked up, then
    ''' wrapped again, so "Name:", "Name" and "(Name)" all share one dictionary entry. sP1 and sP2
    ''' are the counts or values placed into &lt;1&gt; and &lt;2&gt;.
    ''' </summary>
    Public Function Translate(ByVal sText As String, ByVal bAccelerator As Boolean, ByVal sP1 As String, Optional ByVal sP2 As String = "") As String
    '******************************************************************************************
    '* Procedure : Translate
    '* Inputs    : sText
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & " @ Translation.Translate")
        Resume Next
L1:

        If Len(sText) = 0 Then Return ""

    Dim sWork As String
        Dim sAccel As String = ""
        Dim sPre As String = ""
        Dim sPost As String = ""
        Dim sClose As String = ""

    Dim iIndex As Integer

        ' Blank or whitespace-only text is returned as given and never reaches the dictionary.
        If Len(Trim(sText)) = 0 Then Return sText

        sWork = sText

        ' A trailing colon is held in sPost and put back after the lookup.
        If Right("x" & sWork, 1) = ":" Then
            sWork = Left(sWork, Len(sWork) - 1)
            sPost = ":"
        End If

        ' A trailing two-character number above 2 is split off, e.g. "Page 12" looks up "Page "
        ' and appends "12"; values 0 to 2 and texts of three characters or fewer stay in the key.
        If Val(Right(sWork, 2)) > 2 AndAlso
       Len(sWork) > 3 Then
            sPost = Right(sWork, 2) & sPost
            sWork = Left(sWork, Len(sWork) - 2)
        End If

        If Right("xxx" & sWork, 3) = "..." Then
            sWork = Left(sWork, Len(sWork) - 3)
            sPost = "..." & sPost
        End If

        ' Outer parentheses are removed for the lookup, e.g. "(None)" looks up "None" and is
        ' wrapped again; the colon or number suffix still goes after the closing parenthesis.
        If Left(sWork & "x", 1) = "(" And
       Right("x" & sWork, 1) = ")" Then
            sWork = Mid(sWork, 2, Len(sWork) - 2)
            sPre = "("
            sClose = ")"
        End If

        ' Only the first & sets the accelerator letter, e.g. "&Open" gives sAccel "O" and key
        ' "Open"; every & is then removed from the key.
        If InStr(sWork, "&", CompareMethod.Binary) > 0 And
       bAccelerator Then

            sAccel = UCase(Mid(sWork & " ", InStr(sWork, "&", CompareMethod.Binary) + 1, 1))

            ' An & at the very end reads the padding space, so no accelerator is kept and the &
            ' stays in the key.
            If sAccel = " " Then
                sAccel = ""
            Else
                sWork = Replace(sWork, "&", "", , -1, CompareMethod.Binary)
            End If

        End If

        ' Rewrites count tags "<1 word>" and "<2 word>" into "<n>" followed by the singular or
        ' plural word, using sP1 or sP2 as the count.
        For iIndex = 1 To 2
            Dim iLoc As Integer = InStr(sWork, "<" & CStr(iIndex) & " ", CompareMethod.Binary)
            If iLoc > 0 Then
                Dim sReturn As String
                Dim sParams As String
                sReturn = Mid(sWork, iLoc)
                sReturn = Left(sReturn, InStr(sReturn, ">", CompareMethod.Binary))
                ' Mid starting at the third character with length minus three drops "<n" and ">",
                ' e.g. "<1 file>" leaves "file".
                sParams = Trim(Mid(sReturn, 3, Len(sReturn) - 3))
                ' A count of 1 keeps the singular; otherwise "batch" becomes "batches", "day"
                ' becomes "days", "city" becomes "cities", and other words take "s". A one-letter
                ' word is left with no space and no ending, so "<1 h>" with 3 yields "3h" but with
                ' 1 yields "1 h".
                If Val(IIf(iIndex = 1, sP1, sP2)) = 1 Then
                    sParams = " " & sParams
                ElseIf Len(sParams) > 1 Then
                    If UCase(Right("xx" & sParams, 2)) = "CH" Then
                        sParams = " " & sParams & "es"
                    ElseIf UCase(Right("xx" & sParams, 2)) = "AY" Or
                UCase(Right("xx" & sParams, 2)) = "EY" Then
                        sParams = " " & sParams & "s"
                    ElseIf UCase(Right("xx" & sParams, 1)) = "Y" Then
                        sParams = " " & Left(sParams, Len(sParams) - 1) & "ies"
                    Else
                        sParams = " " & sParams & "s"
                    End If
                End If
                ' E.g. "<1 file> selected" with sP1 "3" becomes "<1> files selected", so the
                ' dictionary key holds the tag and the plural form, and the number is put in only
                ' after lookup.
                sWork = Left(sWork, iLoc - 1) & "<" & CStr(iIndex) & ">" & sParams & Mid(sWork, iLoc + Len(sReturn))
            End If

        Next

        ' An inline "{value}" replaces any sP1 argument and becomes "<1>" in the key, e.g. "Open
        ' {Main}" looks up "Open <1>" with sP1 "Main"; a missing closing brace takes the rest of
        ' the text.
        If InStr(sWork, "{", CompareMethod.Binary) > 0 Then
            sP1 = Mid(sWork, InStr(sWork, "{", CompareMethod.Binary) + 1)
            sWork = Left(sWork, InStr(sWork, "{", CompareMethod.Binary) - 1) & "<1>" & Mid(sP1, InStr(sP1 & "}", "}", CompareMethod.Binary) + 1)
            sP1 = Left(sP1, InStr(sP1 & "}", "}", CompareMethod.Binary) - 1)
            ' When the whole phrase was a braced value, it is returned untranslated and without
            ' the stripped colon, number or ellipsis.
            If sWork = "<1>" Then Return (sP1)
        End If

        ' Values are put in after the lookup, so a translation can place <1> and <2> anywhere in
        ' its sentence.
        sWork = TranslateWord(sWork)
        sWork = Replace(sWork, "<1>", sP1, , -1, CompareMethod.Binary)
        sWork = Replace(sWork, "<2>", sP2, , -1, CompareMethod.Binary)

        ' The accelerator goes before the first case-insensitive match of the original letter,
        ' e.g. "O" in "Ouvrir" gives "&Ouvrir"; with no match it goes in front, e.g. "&Fichier",
        ' except for the Chinese, Japanese and Korean languages, which get none.
        If Len(sAccel) > 0 Then
            iIndex = InStr(1, sWork, sAccel, CompareMethod.Text)
            If iIndex > 0 Then
                sWork = Left(sWork, iIndex - 1) & "&" & Mid(sWork, iIndex)
            ElseIf m_Language <> "CHINESES" AndAlso
              m_Language <> "CHINESET" AndAlso
              m_Language <> "JAPANESE" AndAlso
              m_Language <> "KOREAN" Then
                sWork = "&" & sWork
            End If
        End If

        ' Rebuilds the phrase, e.g. "Save As...:" looks up "Save As" and returns its translation
        ' followed by "...:".
        sWork = sPre & sWork & sClose & sPost
        Return sWork

    End Function

    ''' <summary>
    ''' Looks up one core phrase. It returns the dictionary translation when the row has one, and
    ''' the input text when there is no connection, no row, a null translation or an empty
    ''' translation.
    ''' </summary>
    Private Function TranslateWord(ByVal sText As String)
    '******************************************************************************************
    '* Procedure : TranslateWord
    '* Inputs    : sText
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.TranslateWord")
        Resume Next
L1:

        ' Without a dictionary, a leading "Location:" is still removed, so keys may carry that
        ' prefix without it being shown.
        If m_Conn Is Nothing Then
            If Left(sText, 9) = "Location:" Then sText = Mid(sText, 10)
            Return sText
        End If

    Dim _cmd As OleDbCommand, oResult As Object
    Dim sResult As String
        Dim sUsage As String

        ' TEST mode returns the trimmed text reversed plus "#", with tags repaired so substitution
        ' still works, e.g. "<1> files" becomes "selif >1<#" and then "selif <1>#".
        If m_Language = "TEST" Then
            sResult = Reverse(sText) & "#"
            sResult = Replace(sResult, ">1<", "<1>", , -1, CompareMethod.Binary)
            sResult = Replace(sResult, ">2<", "<2>", , -1, CompareMethod.Binary)
        Else
            ' OLE DB binds parameters by position, so the named placeholder only has to line up
            ' with the single parameter added next.
            _cmd = New OleDbCommand("select [Translation] from [Words] where [English] = @English", m_Conn)
            _cmd.Parameters.AddWithValue("@English", sText)

            oResult = _cmd.ExecuteScalar()
            _cmd.Dispose()

            ' ExecuteScalar gives Nothing when no row matches and DBNull when the row's
            ' Translation is null; only the no-row case leaves sResult as Nothing.
            sResult = Nothing
            If TypeOf oResult Is String Then
                sResult = oResult
            ElseIf TypeOf oResult Is DBNull Then
                sResult = sText
            End If
        End If

        ' Create mode inserts the missing phrase with an empty translation and the current context
        ' followed by ", " as its usage.
        If sResult Is Nothing Then
            If m_dbgCreate Then
                sUsage = (m_dbgContext & IIf(Len(m_dbgContext) > 0, ", ", ""))
                _cmd = New OleDbCommand("insert into [Words] ([Translation], [English], [Usage]) values ('', @English, @Usage);", m_Conn)
                _cmd.Parameters.AddWithValue("@English", sText)
                _cmd.Parameters.AddWithValue("@Usage", sUsage)
                _cmd.ExecuteNonQuery()
                _cmd.Dispose()
            End If
            If Left(sText, 9) = "Location:" Then sText = Mid(sText, 10)
        ElseIf m_dbgCreate And Len(m_dbgContext) > 0 Then
            _cmd = New OleDbCommand("select [Usage] from [Words] where [English] = @English", m_Conn)
            _cmd.Parameters.AddWithValue("@English", sText)
            sUsage = _cmd.ExecuteScalar() & ""
            _cmd.Dispose()
            If InStr(sUsage, m_dbgContext & ",", CompareMethod.Text) = 0 And
         sUsage <> "..." Then
                sUsage = sUsage & m_dbgContext & ", "
                If Len(sUsage) > 150 Then sUsage = "..."
                _cmd = New OleDbCommand("update [Words] set [Usage]=@Usage where [English] = @English", m_Conn)
                _cmd.Parameters.AddWithValue("@Usage", sUsage)
                _cmd.Parameters.AddWithValue("@English", sText)
                _cmd.ExecuteNonQuery()
                _cmd.Dispose()
            End If
        End If
        DebugOutput(m_dbgContext, sText, sResult)
        ' A row found with an empty translation, such as one inserted in create mode, falls back
        ' to the English text.
        If Len(sResult) > 0 Then Return (sResult)
        Return (sText)

    End Function

    ''' <summary>
    ''' Turns a raw value into display text according to a format keyword. Words are wrapped in "{{
    ''' }}" while the value is built, and the markers are stripped at the end; apart from the
    ''' duration formats, which go through Translate, no dictionary lookup happens here.
    ''' </summary>
    Public Function FormatNice(ByVal oValue As Object, ByVal sFormat As String) As String
    '******************************************************************************************
    '* Procedure : FormatNice
    '* Inputs    : oValue
    '*           : sFormat
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.FormatNice")
        Resume Next
L1:

    Dim lSeconds As Integer
        Dim oResult As String

        Select Case UCase(sFormat)
            Case "PROPER"
                oValue = Common.Proper(oValue & "", False)
            Case "DOW"
                ' Day numbers 1 to 7 map to Sunday to Saturday; out of range, Choose returns
                ' Nothing and the result is empty.
                oValue = Choose(Val(oValue), "{{Sunday}}", "{{Monday}}", "{{Tuesday}}", "{{Wednesday}}", "{{Thursday}}", "{{Friday}}", "{{Saturday}}")
            Case "TIME"
                If Left(oValue, 1) = "#" Then oValue = Mid(oValue, 2)
                ' Expects "yyyy-mm-dd hh:nn:ss" text, with an optional leading "#", and reads
                ' hours, minutes and seconds from character positions 12, 15 and 18.
                oValue = TimeSerial(Val(Mid(oValue, 12, 2)), Val(Mid(oValue, 15, 2)), Val(Mid(oValue, 18, 2)))
            Case "DATE"

                If Len(oValue) = 0 Then Return ("")

                If Left(oValue, 1) = "#" Then oValue = Mid(oValue, 2)

                ' Non-Date values are read as "yyyy-mm-dd" text from positions 1, 6 and 9.
                If VarType(oValue) <> VariantType.Date Then
                    oValue = DateSerial(Val(Mid(oValue, 1, 4)), Val(Mid(oValue, 6, 2)), Val(Mid(oValue, 9, 2)))
                End If

                ' Today and yesterday get labels, dates two to seven days back get their weekday
                ' name, and older or future dates get day number, three-letter month and year.
                If oValue.Date = Date.Today Then
                    oValue = "{{Today}}"
                ElseIf oValue.Date = DateAdd(DateInterval.Day, -1, Date.Today) Then
                    oValue = "{{Yesterday}}"
                ElseIf oValue.Date >= DateAdd(DateInterval.Day, -7, Date.Today) And
               oValue.Date <= DateAdd(DateInterval.Day, -2, Date.Today) Then
                    oValue = Choose(Weekday(oValue, FirstDayOfWeek.Sunday), "{{Sunday}}", "{{Monday}}", "{{Tuesday}}", "{{Wednesday}}", "{{Thursday}}", "{{Friday}}", "{{Saturday}}")
                Else
                    oValue = DateAndTime.Day(oValue) & " {{" & Choose(Month(oValue), "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec") & "}} " & Year(oValue)
                End If

            Case "DATE2"

                If Len(oValue) = 0 Then Return ("")

                If Left(oValue, 1) = "#" Then oValue = Mid(oValue, 2)

                ' DATE2 always reads the value as text and never uses relative labels.
                oValue = DateSerial(Val(Mid(oValue, 1, 4)), Val(Mid(oValue, 6, 2)), Val(Mid(oValue, 9, 2)))
                oValue = DateAndTime.Day(oValue) & " {{" & Choose(Month(oValue), "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec") & "}} " & Year(oValue)

            Case "DIRECTION"
                Select Case UCase(oValue)
                    Case "I"
                        oValue = "{{In}}"
                    Case "O"
                        oValue = "{{Out}}"
                    Case "N"
                        oValue = "{{Internal}}"
                End Select
            Case "NONE"
                If Len(oValue) = 0 Then oValue = "({{None}})"
            Case "UNKNOWN"
                If Len(oValue) = 0 Then oValue = "({{Unknown}})"
            Case "HOUR"
                ' The first part uses the numeric value and the second the original text, e.g. "9"
                ' gives "9:00-9:59".
                oValue = Val(oValue) & ":00-" & oValue & ":59"
            Case "DURATION"
                ' E.g. 3725 seconds: 1 hour, leaving 125; 2 minutes, leaving 5; the result is "1
                ' hour, 2 mins, 5 secs". The comparisons are strict, so exactly 3600 shows "60
                ' mins" and exactly 60 shows "60 secs".
                lSeconds = Val(oValue & "")
                oResult = ""
                If lSeconds > 3600 Then
                    oResult = Translate("<1 hour>", False, Int(lSeconds / 3600)) & ", "
                    lSeconds = lSeconds Mod 3600
                End If
                If lSeconds > 60 Then
                    oResult = oResult & Translate("<1 min>", False, Int(lSeconds / 60)) & ", "
                    lSeconds = lSeconds Mod 60
                End If
                ' Seconds are added when there are some left or nothing else was added, so zero
                ' gives "0 secs".
                If lSeconds > 0 Or Len(oResult) = 0 Then
                    oResult = oResult & Translate("<1 sec>", False, lSeconds) & ", "
                End If
                If Len(oResult) > 0 Then oResult = Left(oResult, Len(oResult) - 2)
                oValue = oResult
            Case "DURATION2"
                lSeconds = Val(oValue & "")
                oResult = ""
                ' Same split with one-letter words, which Translate leaves without a space or
                ' plural, e.g. 3725 gives "1 h, 2m, 5s"; zero gives an empty string.
                If lSeconds > 3600 Then
                    oResult = Translate("<1 h>", False, Int(lSeconds / 3600)) & ", "
                    lSeconds = lSeconds Mod 3600
                End If
                If lSeconds > 60 Then
                    oResult = oResult & Translate("<1 m>", False, Int(lSeconds / 60)) & ", "
                    lSeconds = lSeconds Mod 60
                End If
                If lSeconds > 0 Then
                    oResult = oResult & Translate("<1 s>", False, lSeconds) & ", "
                End If
                If Len(oResult) > 0 Then oResult = Left(oResult, Len(oResult) - 2)
                oValue = oResult
            Case "DURATIONCLASS"
                Select Case UCase(oValue)
                    Case "A"
                        oValue = "{{Over one hour}}"
                    Case "B"
                        oValue = "{{Over thirty minutes}}"
                    Case "C"
                        oValue = "{{Over five minutes}}"
                    Case "D"
                        oValue = "{{Over one minute}}"
                    Case "E"
                        oValue = "{{Less than one minute}}"
                    Case Else
                        oValue = oValue
                End Select
            Case "COSTCLASS"
                Select Case UCase(oValue)
                    Case "A"
                        ' FormatCurrency with no decimals and grouping on renders the limits in
                        ' the current culture's currency format.
                        oValue = "{{More than}} " & FormatCurrency(10, 0, TriState.True)
                    Case "B"
                        oValue = "{{More than}} " & FormatCurrency(5, 0, TriState.True)
                    Case "C"
                        oValue = "{{More than}} " & FormatCurrency(1, 0, TriState.True)
                    Case "D"
                        oValue = "{{Less than}} " & FormatCurrency(1, 0, TriState.True)
                    Case "E"
                        oValue = "({{No cost}})"
                    Case Else
                        oValue = oValue
                End Select
            Case "FLAG"
                Select Case UCase(oValue)
                    Case "A"
                        oValue = "A - {{Green}}"
                    Case "B"
                        oValue = "B - {{Red}}"
                    Case "C"
                        oValue = "C - {{Blue}}"
                    Case "D"
                        oValue = "D - {{Yellow}}"
                    ' Any other value, including empty, shows as "(No flag)".
                    Case Else
                        oValue = "({{No flag}})"
                End Select
        End Select

        ' Formats not listed return the value's text unchanged, apart from the marker removal.
        Return (Replace(Replace(CStr(oValue), "{{", ""), "}}", ""))

    End Function

    ''' <summary>
    ''' Translates the form caption, then walks its controls without mirroring.
    ''' </summary>
    Private Sub TranslateForm_Deprecated_DeleteMe(ByVal frm As Form)
    '******************************************************************************************
    '* Procedure : TranslateForm_Deprecated_DeleteMe
    '* Inputs    : frm
    '******************************************************************************************

        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.Translatecomponent")
        Resume Next
L1:

        frm.Text = Translate(frm.Text)
        TranslateComponent(frm, False, frm.Controls)

    End Sub

    ''' <summary>
    ''' Entry point for forms, tool strips, tool strip items and controls. It does nothing when
    ''' there is no dictionary connection, but does run for TEST's unopened connection.
    ''' </summary>
    Public Sub TranslateComponent(ByVal comp As System.ComponentModel.Component)
    '******************************************************************************************
    '* Procedure : TranslateComponent
    '* Inputs    : comp
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.TranslateComponent")
        Resume Next
L1:

        If m_Conn Is Nothing Then Return

        Dim item As System.Windows.Forms.ToolStripItem

        ' Forms get their caption translated, their direction set, and their layout mirrored by
        ' RightToLeftLayout when the language is right-to-left.
        If comp.GetType.IsSubclassOf(GetType(Form)) Then
            m_dbgContext = CType(comp, Form).Name
            CType(comp, Form).Text = Translate(CType(comp, Form).Text)
            CType(comp, Form).RightToLeft = RightToLeft
            CType(comp, Form).RightToLeftLayout = m_RightToLeft
        End If

        ' Cases match the exact full type name, so derived types fall to Case Else. A form reaches
        ' Case Else this way, and its child controls are walked there.
        Select Case UCase(comp.GetType.ToString)
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIP"
                With CType(comp, ToolStrip)
                    For Each item In .Items
                        ' The context becomes the item name, or the owner's name plus "." for
                        ' unnamed items.
                        If m_dbgCreate Then m_dbgContext = IIf(Len(item.Name) > 0, item.Name, .Name & ".")
                        TranslateComponent(item)
                    Next
                End With
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPSPLITBUTTON"
                With CType(comp, ToolStripSplitButton)
                    .Text = Translate(.Text, True)
                    .ToolTipText = Translate(.ToolTipText, True)
                    For Each item In .DropDownItems
                        If m_dbgCreate Then m_dbgContext = IIf(Len(item.Name) > 0, item.Name, .Name & ".")
                        TranslateComponent(item)
                    Next
                End With
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPDROPDOWNBUTTON"
                With CType(comp, ToolStripDropDownButton)
                    .Text = Translate(.Text, True)
                    For Each item In .DropDownItems
                        If m_dbgCreate Then m_dbgContext = IIf(Len(item.Name) > 0, item.Name, .Name & ".")
                        TranslateComponent(item)
                    Next
                End With
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPMENUITEM"
                With CType(comp, ToolStripMenuItem)
                    .ToolTipText = Translate(.ToolTipText, True)
                    .Text = Translate(.Text, True)
                    For Each item In .DropDownItems
                        If m_dbgCreate Then m_dbgContext = IIf(Len(item.Name) > 0, item.Name, .Name & ".")
                        TranslateComponent(item)
                    Next
                End With
            Case "SYSTEM.WINDOWS.FORMS.TOOLSTRIPLABEL", "SYSTEM.WINDOWS.FORMS.TOOLSTRIPBUTTON"
                CType(comp, ToolStripItem).ToolTipText = Translate(CType(comp, ToolStripItem).ToolTipText, True)
                CType(comp, ToolStripItem).Text = Translate(CType(comp, ToolStripItem).Text, True)

            ' TranslateControl walks the context menu's items.
            Case "SYSTEM.WINDOWS.FORMS.CONTEXTMENUSTRIP"
                TranslateControl(comp)

            Case Else
                Dim ctl As Control = TryCast(comp, Control)
                If ctl IsNot Nothing Then
                    ' Configuration-type controls have their children mirrored when the language
                    ' is right-to-left; other controls are walked without mirroring, though panels
                    ' inside them can switch it on.
                    If InStr(ctl.GetType.ToString, "CONFIGCONTROL", CompareMethod.Text) > 0 Or
                        InStr(ctl.GetType.ToString, "ADDINS.CFG", CompareMethod.Text) > 0 Or
                        InStr(ctl.GetType.ToString, "ADDINS.CONFIG", CompareMethod.Text) > 0 Then

                        TranslateComponent(ctl, m_RightToLeft, ctl.Controls)
                        ' Both control branches leave through Exit Sub, so the context reset below
                        ' runs only for non-control components.
                        Exit Sub
                    End If
                    TranslateComponent(ctl, False, ctl.Controls)
                    Exit Sub
                End If
        End Select

        m_dbgContext = ""

    End Sub

    ''' <summary>
    ''' Walks a control collection recursively; bFixRtl says whether these controls' horizontal
    ''' positions are to be mirrored.
    ''' </summary>
    Private Sub TranslateComponent(ByVal comp As System.ComponentModel.Component, ByVal bFixRtl As Boolean, ByVal controls As System.Windows.Forms.Control.ControlCollection)
    '******************************************************************************************
    '* Procedure : TranslateComponent
    '* Inputs    : comp
    '*           : bFixRtl
    '*           : controls
    '******************************************************************************************

        Dim bChildRtl As Boolean

        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.TranslateComponent")
        Resume Next
L1:

        If controls Is Nothing Then Exit Sub

        For Each ctl As Control In controls

            ' In create mode, the context becomes the top-level form's name, or the control's own
            ' name when it has no form.
            If m_dbgCreate Then
                If ctl.TopLevelControl IsNot Nothing Then
                    m_dbgContext = ctl.TopLevelControl.Name
                Else
                    m_dbgContext = ctl.Name
                End If
            End If

            TranslateControl(ctl)

            ' Mirrors position within the parent, e.g. parent width 300 with Left 20 and Width 100
            ' gives Left 180. Docked controls are skipped because docking already places them.
            If bFixRtl And ctl.Dock = DockStyle.None Then
                ctl.Left = ctl.Parent.Width - (ctl.Left + ctl.Width)
                ' A left-only anchor becomes right-only and the reverse, keeping top and bottom;
                ' controls anchored both ways or neither way keep their anchors.
                If (ctl.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) = AnchorStyles.Left Then
                    ctl.Anchor = (ctl.Anchor And (AnchorStyles.Top Or AnchorStyles.Bottom)) + AnchorStyles.Right
                ElseIf (ctl.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) = AnchorStyles.Right Then
                    ctl.Anchor = (ctl.Anchor And (AnchorStyles.Top Or AnchorStyles.Bottom)) + AnchorStyles.Left
                End If
            End If

            ' Types from the ELVITORUI namespace are still translated themselves above, but their
            ' children are not walked. The "x" pads short type names so Left always has 10
            ' characters.
            If UCase(Left(ctl.GetType.ToString & "x", 10)) = "ELVITORUI." Then
                'Skip the program's own controls
            Else
                ' Matches the short type name, unlike the full names used elsewhere.
                Select Case UCase(ctl.GetType.Name)
                    Case "SPLITTERPANEL", "PANEL", "CALLPAGE"
                        ' Panel children are mirrored when the language is right-to-left. The
                        ' background image is flipped in place, so translating the same panel
                        ' twice restores the original; a name ending in "NORTL" prevents the flip.
                        bChildRtl = CType(RightToLeft, Boolean)
                        If CType(ctl, Panel).BackgroundImage IsNot Nothing Then
                            If RightToLeft And Right("x" & ctl.Name, 5) <> "NORTL" Then CType(ctl, Panel).BackgroundImage.RotateFlip(RotateFlipType.RotateNoneFlipX)
                        End If
                    Case "PICTUREBOX"
                        ' Picture boxes are flipped only when their container is already being
                        ' mirrored.
                        If bFixRtl Then
                            If CType(ctl, PictureBox).Image IsNot Nothing Then
                                If RightToLeft And Right("x" & ctl.Name, 5) <> "NORTL" Then CType(ctl, PictureBox).Image.RotateFlip(RotateFlipType.RotateNoneFlipX)
                            End If
                        End If
                    Case "TOOLSTRIP"
                        TranslateComponent(ctl)
                    Case Else
                        bChildRtl = False
                End Select
                ' Children are mirrored if this level was, or if this control is a panel in a
                ' right-to-left language.
                If ctl.Controls.Count > 0 Then TranslateComponent(ctl, bFixRtl Or bChildRtl, ctl.Controls)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Translates one control's own text by its exact full type name, walking grid columns, list
    ''' view columns and menu items where needed.
    ''' </summary>
    Public Sub TranslateControl(ByVal c As Control)
    '******************************************************************************************
    '* Procedure : TranslateControl
    '* Inputs    : c
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.TranslateControl")
        Resume Next
L1:

        ' Errors from setting the direction are ignored, and the normal handler is restored right
        ' after.
        On Error Resume Next
        c.RightToLeft = RightToLeft
        On Error GoTo L0

    Dim iCtr As Integer
      Select Case UCase(c.GetType.ToString)
            Case "SYSTEM.WINDOWS.FORMS.DATAGRIDVIEW", "UCCONFIG.CTLMONITORGRID", "ELVITORUI.CTLTABLE", "ELVITORUI.CUSTOMDATAGRIDVIEW"
                ' Column headers and tooltips are translated without accelerator handling.
                With CType(c, DataGridView)
                    For iCtr = 0 To .ColumnCount - 1
                        .Columns(iCtr).HeaderText = Translate(.Columns(iCtr).HeaderText)
                        .Columns(iCtr).ToolTipText = Translate(.Columns(iCtr).ToolTipText)
                    Next
              End With
            Case "SYSTEM.WINDOWS.FORMS.LISTVIEW"
                With CType(c, ListView)
                    For iCtr = 0 To .Columns.Count - 1
                        .Columns(iCtr).Text = Translate(.Columns(iCtr).Text)
                    Next
                End With
            Case "SYSTEM.WINDOWS.FORMS.CONTEXTMENUSTRIP", "SYSTEM.WINDOWS.FORMS.MENUSTRIP"
                ' Each menu item goes through TranslateComponent with the menu's name as context.
                For Each item As System.ComponentModel.Component In CType(c, ToolStrip).Items
                    If m_dbgCreate Then m_dbgContext = c.Name
                    TranslateComponent(item)
                Next
            Case "ELVITORUI.CTLCONFIGPANEL"
                TranslateComponent(c, m_RightToLeft, c.Controls)
            Case "SYSTEM.WINDOWS.FORMS.PANEL", "SYSTEM.WINDOWS.FORMS.TABLELAYOUTPANEL"
                'Try to avoid setting the text to nothing.  Some panels are hosts.
            Case "SYSTEM.WINDOWS.FORMS.TEXTBOX", "SYSTEM.WINDOWS.FORMS.MASKEDTEXTBOX", "SYSTEM.WINDOWS.FORMS.TOOLSTRIPTEXTBOX+TOOLSTRIPTEXTBOXCONTROL"
                'Nop.
            Case "ELVITORUI.SESSIONSTATUS", "ELVITORUI.CALLHISTORY"
                ' Option Strict Off makes this a late-bound call to the control's own Translate
                ' method; a type without one raises an error, which goes to DealError.
                CObj(c).Translate()
            Case "ELVITORUI.SESSIONSTATUS3", "ELVITORUI.CALLHISTORY3"
                CObj(c).Translate()
            Case "ELVITORUI.PRESENCELIST", "ELVITORUI.CALLLIST"
                CObj(c).Translate()
            Case "ELVITORUI.PRESENCELIST3", "ELVITORUI.CALLLIST3"
                CObj(c).Translate()
            Case "ELVITORUI.MESSAGEHISTORY", "ELVITORUI.CHAT", "ELVITORUI.CTLMESSAGE"
                CObj(c).Translate()
            Case "ELVITORUI.MESSAGEHISTORY3", "ELVITORUI.CHAT3"
                CObj(c).Translate()
            Case "ELVITORUI.CONTACTS", "ELVITORUI.CONTACTS3", "ELVITORUI.CALLPAGE", "ELVITORUI.CALLPAGE2"
                CObj(c).Translate()
            Case "UCCONFIG.CTLTOOLBAR", "ELVITORUI.PRESENCEVIEW", "ELVITORUI.PRESENCEVIEW2", "ELVITORUI.CTLTABS"
                CObj(c).Translate()
            Case "ELVITORUI.CALLDUAL", "ELVITORUI.CALLPANEL", "ELVITORUI.CTLMENU"
                CObj(c).Translate()
            Case "ELVITORUI.CALLITEM", "ELVITORUI.STATEBUTTON"
                CObj(c).Translate()
            Case "ELVITORUI.CONTROLS.TRAYMENU3.CUSTOMTABCONTROL", "ELVITORUI.MENUBUTTON"
                CObj(c).Translate()
            Case "ELVITORUI.CTLCUSTOMCOMPOSITEDPANEL"
                c = c
      Case "ELVITORUI.CTLMESSAGE3", "ELVITORUI.CTLMAP", "ELVITORUI.CTLRSS", "ELVITORUI.DIALDEVICE", "ELVITORUI.CTLCUSTOMBUTTON", "ELVITORUI.CTLTEXTBOXFOCUSBORDER", "ELVITORUI.PICTUREBUTTON"
            'Nop.
        Case "SYSTEM.WINDOWS.FORMS.HSCROLLBAR", "SYSTEM.WINDOWS.FORMS.VSCROLLBAR", "ELVITORUI.CTLBROWSER", "SYSTEM.WINDOWS.FORMS.WEBBROWSER", "SYSTEM.WINDOWS.FORMS.PICTUREBOX"
            'Nop.
            Case "SYSTEM.WINDOWS.FORMS.LABEL"
                ' Labels and unlisted controls have their Text translated with accelerator
                ' handling.
                c.Text = Translate(c.Text, True)
        Case Else
                c.Text = Translate(c.Text, True)
        End Select

    End Sub

    ''' <summary>
    ''' Splits seconds into hours, minutes and seconds, showing at most iPlaces units, and rounds
    ''' the last unit shown. E.g. 3725 seconds with two places: 1 hour by truncation leaves 125 with
    ''' one place left; Round(125/60) gives 2, and no places remain, so the result is "1 hour, 2
    ''' mins", or "1h 2m" when abbreviated.
    ''' </summary>
    Public Function TranslateDuration(ByVal iDuration As Integer, Optional ByVal iPlaces As Integer = 2, Optional ByVal bAbbreviated As Boolean = False) As String
    '******************************************************************************************
    '* Procedure : TranslateDuration
    '* Purpose   : This sub takes the seconds of duration and translates them
    '*           : into hours, minutes and seconds.
    '* Inputs    : iDuration - duration in seconds
    '******************************************************************************************
    On Error GoTo L0
    GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.TranslateDuration")
        Resume Next
L1:

        Dim sWork As String = ""
        Dim iValue As Integer

        If iDuration > 3600 Then
            ' Math.Round rounds halves to even, so 90 seconds with one place gives Round(1.5),
            ' which is 2 minutes.
            iValue = IIf(iPlaces = 1, Math.Round(iDuration / 3600), Int(iDuration / 3600))
            If bAbbreviated Then
                sWork = CStr(iValue) & Mid(m_HMS, 1, 1) & " "
            Else
                sWork = Translate("<1 hour>", False, CStr(iValue)) & ", "
            End If
            iDuration = iDuration Mod 3600
            iPlaces = iPlaces - 1
        End If

        If iDuration > 60 And iPlaces > 0 Then
            iValue = IIf(iPlaces = 1, Math.Round(iDuration / 60), Int(iDuration / 60))
            If bAbbreviated Then
                sWork = sWork & CStr(iValue) & Mid(m_HMS, 2, 1) & " "
            Else
                sWork = sWork & Translate("<1 min>", False, CStr(iValue)) & ", "
            End If
            iDuration = iDuration Mod 60
            iPlaces = iPlaces - 1
        End If

        ' Seconds are shown only while places remain; a zero duration with the default two places
        ' gives "0 secs".
        If iPlaces > 0 Then
            If bAbbreviated Then
                sWork = sWork & CStr(iDuration) & Mid(m_HMS, 3, 1) & " "
            Else
                sWork = sWork & Translate("<1 sec>", False, CStr(iDuration)) & ", "
            End If
        End If

        ' Removes the trailing separator: one space in abbreviated form, ", " otherwise.
        If bAbbreviated Then
            Return Left(sWork, Len(sWork) - 1)
        Else
            Return Left(sWork, Len(sWork) - 2)
        End If

    End Function

    ''' <summary>
    ''' Describes a date relative to today; bDateOnly matters only for today, where it picks "Today"
    ''' over the time of day.
    ''' </summary>
    Public Function TranslateDateTime(ByVal dDate As Object, ByVal bDateOnly As Boolean) As String
    '******************************************************************************************
    '* Procedure : TranslateDateTime
    '* Inputs    : dDate
    '*           : bDateOnly
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.TranslateDateTime")
        Resume Next
L1:

        Dim dDT As DateTime
        Dim tod As TimeSpan = Nothing

        If TypeOf dDate Is DateTime Then
            dDT = CType(dDate, DateTime)
        ElseIf TypeOf dDate Is TimeSpan Then
            Return dDate.ToString
        Else
            ' Empty values return an empty string; other values are converted to DateTime.
            If Len(dDate & "") = 0 Then Return ("")
            dDT = CType(dDate, DateTime)
        End If

        tod = dDT.TimeOfDay

        If dDT.Date = Date.Today Then
            If bDateOnly Then Return Translate("Today")
            ' Today's entries show the time of day as TimeSpan text, such as hh:mm:ss.
            Return tod.ToString
        ElseIf dDT.Date = DateAdd(DateInterval.Day, -1, Date.Today) Then
            Return Translate("Yesterday")
        ElseIf dDT.Date = DateAdd(DateInterval.Day, 1, Date.Today) Then
            Return Translate("Tomorrow")
        ElseIf dDT.Date >= DateAdd(DateInterval.Day, -7, Date.Today) And
           dDT.Date <= DateAdd(DateInterval.Day, -2, Date.Today) Then
            Return Translate(Choose(Weekday(dDT, FirstDayOfWeek.Sunday), "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"))
        ElseIf dDT.Date >= DateAdd(DateInterval.Day, 2, Date.Today) And
           dDT.Date <= DateAdd(DateInterval.Day, 7, Date.Today) Then
            Return Translate(Choose(Weekday(dDT, FirstDayOfWeek.Sunday), "Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"))
        End If

        ' Anything further off uses the current culture's short date pattern.
        Return Format(dDT, "d")

    End Function

    ''' <summary>
    ''' Passes each lookup to the debug window, when one exists.
    ''' </summary>
    Private Sub DebugOutput(ByVal sContext As String, ByVal sOld As String, ByVal sNew As String)
    '******************************************************************************************
    '* Procedure : DebugOutput
    '* Inputs    : sContext
    '*           : sOld
    '*           : sNew
    '******************************************************************************************
        If m_dbgForm IsNot Nothing Then m_dbgForm.AddPhrase(sContext, sOld, sNew)
    End Sub

    ''' <summary>
    ''' Builds the reversed text by moving the last character across until nothing is left, e.g. "
    ''' abc " is trimmed, then returned as "cba".
    ''' </summary>
    Private Function Reverse(ByVal sText As String)
    '******************************************************************************************
    '* Procedure : Reverse
    '* Inputs    : sText
    '******************************************************************************************

        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.Reverse")
        Resume Next
L1:

        Dim sTemp As String = ""

        sText = Trim(sText)

        Do While Len(sText) > 0
            sTemp = sTemp & Right(sText, 1)
            sText = Left(sText, Len(sText) - 1)
        Loop

        Return sTemp

    End Function

    ''' <summary>
    ''' Maps the Windows user language to one of the language names GetLanguageCode knows.
    ''' </summary>
    Public Function GetDefaultLanguage() As String
    '******************************************************************************************
    '* Procedure : GetDefaultLanguage
    '* Purpose   : Gets the default language from the user's Windows language ID.
    '* Outputs   : Language
    '******************************************************************************************

        'http://msdn.microsoft.com/en-us/library/dd318693(v=VS.85).aspx

        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.GetDefaultLanguage")
        Resume Next
L1:

        Dim lLangID As Long
        Dim sResult As String

        lLangID = GetUserDefaultLangID()

        ' The low 10 bits of a Windows language identifier hold the primary language, so every
        ' sublanguage of one language maps to one name; only English checks the full identifier,
        ' to pick ENGLISHUK. Any other language gives ENGLISHUS.
        Select Case (lLangID And &H3FF)
            Case &H9 'English
                sResult = "ENGLISHUS"
                If lLangID = &H809 Then sResult = "ENGLISHUK"
            Case &HC 'French
                sResult = "FRANCAIS"
            Case &H10 'Italian
                sResult = "ITALIANO"
            Case &H7 'German
                sResult = "DEUTSCH"
            Case &HA 'Spanish
                sResult = "ESPANOL"
            Case &H13 'Dutch
                sResult = "NEDERLANDS"
            Case &H15 'Polish
                sResult = "POLSKI"
            Case 4 'Chinese
                sResult = "CHINESES"
            Case &H5 'Czech
                sResult = "CESKY"
            Case &H6 'Danish
                sResult = "DANSK"
            Case &HD 'Hebrew
                sResult = "HEBREW"
            Case &HE 'Hungarian
                sResult = "MAGYAR"
            Case &HF 'Icelandic
                sResult = "ICELANDIC"
            Case &H11 'Japanese
                sResult = "JAPANESE"
            Case &H12 'Korean
                sResult = "KOREAN"
            Case &H14 'Norwegian
                sResult = "NORSK"
            Case &H16 'Portuguese
                sResult = "PORTUGUES"
            Case &H18 'Romanian
                sResult = "ROMANA"
            Case &H19 'Russian
                sResult = "RUSSIAN"
            Case &H1B 'Slovak
                sResult = "SLOVENSKY"
            Case &H24 'Slovenian
                sResult = "SLOVENSCINA"
            Case &H1D 'Swedish
                sResult = "SVENSK"
            Case &H1F 'Turkish
                sResult = "TURKISH"
            Case &H52 'Welsh
                sResult = "CYMRAEG"
            Case Else
                sResult = "ENGLISHUS"
        End Select

        Return (sResult)

    End Function

    ''' <summary>
    ''' Returns a "Data" packet holding the English, Translation, Usage and Notes fields of the
    ''' first matching row. The packet is left empty when there is no connection, the connection is
    ''' closed (as in TEST) or no row matches.
    ''' </summary>
    Friend Function GetData(ByVal sText As String) As dbPacket
    '******************************************************************************************
    '* Procedure : GetData
    '* Inputs    : sText
    '******************************************************************************************
        On Error GoTo L0
        GoTo L1
L0:
        Common.DealError(Err.Description & "  @  Translation.GetData")
        Resume Next
L1:

        Dim _cmd As OleDbCommand, _rdr As OleDbDataReader
        Dim oResponse As New dbPacket("Data")

        If m_Conn Is Nothing OrElse m_Conn.State = ConnectionState.Closed Then Return oResponse

        _cmd = New OleDbCommand("select * from [Words] where [English] = @English", m_Conn)
        _cmd.Parameters.AddWithValue("@English", sText)
        _rdr = _cmd.ExecuteReader()
        If _rdr.Read Then
            oResponse.Value("English", Nothing) = _rdr("English")
            oResponse.Value("Translation", Nothing) = _rdr("Translation")
            oResponse.Value("Usage", Nothing) = _rdr("Usage")
            oResponse.Value("Notes", Nothing) = _rdr("Notes")
        End If
        _rdr.Close()
        _cmd.Dispose()

        Return oResponse

    End Function

    ''' <summary>
    ''' Writes the Translation and Notes from xData to the row keyed by sText; Usage and English are
    ''' not changed.
    ''' </summary>
    Friend Sub SetData(ByVal sText As String, ByVal xData As dbPacket)
    '******************************************************************************************
    '* Procedure : SetData
    '* Inputs    : sText
    '*           : xData
    '******************************************************************************************
        Dim sError As String = ""

        On Error GoTo L0
        GoTo L1
L0:
        ' The error text is kept so the message box below can report any failure that came earlier
        ' in this routine.
        sError = Err.Description
        Common.DealError(sError & "  @  Translation.SetData")
        Resume Next
L1:

        Dim _cmd As OleDbCommand = Nothing

        _cmd = New OleDbCommand("update [Words] set [Translation]=@Translation, [Notes]=@Notes where [English] = @English", m_Conn)

        _cmd.Parameters.AddWithValue("@Translation", xData.Value("Translation", Nothing))
        _cmd.Parameters.AddWithValue("@Notes", xData.Value("Notes", Nothing))
        _cmd.Parameters.AddWithValue("@English", sText)
        _cmd.ExecuteNonQuery()
        ' "=" binds tighter than And, so the box appears when an error occurred and the program
        ' was started with no command-line arguments.
        If Len(sError) And Len(Command()) = 0 Then MsgBox("Could not update: " & sError)

        _cmd.Dispose()

    End Sub

End Class

Imports System.IO
Imports System.Windows.Forms

Public Class TranslationTests

    ''' <summary>
    ''' A bare Form subclass that the direction test builds and disposes itself, to hold a label and
    ''' a list view.
    ''' </summary>
    Private Class SettingsForm
        Inherits Form
    End Class

    <Fact>
    Public Sub TranslateFillsPartsInAndFallsBackToEnglish()
        ' With no dictionary the text passes through, its parameters filled in.
        Dim oPlain As New Translation(gAppDisplayName, "EnglishUK")
        Assert.False(oPlain.Ready)
        Assert.Equal("uk", oPlain.LanguageCode)
        ' Braces around a number are dropped and the number is kept, so "{3}" reads "3" and "{7}"
        ' alone reads "7".
        Assert.Equal("Moved 3 items", oPlain.Translate("Moved {3} items"))
        Assert.Equal("7", oPlain.Translate("{7}"))
        ' Each angle-bracket part takes the extra argument of its number, and the noun is
        ' pluralised to match. "<1 reply>" with "3" becomes "3 replies", while "<2 match>" with
        ' "1" stays "1 match".
        Assert.Equal("3 replies and 1 match", oPlain.Translate("<1 reply> and <2 match>", False, "3", "1"))
        Assert.Equal("(2 hours):", oPlain.Translate("(<1 hour>):", False, "2"))
        Assert.Equal("1 day, 2 keys", oPlain.Translate("<1 day>, <2 key>", False, "1", "2"))
        ' Only the text after "Location:" is returned.
        Assert.Equal("Leeds", oPlain.Translate("Location:Leeds"))
        ' Blank and empty input come back exactly as given.
        Assert.Equal("   ", oPlain.Translate("   "))
        Assert.Equal("", oPlain.Translate(""))

        ' The TEST dictionary opens the translator's window. Its OLE DB connection, like a .dct
        ' dictionary's, needs Windows: under Mono it cannot be made, and phrases keep their
        ' English.
        Dim oTest As New Translation(gAppDisplayName, "TEST")
        ' Last takes the newest translator window, in case an earlier one is still open.
        Dim frm As frmTranslation = Application.OpenForms.OfType(Of frmTranslation).Last
        Assert.Equal(gAppDisplayName, frm.lblApplication.Text)
        Assert.Equal("TEST", frm.lblLanguage.Text)
        Assert.Same(oTest, frm.oTranslation)
        Assert.False(oTest.Ready)
        Assert.Equal("Hello", oTest.Translate("Hello"))
        ' With nothing loaded, GetData finds no entries for a phrase.
        Assert.Equal(0, oTest.GetData("Hello").Count)
        ' Closing the window keeps it from being picked up by later OpenForms lookups.
        frm.Close()

        ' An empty dictionary file beside the assembly shows that a file with no content still
        ' leaves Ready False. The Finally block removes it so no other test sees it.
        Dim sDictionary As String = Path.Combine(Path.GetDirectoryName(GetType(Translation).Assembly.Location), "KOREAN.dct")
        File.WriteAllText(sDictionary, "")
        Try
            Dim oKorean As New Translation(gAppDisplayName, "Korean")
            Assert.False(oKorean.Ready)
            Assert.Equal("Hello", oKorean.Translate("Hello"))
        Finally
            File.Delete(sDictionary)
        End Try
    End Sub

    <Fact>
    Public Sub FormatsDurationsAndDates()
        Dim oPlain As New Translation(gAppDisplayName, "EnglishUS")
        ' 3725 seconds is 3600 + 120 + 5, so one hour, two minutes and five seconds.
        Assert.Equal("1 hour, 2 mins, 5 secs", oPlain.FormatNice(3725, "Duration"))
        Assert.Equal("0 secs", oPlain.FormatNice(0, "Duration"))
        Assert.Equal("In", oPlain.FormatNice("i", "Direction"))
        Assert.Equal("(No flag)", oPlain.FormatNice("", "Flag"))
        Assert.Equal("9:00-9:59", oPlain.FormatNice("9", "Hour"))
        Assert.Equal("Monday", oPlain.FormatNice(2, "DOW"))
        Assert.Equal("On The Phone", oPlain.FormatNice("ON THE PHONE", "Proper"))
        Assert.Equal("Today", oPlain.FormatNice(Format(Today, "yyyy-MM-dd"), "Date"))
        Assert.Equal("Yesterday", oPlain.FormatNice(Format(Today.AddDays(-1), "yyyy-MM-dd"), "Date"))
        Assert.Equal("5 Nov 2025", oPlain.FormatNice("2025-11-05", "Date"))

        ' By default only two units are shown, so the seconds drop out. The third argument True
        ' switches to the short "h m s" forms.
        Assert.Equal("1 hour, 2 mins", oPlain.TranslateDuration(3725))
        Assert.Equal("1h 2m 5s", oPlain.TranslateDuration(3725, 3, True))
        ' 5400 seconds is an hour and a half; limited to one unit, it reads "2 hours".
        Assert.Equal("2 hours", oPlain.TranslateDuration(5400, 1))
        Assert.Equal("60 mins, 0 secs", oPlain.TranslateDuration(3600))

        ' True shows only the day, so ten o'clock today reads "Today". False shows the time,
        ' unless the day is another one such as tomorrow.
        Assert.Equal("Today", oPlain.TranslateDateTime(Today.AddHours(10), True))
        Assert.Equal("10:00:00", oPlain.TranslateDateTime(Today.AddHours(10), False))
        Assert.Equal("Tomorrow", oPlain.TranslateDateTime(Today.AddDays(1), False))
        ' A TimeSpan is shown as hours, minutes and seconds.
        Assert.Equal("00:05:00", oPlain.TranslateDateTime(TimeSpan.FromMinutes(5), False))
        Assert.Equal("", oPlain.TranslateDateTime("", False))

        Assert.Equal("de", oPlain.GetLanguageCode("Deutsch"))
        ' An unknown language name gives Nothing.
        Assert.Null(oPlain.GetLanguageCode("Klingon"))
        ' No Windows language id here: the default is international English.
        Assert.Equal("us", New Translation(gAppDisplayName, "").LanguageCode)
    End Sub

    <Fact>
    Public Sub ControlsTakeTheLanguagesDirection()
        Dim oHebrew As New Translation(gAppDisplayName, "Hebrew")
        Assert.Equal(RightToLeft.Yes, oHebrew.RightToLeft)
        Using frm As New SettingsForm With {.Text = "Settings"}
            Dim lbl As New Label With {.Text = "&Name"}
            Dim lst As New ListView
            lst.Columns.Add("Name")
            frm.Controls.AddRange({lbl, lst})
            ' TranslateControl gives the label the language's direction. The ampersand hotkey
            ' marker and the list's column header keep their text.
            oHebrew.TranslateControl(lbl)
            oHebrew.TranslateControl(lst)
            Assert.Equal(RightToLeft.Yes, lbl.RightToLeft)
            Assert.Equal("&Name", lbl.Text)
            Assert.Equal("Name", lst.Columns(0).Text)
            ' Without a dictionary the walk over a form changes nothing.
            oHebrew.TranslateComponent(frm)
            Assert.Equal(RightToLeft.No, frm.RightToLeft)
        End Using
        ' A left-to-right language reports RightToLeft.No.
        Assert.Equal(RightToLeft.No, New Translation(gAppDisplayName, "Deutsch").RightToLeft)
    End Sub
End Class

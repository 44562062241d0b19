Option Strict Off
Option Explicit On

''' <summary>
''' The translator's window: it lists each phrase the program looks up, with the text it got
''' back, and lets the translator change a phrase's translation and notes in the dictionary.
''' </summary>
Friend Class frmTranslation

    Public oTranslation As Translation = Nothing

    ''' <summary>
    ''' Adds a looked-up phrase, or updates its row when it is already listed. sNew is Nothing for
    ''' a phrase the dictionary lacks.
    ''' </summary>
    Public Sub AddPhrase(ByVal sContext As String, ByVal sOld As String, ByVal sNew As String)
        On Error GoTo [Catch]

        If InvokeRequired Then
            BeginInvoke(New Action(Of String, String, String)(AddressOf AddPhrase), sContext, sOld, sNew)
            Exit Sub
        End If
        Dim oItem As ListViewItem = lvPhrases.Items(sOld)
        If oItem Is Nothing Then
            oItem = lvPhrases.Items.Add(sOld, sContext, 0)
            oItem.SubItems.Add(sOld)
            oItem.SubItems.Add("")
        End If
        oItem.SubItems(2).Text = sNew & ""

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & "  @  frmTranslation.AddPhrase")
        Resume Next
    End Sub

    Private Sub lvPhrases_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvPhrases.SelectedIndexChanged
        On Error GoTo [Catch]

        If lvPhrases.SelectedItems.Count = 0 Then Exit Sub
        Dim xData As dbPacket = oTranslation.GetData(lvPhrases.SelectedItems(0).Name)
        txtTranslation.Text = xData.Value("Translation")
        txtNotes.Text = xData.Value("Notes")

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & "  @  frmTranslation.SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        On Error GoTo [Catch]

        If lvPhrases.SelectedItems.Count = 0 Then Exit Sub
        Dim xData As New dbPacket("Data")
        xData.Value("Translation", True) = txtTranslation.Text
        xData.Value("Notes", True) = txtNotes.Text
        oTranslation.SetData(lvPhrases.SelectedItems(0).Name, xData)
        lvPhrases.SelectedItems(0).SubItems(2).Text = txtTranslation.Text

        Exit Sub
[Catch]:
        Common.DealError(Err.Description & "  @  frmTranslation.Save")
        Resume Next
    End Sub

End Class

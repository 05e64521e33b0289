''' <summary>
''' Shows a modal list-picking dialog and returns the chosen item's text. GetSelection fills the
''' list from a collection, preselects the entry equal to the default, then blocks in ShowDialog.
''' The selection handler keeps sSelectedText current, OK keeps it, and Cancel resets it to the
''' saved default.
''' </summary>
Public Class frmListSelect
    Private sSelectedText As String = ""
    Private sOriginalDefault As String = ""

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' Cancel returns the default given to GetSelection, not an empty string, even after the
        ' user moved the selection.
        sSelectedText = sOriginalDefault
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Function GetSelection(ByVal sWindowCaption As String, ByVal sPrompt As String, ByVal colList As Collection, ByVal sDefaultSelectedItem As String) As String
        Dim sValue As String = ""
        Dim sResult As String = ""
        Me.Text = sWindowCaption
        sOriginalDefault = sDefaultSelectedItem

        lblPrompt.Text = sPrompt
        For Each sValue In colList
            ListBox1.Items.Add(sValue)
        Next

        Dim nItem As Long = 0
        For nItem = 0 To ListBox1.Items.Count - 1
            ' If several items equal the default, the last match wins; setting SelectedIndex
            ' raises the change handler, which seeds sSelectedText.
            If ListBox1.Items(CInt(nItem)).ToString = sDefaultSelectedItem Then ListBox1.SelectedIndex = CInt(nItem)
        Next

        Me.ShowDialog()
        sResult = sSelectedText
        Return sResult
    End Function

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ListBox1.SelectedIndex <> -1 Then
            sSelectedText = ListBox1.Items(ListBox1.SelectedIndex).ToString
        Else
            sSelectedText = ""
        End If
    End Sub
End Class

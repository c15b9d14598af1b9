''' <summary>
''' The post dialog: its right-click menu, and what Post lets through.
''' </summary>
Public Class EditTests

    ''' <summary>
    ''' Clicks with the right button, as the user does.
    ''' </summary>
    Private Class ClickableTextBox
        Inherits RichTextBox
        Public Sub RightClick()
            OnMouseDown(New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        End Sub
    End Class

    <Fact>
    Public Sub RightClick_OffersCutAndCopyWithASelection_PasteWithTextOnTheClipboard()
        Using frm As New frmEdit
            Dim box As New ClickableTextBox
            frm.rtfText = box
            frm.SetText("Hello there")
            Clipboard.Clear()
            box.RightClick()
            Assert.False(frm.mnuRTFCut.Enabled Or frm.mnuRTFCopy.Enabled Or frm.mnuRTFPaste.Enabled)

            box.Select(0, 5)
            Clipboard.SetText("pasted")
            box.RightClick()
            Assert.True(frm.mnuRTFCut.Enabled And frm.mnuRTFCopy.Enabled And frm.mnuRTFPaste.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Shows the dialog as the start sets it up, then clicks Post; a refusal's message is answered.
    ''' </summary>
    <Theory>
    <InlineData("Hello", False, False, True)>
    <InlineData("", True, False, True)>
    <InlineData("Hello", False, True, False)>
    <InlineData(" ", False, False, False)>
    Public Sub Post_TakesTextOrAPicture_RefusesPageWithNoPageChosenOrNothingToPost(ByVal Text As String, ByVal HasImage As Boolean, ByVal OnPage As Boolean, ByVal Accepted As Boolean)
        Using frm As New frmEdit With {.HasImage = HasImage}, answer As Timer = StandIn.WhenShown("MessageBoxForm", Sub(box) box.Close())
            frm.SetText(Text)
            frm.cboPages.Items.Add("Chess Club")
            frm.Show()
            frm.optPage.Checked = OnPage
            Assert.Equal(OnPage, frm.cboPages.Enabled)
            frm.optWall.Checked = Not OnPage
            Assert.Equal(OnPage, frm.cboPages.Enabled)
            frm.btnPost.PerformClick()
            Assert.Equal(Accepted, frm.DialogResult = DialogResult.OK)
            Assert.Equal(Accepted, Not frm.Visible)
        End Using
    End Sub

End Class

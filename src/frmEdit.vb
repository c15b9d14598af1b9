''' <summary>
''' A compose dialog for posting: the user types into a rich text box, chooses the wall or a page as
''' the target, and presses Post. The post button checks the input, sets DialogResult to OK and
''' hides the form; hiding rather than closing keeps the form and its control values alive.
''' HasImage, set from outside, lets a post with blank text pass the check. A right-click menu on
''' the text offers cut, copy and paste.
''' </summary>
Public Class frmEdit
    ''' <summary>
    ''' When True, the post check accepts empty or whitespace-only text.
    ''' </summary>
    Public HasImage As Boolean
    Private Sub rtfText_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles rtfText.MouseDown
        ' Display RTF shortcut menu.

        ' Only handle right clicks.
        If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub

        ' Enable cut and copy if some text is selected.
        mnuRTFCut.Enabled = (rtfText.SelectionLength <> 0)
        mnuRTFCopy.Enabled = mnuRTFCut.Enabled

        ' Enable paste if there is text in the Clipboard.
        mnuRTFPaste.Enabled = Clipboard.ContainsText()

        ' Show the menu at the mouse position.
        Dim loc As Point = Me.PointToScreen(e.Location) + rtfText.Location
        ' e.Location is relative to the text box, so adding rtfText.Location shifts it by the
        ' box's offset within its parent.
        cmsRTF.Show(loc)
    End Sub

    Private Sub rtfText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtfText.TextChanged
    End Sub

    Private Sub frmEdit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Double buffering reduces flicker when the form repaints.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    ''' <summary>
    ''' Replaces the whole content as plain text; sText is only read.
    ''' </summary>
    Public Sub SetText(ByRef sText As String)
        rtfText.Text = sText
    End Sub

    Private Sub mnuRTFCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRTFCut.Click
        ' Cut.
        rtfText.Cut()
    End Sub

    Private Sub mnuRTFCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRTFCopy.Click
        rtfText.Copy()
    End Sub

    Private Sub mnuRTFPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRTFPaste.Click
        ' Paste.
        rtfText.Paste()
    End Sub

    Private Sub btnPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPost.Click
        ' Because of Trim, a page name of only spaces counts as empty; each failed check shows a
        ' message and leaves the dialog open.
        If optPage.Checked = True AndAlso cboPages.Text.Trim.Length = 0 Then MsgBox("Please select a page to post to.", MsgBoxStyle.Exclamation) : Exit Sub
        If Not HasImage AndAlso rtfText.Text.Trim.Length = 0 Then MsgBox("Please enter some text to post.", MsgBoxStyle.Exclamation) : Exit Sub

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()
    End Sub
    ''' <summary>
    ''' Handles both radio buttons, so the page list is enabled only while page is the target.
    ''' </summary>
    Private Sub optPage_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optPage.CheckedChanged, optWall.CheckedChanged
        cboPages.Enabled = optPage.Checked
    End Sub

End Class

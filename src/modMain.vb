''' <summary>
''' The start: RenreBex.exe "text to post" ["picture path"]
''' </summary>
Module modMain

    ''' <summary>
    ''' Runs once per start: checks the arguments, signs in behind a progress window, fills the post
    ''' dialog and posts only if that dialog returns OK.
    ''' </summary>
    Public Sub Main(ByVal args() As String)

        Dim fb As New CFacebook
        fb.ConsumerKey = Configuration.ConfigurationManager.AppSettings("ConsumerKey")
        fb.AuthRegKey = "RenreBex"

        Dim sText As String = If(args.Length > 0, args(0), "")
        Dim sImage As String = If(args.Length > 1, args(1), "")
        ' The format is judged before connecting, so an unsupported picture ends the run before
        ' any window opens; the file need not exist for this check.
        If sImage.Length > 0 AndAlso Not fb.IsImageFormatSupported(sImage) Then
            MsgBox("The picture format is not supported: " & sImage, MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim progress As New frmFacebook
        progress.lblInfo.Text = "Connecting to Facebook..."
        progress.Show()
        ' Lets the progress window paint before Initialise blocks the thread.
        Application.DoEvents()

        If Not fb.Initialise("publish_actions,manage_pages,publish_pages") Then
            progress.Close()
            MsgBox(fb.LastError, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        fb.AcquirePageIDs()
        progress.Hide()

        Dim edit As New frmEdit
        edit.SetText(sText)
        If IO.File.Exists(sImage) Then
            edit.HasImage = True
            edit.picImage.SizeMode = PictureBoxSizeMode.Zoom
            edit.picImage.Image = Image.FromFile(sImage)
        End If
        ' Items go in in PageIDs order, so a combo index is also the index into PageIDs used at
        ' the post below; the page last posted to is preselected.
        For Each page As CFacebook.CFacebookPageDescriptor In fb.PageIDs
            edit.cboPages.Items.Add(page.name)
            If page.page_id = fb.GetLastPageID Then
                edit.cboPages.SelectedIndex = edit.cboPages.Items.Count - 1
                edit.optPage.Checked = True
            End If
        Next
        edit.cboPages.Enabled = edit.optPage.Checked

        If edit.ShowDialog() <> DialogResult.OK Then Exit Sub

        progress.lblInfo.Text = "Posting to Facebook..."
        progress.Show()
        Application.DoEvents()
        ' Zero stands for the user's own wall.
        Dim PageID As Decimal = 0
        If edit.optPage.Checked Then PageID = fb.PageIDs(edit.cboPages.SelectedIndex).page_id
        If Not fb.Post(edit.rtfText.Text, sImage, PageID) Then
            MsgBox(fb.LastError, MsgBoxStyle.Exclamation)
        End If
        progress.Close()

    End Sub

End Module

''' <summary>
''' The start, RenreBex.exe "text to post" ["picture path"], on the stand-in account.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_OpensThePostDialogWithTextPictureAndTheLastPage()
        Using account As New StandIn
            ' Stored as a number, standing for an earlier post to Chess Club, which Main should
            ' preselect.
            Microsoft.Win32.Registry.SetValue(StandIn.RegKey, "LastPageID", 2002L)
            Dim progress As String = "", text As String = "", picture As Size, pages As String = "", chosen As String = ""
            Using StandIn.WhenShown("frmEdit",
                Sub(frm)
                    Dim edit As frmEdit = frm
                    ' The label still reads its connecting text, since Main changes it only after
                    ' the dialog returns OK.
                    progress = Application.OpenForms.OfType(Of frmFacebook).Single.lblInfo.Text
                    text = edit.rtfText.Text
                    If edit.HasImage Then picture = edit.picImage.Image.Size
                    pages = String.Join(",", edit.cboPages.Items.Cast(Of String))
                    If edit.optPage.Checked Then chosen = edit.cboPages.Text
                    ' Closing gives a result other than OK, so Main returns without posting.
                    edit.Close()
                End Sub)
                modMain.Main({"Hello there", account.Picture("wide.png", 120, 80)})
            End Using
            Assert.Equal("Connecting to Facebook...", progress)
            Assert.Equal("Hello there", text)
            Assert.Equal(New Size(120, 80), picture)
            Assert.Equal("Corner Bakery,Chess Club", pages)
            Assert.Equal("Chess Club", chosen)
        End Using
    End Sub

    <Fact>
    Public Sub Start_UnsupportedPicture_IsRefusedAndNothingOpens()
        Dim shown As New List(Of String)
        ' This timer answers the refusal's message box so Main can return.
        Using account As New StandIn, answer As Timer = StandIn.WhenShown("MessageBoxForm", Sub(box) box.Close())
            Using StandIn.WhenShown("frmEdit",
                Sub(frm)
                    shown.Add(frm.Name)
                    frm.Close()
                End Sub)
                ' photo.jpeg fails the format check, so Main stops before signing in and frmEdit
                ' never shows; the file needn't exist.
                modMain.Main({"Hello", "photo.jpeg"})
            End Using
        End Using
        Assert.Empty(shown)
    End Sub

    ''' <summary>
    ''' Case doesn't matter, as .JPG passes, but the extension does: .jpeg is refused.
    ''' </summary>
    <Theory>
    <InlineData("photo.JPG", True)>
    <InlineData("photo.png", True)>
    <InlineData("photo.jpeg", False)>
    <InlineData("photo.tif", False)>
    Public Sub IsImageFormatSupported_TakesJpgPngGifBmpOnly(ByVal Path As String, ByVal Supported As Boolean)
        Assert.Equal(Supported, New CFacebook().IsImageFormatSupported(Path))
    End Sub

End Class

' Main window logic for finding one video by pasted link, fetching a short audio preview and
' finishing queued downloads. A search either goes to a keyword search or, for a pasted link, to
' searchSongsElse, which asks an external helper for the title through runExe and builds one
' result row in the parallel Res* arrays. Rows are matched to downloads by page URL:
' downloadComplete looks the finished slot's pageURL up in ResURL and downloadUrlArray, updates
' both rows, resets the slot and starts the next download. The preview handlers share previewURL,
' and clearing it stops a running preview.
Imports System.ComponentModel
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Web
Imports System.ComponentModel.TypeConverter
Imports System.Windows
Imports Un4seen.Bass
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Windows.Controls
Imports System.Web.Script.Serialization
Imports System.Web.HttpUtility
Partial Public Class Window1
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs the helper program at AppPath &amp; "mqbackground.xml" with arg and the quoted URL, and
    ''' returns the first line of its output, trimmed; empty output gives "".
    ''' </summary>
    Private Function runExe(ByVal pageUrl As String, ByVal arg As String) As String

        Dim myprocess As New System.Diagnostics.Process
        Dim tmpIndex As Integer = 0
        ' Strips the "list=" parameter up to the next "&" or the end, e.g.
        ' "watch?v=x&list=PL1&t=5" becomes "watch?v=x&&t=5", so only the single video is handled.
        tmpIndex = pageUrl.IndexOf("list=")
        If tmpIndex <> -1 Then
            Dim tmpIndex2 As Integer = pageUrl.IndexOf("&", tmpIndex)
            If tmpIndex2 = -1 Then tmpIndex2 = pageUrl.Length
            pageUrl = pageUrl.Remove(tmpIndex, tmpIndex2 - tmpIndex)
        End If

        myprocess.StartInfo.FileName = AppPath & "mqbackground.xml"
        myprocess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        myprocess.StartInfo.UseShellExecute = False
        myprocess.StartInfo.RedirectStandardOutput = True
        myprocess.StartInfo.RedirectStandardError = False
        myprocess.StartInfo.CreateNoWindow = True

        ' Double quotes are removed from the URL so it cannot end the quoted argument early.
        myprocess.StartInfo.Arguments = arg & " " & Chr(34) & pageUrl.Replace(Chr(34), "") & Chr(34)


        myprocess.Start()
        ' All output is read before WaitForExit, so the helper never blocks on a full output pipe
        ' while this code waits for it to exit.
        Dim result() As String = myprocess.StandardOutput.ReadToEnd.Split(vbLf)
        myprocess.WaitForExit()
        myprocess.Close()


        Return result(0).Trim
    End Function
    ''' <summary>
    ''' Maps a format id to a readable label by string comparison; an unmatched id such as "99"
    ''' gives "99 - Unknown".
    ''' </summary>
    Private Function videoIDtoDescription(ByVal id)
        Dim vidformat As String = ""
        Select Case id
            Case "5"
                vidformat = "Low Quality(FLV 400x240)"
            Case "17"
                vidformat = "Very Low Quality(3GP 176x144)"
            Case "34"
                vidformat = "Medium Quality(FLV 640x360)"
            Case "35"
                vidformat = "Medium Quality(FLV 854x480)"
            Case "18"
                vidformat = "Medium Quality(MP4 640x360)"
            Case "22"
                vidformat = "High Quality(MP4 1280x720)"
            Case "37"
                vidformat = "High Quality(MP4 1920x1080)"

            Case "45"
                vidformat = "Hight Definition 720"
            Case "22"
                vidformat = "Hight Definition 720"
            Case "44"
                vidformat = "Medium Quality (webm 854x480)"
            Case "43"
                vidformat = "Medium Quality (webm 640x360)"
            Case "18"
                vidformat = "Medium Quality (MP4 640x360)"
            Case "6"
                vidformat = "Low Quality (FLV 450x270)"
            Case "13"
                vidformat = "Low Quality (3GP)"
            Case "36"
                vidformat = "Low Quality (3GP 320x240)"
            Case "38"
                vidformat = "4K Ultra HD (MP4 4096x3072)"
            Case "46"
                vidformat = "Full HD (MP4 1920x1080)"
            Case Else
                vidformat = id & " - Unknown"
        End Select
        videoIDtoDescription = vidformat
    End Function
    ''' <summary>
    ''' Arg is the UserState array: Arg(0) is the page URL, Arg(1) the download slot, and Arg(2) is
    ''' passed on to readVideoPage.
    ''' </summary>
    Private Sub OpenReadCallback(ByVal sender As Object, ByVal e As System.Net.OpenReadCompletedEventArgs)

        Dim Arg As Array
        On Error GoTo ERR
        Arg = e.UserState
        Dim reader As System.IO.StreamReader = New System.IO.StreamReader(e.Result)
        Dim result As String = reader.ReadToEnd()
        reader.Close()
        readVideoPage(result, Arg(0), Arg(1), Arg(2))
        Exit Sub
' On any failure while reading the page, the slot gets its page URL back, the row leaves the
' result list and the user sees a network error.
ERR:
        MyDownload(Arg(1)).pageURL = Arg(0)
        removeFromResList(Arg(0))
        ConnectionErrorMessage()
    End Sub
    Private Sub ConnectionErrorMessage()
        MsgBox(ERROR_CONNECTION_MSG, MsgBoxStyle.Critical, "Network Error")
    End Sub
    ''' <summary>
    ''' Tries format ids in a fixed order of preference (35, 22, 37, 43, 17, 45, 44, 34, 5, 38, 18)
    ''' and returns the row of the first one found, or 0 if none is listed. For example, rows
    ''' holding "18" and "22" give the row of "22".
    ''' </summary>
    Private Function FindOptimumVideoFormat(ByVal videoArray As Array)
        Dim i As Integer = -1
        FindOptimumVideoFormat = -1
        If i = -1 Then i = searchArray(videoArray, "35")
        If i = -1 Then i = searchArray(videoArray, "22")
        If i = -1 Then i = searchArray(videoArray, "37")
        If i = -1 Then i = searchArray(videoArray, "43")
        If i = -1 Then i = searchArray(videoArray, "17")

        If i = -1 Then i = searchArray(videoArray, "45")
        If i = -1 Then i = searchArray(videoArray, "44")
        If i = -1 Then i = searchArray(videoArray, "34")
        If i = -1 Then i = searchArray(videoArray, "5")
        If i = -1 Then i = searchArray(videoArray, "38")
        If i = -1 Then i = searchArray(videoArray, "18")

        If i = -1 Then i = 0
        FindOptimumVideoFormat = i
    End Function
    ''' <summary>
    ''' Compares column 0 of each row of a two-dimensional array. The loop does not stop at a match,
    ''' so the last matching row is returned, or -1 if nothing matches.
    ''' </summary>
    Private Function searchArray(ByVal myArray As Array, ByVal search As String)
        searchArray = -1
        Dim i As Object
        For i = 0 To UBound(myArray)
            If myArray(i, 0) = search Then
                searchArray = i
            End If
        Next
    End Function
    ''' <summary>
    ''' Picks codec options by target extension; an unlisted extension keeps the "-ab 192k" default
    ''' and ".wav" adds no options.
    ''' </summary>
    Private Sub ConvertAudio(ByVal inFilename As String, ByVal ToFilename As String, ByVal ext As String)
        Dim param As String = "-ab 192k"

        Select Case ext
            Case ".mp3"
                param = "-ab 192k"
            Case ".m4a"
                param = "-acodec aac -strict experimental -ab 192k"
            Case ".aac"
                param = "-acodec aac -strict experimental -ab 192k"
            Case ".wma"
                param = "-acodec wmav2 -ab 192k"
            Case ".mp4"
                param = "-acodec aac -strict experimental -ab 192k"
            Case ".wav"
                param = ""
            Case Else
        End Select
        Dim startInfo As New ProcessStartInfo(AppPath & "cnlayout.xml")

        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.Arguments = "-i " & Chr(34) & inFilename & Chr(34) & " -y -vn " + param + " " & Chr(34) & ToFilename & Chr(34)
        Dim exe As Process = Process.Start(startInfo)
        ' Waits for the converter to exit, so callers can use or delete the files as soon as this
        ' returns.
        exe.WaitForExit()
        exe.Close()
    End Sub

    ''' <summary>
    ''' Called when a download slot finishes. LastIndexOf finds the most recent result row and
    ''' download-list row with the slot's pageURL; either can be -1, and then its part is skipped.
    ''' </summary>
    Public Sub downloadComplete(ByVal slot As Integer)
        Dim resIndex As Integer = Array.LastIndexOf(ResURL, MyDownload(slot).pageURL)
        Dim downIndex As Integer = Array.LastIndexOf(downloadUrlArray, MyDownload(slot).pageURL)
        If resIndex <> -1 Then changeBGtoDownloaded(ResGrid(resIndex), Nothing)
        If resIndex <> -1 Then ResDownloadBt(resIndex).Content = "OK!" : ResDownloadBt(resIndex).IsEnabled = False
        If downIndex <> -1 Then
            ' Moves SaveAs plus the audio extension onto the list entry's path, overwriting any
            ' existing file.
            My.Computer.FileSystem.MoveFile(MyDownload(slot).SaveAs + MyDownload(slot).audioFormat, DownPath(downIndex), True)
            changeBGtoDownloaded(DownGrid(downIndex), Nothing)
            changeBGtoDownloaded(DownFilename(downIndex), Nothing)
            DownCompleted(downIndex) = True
            DownPlayBt(downIndex).IsEnabled = True
            DownTitle(downIndex).Text = MyDownload(slot).SongTitle
            DownArtist(downIndex).Text = MyDownload(slot).Artist
            DownAlbum(downIndex).Text = MyDownload(slot).Album
            DownTitle(downIndex).IsEnabled = True
            DownArtist(downIndex).IsEnabled = True
            DownAlbum(downIndex).IsEnabled = True
            If MyDownload(slot).AlbumCoverURL <> "" And MyDownload(slot).audioFormat = ".mp3" Then
                Dim bimg As New BitmapImage()
                bimg.BeginInit()
                ' With OnLoad caching the image is fully decoded in EndInit, so the stream can be
                ' disposed and the temporary cover file deleted right after; Freeze makes the
                ' bitmap unchangeable.
                bimg.StreamSource = New FileStream(MyDownload(slot).AlbumCoverURL, FileMode.Open, FileAccess.Read)
                bimg.CacheOption = BitmapCacheOption.OnLoad
                bimg.EndInit()
                bimg.Freeze()
                bimg.StreamSource.Dispose()
                DownAlbumCover(downIndex).Source = bimg

                File.Delete(MyDownload(slot).AlbumCoverURL)
            ElseIf MyDownload(slot).AlbumCoverURL = "" And MyDownload(slot).audioFormat = ".mp3" Then
                DownAlbumCover(downIndex).Source = New BitmapImage(New Uri(AppPath + "default-cdcover.jpg"))
            End If


            If addToiTunesCB.IsChecked = True Then addToiTunes(DownPath(downIndex))
        End If
        ' The slot is reset only after all its fields have been read, and triggerDownload then
        ' starts the next queued item.
        MyDownload(slot).init()
        triggerDownload()

    End Sub

    ''' <summary>
    ''' Errors are ignored here. An empty previewURL means the preview was stopped, so nothing is
    ''' converted or played.
    ''' </summary>
    Public Sub FileDownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        On Error Resume Next
        If previewURL = "" Then Exit Sub
        ' The file at this point holds only the part downloaded before FileDownloadUpdate
        ' cancelled, so the preview is built from roughly the first megabyte.
        ConvertAudio("preview.flv", "preview.mp3", ".mp3")
        My.Computer.FileSystem.DeleteFile("preview.flv")
        Dim index As Integer
        index = Array.LastIndexOf(ResURL, previewURL)
        If index <> -1 Then
            Dim stopImg As New Image
            stopImg.Source = New BitmapImage(stopUri)
            ResPreviewBt(index).Content = stopImg
        End If
        playMp3("preview.mp3")
    End Sub
    ''' <summary>
    ''' Shows progress as a loading image whose width grows 16 pixels per million bytes, e.g.
    ''' 500,000 bytes gives 8 pixels.
    ''' </summary>
    Public Sub FileDownloadUpdate(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Dim index As Integer
        index = Array.LastIndexOf(ResURL, previewURL)
        If index <> -1 Then
            Dim loadingImg As New Image
            loadingImg.Source = New BitmapImage(loadingUri)
            loadingImg.Stretch = Stretch.Fill
            loadingImg.Width = Int(16 * e.BytesReceived / 1000000)
            ResPreviewBt(index).Content = loadingImg
            ResPreviewBt(index).HorizontalContentAlignment = HorizontalAlignment.Left
        End If
        ' Cancels the transfer once past 1,000,000 bytes or when the preview was stopped;
        ' cancelling still raises the completed event that FileDownloadComplete handles.
        If (e.BytesReceived > 1000000) Or previewURL = "" Then sender.CancelAsync()
    End Sub
    ''' <summary>
    ''' Returns the text between the first Pattern1 at or after start and the next Pattern2. For
    ''' example, "a[b]c" with "[" and "]" gives "b". If Pattern2 is missing the whole text is
    ''' returned, and if Pattern1 is missing the result is "".
    ''' </summary>
    Private Function FindInText(ByVal start, ByVal text, ByVal Pattern1, ByVal Pattern2)
        Dim i, j As Integer
        i = InStr(start, text, Pattern1) + Len(Pattern1)
        j = InStr(i, text, Pattern2)

        If j >= i Then
            FindInText = Mid(text, i, j - i)
        Else
            FindInText = text
        End If
        If InStr(start, text, Pattern1) = 0 Then FindInText = ""

    End Function
    ''' <summary>
    ''' Decodes "+" to a space and "%XX" to the character with that hex code, e.g. "%41" becomes
    ''' "A". A "%" within the last two characters is kept as is; non-hex digits after "%" make the
    ''' conversion throw.
    ''' </summary>
    Private Function URLDecode(ByVal txt As String) As String
        Dim i As Integer
        Dim Length As Integer
        Dim c As String, k As String
        URLDecode = ""
        Length = Len(txt)
        For i = 1 To Length
            c = Mid(txt, i, 1)
            If c = "+" Then
                URLDecode = URLDecode & " "
            ElseIf c <> "%" Then
                URLDecode = URLDecode & c
            ElseIf i > Length - 2 Then
                URLDecode = URLDecode & c
            Else
                k = Mid(txt, i + 1, 2)
                URLDecode = URLDecode & Chr(CInt("&H" & k))
                ' Skips the two hex digits just used.
                i = i + 2
            End If
        Next i
    End Function
    Private Sub SearchBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchBt.Click
        ' A LightGray foreground means the box shows its hint text rather than user input, so the
        ' tooltip is shown instead of searching.
        If SearchBox.Foreground Is Brushes.LightGray Or SearchBox.Text = "" Then
            SearchBox.ToolTip.IsOpen = True
        Else
            ' A new search always starts at the first page.
            startIndex = 0
            BackBt.IsEnabled = False
            searchSongs()
        End If
    End Sub
    Private Sub searchSongs()
        If isSearchYoutube(SearchBox.Text) Then
            searchSongsYoutube()
        Else
            searchSongsElse()
        End If
    End Sub
    ''' <summary>
    ''' Input containing both "/" and "." after its first character counts as a link. So
    ''' "youtube.com/watch?v=x" gives False and "hello world" gives True.
    ''' </summary>
    Private Function isSearchYoutube(ByVal url As String) As Boolean
        If url.IndexOf("/") > 0 And url.IndexOf(".") > 0 Then
            isSearchYoutube = False
        Else
            isSearchYoutube = True
        End If
    End Function
    Private Function isUrlYoutube(ByVal url As String) As Boolean
        isUrlYoutube = Text.RegularExpressions.Regex.IsMatch(url, "(?i)^https?://(www\.)?youtube\.com/watch\?v=")
    End Function
    ''' <summary>
    ''' Handles a pasted link: gets its title from the helper and shows a single result row at index
    ''' startIndex.
    ''' </summary>
    Private Sub searchSongsElse()
        Try
            ResultsScrollViewer.ScrollToTop()
            ResultsScrollViewer.ScrollToLeftEnd()
            ResultsStackPanel.Children.Clear()
            ' startIndex 0 shows "Page 1"; each page spans 20 results.
            PageLb.Content = "Page " & CInt(startIndex / 20) + 1
            Dim xmlurl As String = SearchBox.Text
            Dim str As String = runExe(xmlurl, "-title")


            Dim i As Integer = startIndex
            ' Each ReDim without Preserve makes 21 + startIndex empty slots, discarding the rows
            ' of any earlier search.
            ReDim ResTitle(20 + startIndex)
            ReDim ResID(20 + startIndex)
            ReDim ResDuration(20 + startIndex)
            ReDim ResRating(20 + startIndex)
            ReDim ResRatingImg(20 + startIndex)
            ReDim ResDownloadBt(20 + startIndex)
            ReDim ResThumbnail(20 + startIndex)
            ReDim ResPreviewBt(20 + startIndex)
            ReDim ResGrid(20 + startIndex)
            ReDim ResProgress(20 + startIndex)
            ReDim ResLine(20 + startIndex)
            ReDim ResURL(20 + startIndex)

            Dim bm As New BitmapImage(rating_ghostUri)

            ' The helper returned no title, so no row is built.
            If str = "" Then
                MessageBox.Show("No results found. Try a different search.")
            Else

                ResID(i) = New Label
                ResID(i).Content = i + 1 & "."
                ResID(i).Width = 30
                ResID(i).HorizontalContentAlignment = HorizontalAlignment.Right

                ResPreviewBt(i) = New Button
                ResThumbnail(i) = New Image
                ResThumbnail(i).Stretch = Stretch.UniformToFill
                ResThumbnail(i).HorizontalAlignment = HorizontalAlignment.Center
                ResThumbnail(i).VerticalAlignment = VerticalAlignment.Center
                ResPreviewBt(i).Width = 60
                ResPreviewBt(i).Height = 45
                ' The preview button's Tag holds the page URL, while the download button and grid
                ' get the row index as Tag.
                ResPreviewBt(i).Tag = xmlurl
                ResPreviewBt(i).Content = ResThumbnail(i)

                AddHandler ResPreviewBt(i).Click, AddressOf RespreviewBt_Click
                AddHandler ResPreviewBt(i).MouseEnter, AddressOf ThumbnailOver
                AddHandler ResPreviewBt(i).MouseLeave, AddressOf ThumbnailOut


                ResTitle(i) = New Label
                ResTitle(i).Content = dosfilter(str)
                ResTitle(i).ToolTip = dosfilter(str)
                ResTitle(i).MinWidth = 200
                ResTitle(i).MaxWidth = ResultsStackPanel.ActualWidth - 300
                ResTitle(i).HorizontalAlignment = HorizontalAlignment.Stretch

                ResDuration(i) = New Label
                ResDuration(i).Content = ""
                ResDuration(i).Width = 50
                ResDuration(i).HorizontalContentAlignment = HorizontalAlignment.Center

                ResRatingImg(i) = New Image

                ResRating(i) = New Border

                ResRatingImg(i).Source = New BitmapImage(ratingUri)

                ResRatingImg(i).Height = 10

                ResRatingImg(i).Stretch = Stretch.None

                ' The rating is fixed at 5, so the 50-pixel rating image fills the whole 50-pixel
                ' border and hides its background image.
                Dim rating As Double = 5
                ResRatingImg(i).Width = rating * 10
                ResRatingImg(i).HorizontalAlignment = HorizontalAlignment.Left

                ResRating(i).Width = 50
                ResRating(i).Height = 10
                ResRating(i).ToolTip = rating

                Dim bb As New ImageBrush

                bb.ImageSource = bm
                ResRating(i).Background = bb
                ResRating(i).Child = ResRatingImg(i)
                ResRating(i).Margin = New Thickness(5, 0, 5, 0)




                '-------------------------DOWNLOADBT BUTTON-------------------------

                ResDownloadBt(i) = New Button
                ResDownloadBt(i).Content = "Download"
                ResDownloadBt(i).Height = 18
                ResDownloadBt(i).Width = 60
                ResDownloadBt(i).FontSize = 10
                ResDownloadBt(i).Padding = New Thickness(0, 0, 0, 0)
                ResDownloadBt(i).BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromArgb(50, 120, 120, 120))
                ResDownloadBt(i).Tag = i
                ' Clicks on the button and on the whole row go to the same handler, which gets the
                ' row through Tag.
                AddHandler ResDownloadBt(i).PreviewMouseLeftButtonDown, AddressOf ResDownloadBt_Click

                ResGrid(i) = New Grid

                ResGrid(i).ShowGridLines = False

                Dim colDef0 As New ColumnDefinition
                Dim colDef1 As New ColumnDefinition
                Dim colDef2 As New ColumnDefinition
                Dim colDef3 As New ColumnDefinition
                Dim colDef4 As New ColumnDefinition
                Dim colDef5 As New ColumnDefinition

                colDef0.Width = New GridLength(30)
                ' Column widths are fixed except the thumbnail, which sizes to its content, and
                ' the title, which takes the remaining width.
                colDef1.Width = New GridLength(120, GridUnitType.Auto)
                colDef2.Width = New GridLength(200, GridUnitType.Star)
                colDef3.Width = New GridLength(60)
                colDef4.Width = New GridLength(60)
                colDef5.Width = New GridLength(70)

                ResGrid(i).ColumnDefinitions.Add(colDef0)
                ResGrid(i).ColumnDefinitions.Add(colDef1)
                ResGrid(i).ColumnDefinitions.Add(colDef2)
                ResGrid(i).ColumnDefinitions.Add(colDef3)
                ResGrid(i).ColumnDefinitions.Add(colDef4)
                ResGrid(i).ColumnDefinitions.Add(colDef5)

                Grid.SetColumn(ResID(i), 0)
                Grid.SetColumn(ResPreviewBt(i), 1)
                Grid.SetColumn(ResTitle(i), 2)
                Grid.SetColumn(ResDuration(i), 3)
                Grid.SetColumn(ResRating(i), 4)
                Grid.SetColumn(ResDownloadBt(i), 5)


                ResGrid(i).Children.Add(ResID(i))
                ResGrid(i).Children.Add(ResPreviewBt(i))
                ResGrid(i).Children.Add(ResTitle(i))
                ResGrid(i).Children.Add(ResDuration(i))
                ResGrid(i).Children.Add(ResRating(i))
                ResGrid(i).Children.Add(ResDownloadBt(i))

                ResGrid(i).Tag = i
                AddHandler ResGrid(i).MouseLeftButtonDown, AddressOf ResDownloadBt_Click
                AddHandler ResGrid(i).MouseEnter, AddressOf changeBG
                AddHandler ResGrid(i).MouseLeave, AddressOf changeBGtoOriginal
                ResultsStackPanel.Children.Add(ResGrid(i))


                ResLine(i) = New Shapes.Rectangle

                ResLine(i).Stroke = Brushes.LightGray
                ResLine(i).StrokeThickness = 1
                ResLine(i).Height = 1
                ResLine(i).HorizontalAlignment = HorizontalAlignment.Stretch
                ResultsStackPanel.Children.Add(ResLine(i))

                ResURL(i) = xmlurl

                ' A link that is already in the download list is shown as downloaded at once.
                If downloadUrlArray.Contains(ResURL(i)) Then changeBGtoDownloaded(ResGrid(i), Nothing) : ResDownloadBt(i).Content = "OK!"


                i += 1

            End If

            ' A pasted link gives at most one result, so there is no next page.
            NextBt.IsEnabled = False
        Catch ex As Exception
            ConnectionErrorMessage()
        End Try
    End Sub

End Class

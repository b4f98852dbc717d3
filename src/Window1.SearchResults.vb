' Runs a video search against the YouTube Data API and builds one grid row per result in
' ResultsStackPanel, with a thumbnail preview button, title, duration, rating bar and Download
' toggle. Each row's controls are kept in the Res* arrays at the result's overall position, and
' that position is stored in the row's and button's Tag, so the click handlers can find the row
' again. The page tokens from each answer are kept in pageTokens under the startIndex of the
' neighbouring page, so the next search call can ask for that page. Clicking a row or its button
' queues the URL for download, or removes it if it is already listed.
Imports HundredMilesSoftware.UltraID3Lib
Imports Un4seen.Bass
Imports System.Web.Script.Serialization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class Window1
    Inherits Window

    ''' <summary>
    ''' Used as the API's maxResults and as the step between startIndex values, so page keys and
    ''' page numbers are multiples of it.
    ''' </summary>
    Private Const resPerPage As Integer = 50 'MAX FOR YOUTUBE is 50
    ''' <summary>
    ''' The page tokens that the last search answer carried, by the startIndex of their pages.
    ''' </summary>
    Private pageTokens As New Dictionary(Of Integer, String)

    Private Sub searchSongsYoutube()
        'Clear Results
        ResultsScrollViewer.ScrollToTop()
        ResultsScrollViewer.ScrollToLeftEnd()
        ResultsStackPanel.Children.Clear()
        ' startIndex 100 gives 100 / 50 = 2, shown as "Page 3".
        PageLb.Content = "Page " & CInt(startIndex / resPerPage) + 1 'set page number
        Dim url As String = SearchBox.Text
        ' Spaces come out of EscapeDataString as %20 and are turned into +, so "Daft Punk" becomes
        ' "daft+punk".
        url = Uri.EscapeDataString(url).Replace("%20", "+").ToLower()
        Dim StartURL As String
        Dim ApiKey As String = "YOUR_API_KEY"
        StartURL = "https://www.googleapis.com/youtube/v3/search?part=snippet&q=" & url & "&maxResults=" & resPerPage & "&type=video&key=" & ApiKey
        ' Beyond the first page, the token that the previous answer saved under this startIndex is
        ' sent; at startIndex 50 that is the key 50 stored as the next page from page one.
        If startIndex > 0 Then StartURL &= "&pageToken=" & Uri.EscapeDataString(pageTokens(startIndex))
        Dim wClient As Net.WebClient
        wClient = New Net.WebClient()
        Dim YTResults As String
        YTResults = wClient.DownloadString(StartURL)
        Dim jss As New JavaScriptSerializer()
        ' JavaScriptSerializer turns JSON objects into dictionaries and JSON arrays into Object
        ' arrays, so feed is an array read through late binding.
        Dim dict As Dictionary(Of String, Object) = jss.DeserializeObject(YTResults)
        Dim feed As Object = dict.Item("items")
        ' Only the current page's neighbours are kept: at startIndex 50 the next token goes under
        ' 100 and the previous one under 0.
        pageTokens.Clear()
        If dict.ContainsKey("nextPageToken") Then pageTokens(startIndex + resPerPage) = dict.Item("nextPageToken")
        If dict.ContainsKey("prevPageToken") Then pageTokens(startIndex - resPerPage) = dict.Item("prevPageToken")

        Dim lastIndex As Object
        Dim i As Integer = startIndex 'Increment for table index count
        lastIndex = resPerPage + startIndex
        ' The upper bound is startIndex + 50, so at startIndex 50 the arrays get 101 slots, rows
        ' fill 50 to 99 and the lower slots stay Nothing.
        ReDim ResTitle(lastIndex)
        ReDim ResID(lastIndex)
        ReDim ResDuration(lastIndex)
        ReDim ResRating(lastIndex)
        ReDim ResRatingImg(lastIndex)
        ReDim ResDownloadBt(lastIndex)
        ReDim ResPreviewBt(lastIndex)
        ReDim ResGrid(lastIndex)
        ReDim ResProgress(lastIndex)
        ReDim ResLine(lastIndex)
        ReDim ResURL(lastIndex)
        ReDim ResThumbnail(lastIndex)
        ' One ghost bitmap is created per search and shared by every row's rating background.
        Dim bitImg As New BitmapImage(rating_ghostUri)

        For j As Object = 0 To feed.Length - 1
            Dim itm As Object = feed(j)
            Dim snpt As Object = itm.Item("snippet")
            Dim vidid As Object = itm.Item("id")
            Dim UrlYT As Object = "https://www.youtube.com/watch?v=" & vidid.Item("videoId")
            Dim Tit As Object = dosfilter(snpt.Item("title"))
            Dim Thum As Object = snpt.Item("thumbnails").Item("medium").Item("url") 'Preview image

            ' i starts at startIndex, so numbering runs across pages: the first row of page two
            ' reads "51.".
            ResID(i) = New Windows.Controls.Label With {.Content = i + 1 & "."}
            ResID(i).Width = 30
            ResID(i).HorizontalContentAlignment = Windows.HorizontalAlignment.Right

            ResPreviewBt(i) = New Windows.Controls.Button
            ' The medium thumbnail URL is loaded directly from the web as the button content.
            ResThumbnail(i) = New Windows.Controls.Image With {.Source = New BitmapImage(New Uri(Thum, UriKind.Absolute))}
            ResThumbnail(i).Stretch = Windows.Media.Stretch.UniformToFill
            ResThumbnail(i).HorizontalAlignment = HorizontalAlignment.Center
            ResThumbnail(i).VerticalAlignment = System.Windows.VerticalAlignment.Center
            ResPreviewBt(i).Width = 60
            ResPreviewBt(i).Height = 45
            ResPreviewBt(i).Tag = vidid.Item("videoId")
            ResPreviewBt(i).Content = ResThumbnail(i)
            AddHandler ResPreviewBt(i).Click, AddressOf RespreviewBt_Click
            AddHandler ResPreviewBt(i).MouseEnter, AddressOf ThumbnailOver
            AddHandler ResPreviewBt(i).MouseLeave, AddressOf ThumbnailOut
            ResTitle(i) = New Windows.Controls.Label With {.Content = Tit}
            ResTitle(i).ToolTip = Tit
            ResTitle(i).MinWidth = 200
            ' Leaves 300 pixels of the panel for the other columns; the star-sized title column
            ' takes what remains.
            ResTitle(i).MaxWidth = ResultsStackPanel.ActualWidth - 300
            ResTitle(i).HorizontalAlignment = HorizontalAlignment.Stretch
            ResDuration(i) = New Windows.Controls.Label With {.Content = ""}
            ResDuration(i).Width = 50
            ResDuration(i).HorizontalContentAlignment = Windows.HorizontalAlignment.Center
            'Ratings
            ResRatingImg(i) = New Windows.Controls.Image
            ResRating(i) = New Windows.Controls.Border
            ResRatingImg(i).Source = New BitmapImage(ratingUri)
            ResRatingImg(i).Height = 10
            ResRatingImg(i).Stretch = Windows.Media.Stretch.None
            ' With rateVal fixed at 5 the image is 50 pixels wide, the same as the Border, so it
            ' covers the whole ghost background.
            Dim rateVal As Double = 5 'charts rating out of 10
            ResRatingImg(i).Width = rateVal * 10
            ResRatingImg(i).HorizontalAlignment = Windows.HorizontalAlignment.Left
            ResRating(i).Width = 50
            ResRating(i).Height = 10
            ResRating(i).ToolTip = rateVal
            Dim GhostBG As New System.Windows.Media.ImageBrush With {.ImageSource = bitImg}
            ResRating(i).Background = GhostBG
            ResRating(i).Child = ResRatingImg(i)
            ResRating(i).Margin = New Thickness(5, 0, 5, 0)

            ResDownloadBt(i) = New System.Windows.Controls.Button With {.Content = "Download"}
            ResDownloadBt(i).Height = 18
            ResDownloadBt(i).Width = 60
            ResDownloadBt(i).FontSize = 10
            ResDownloadBt(i).Padding = New System.Windows.Thickness(0, 0, 0, 0)
            ResDownloadBt(i).BorderBrush = New SolidColorBrush(Color.FromArgb(50, 120, 120, 120))
            ResDownloadBt(i).Tag = i 'video id in array (it's used to remove item from array if user wants to not download it anymore)
            AddHandler ResDownloadBt(i).PreviewMouseLeftButtonDown, AddressOf ResDownloadBt_Click

            'Grid for read better layout 
            ResGrid(i) = New Windows.Controls.Grid
            ResGrid(i).ShowGridLines = False

            Dim Col0 As New System.Windows.Controls.ColumnDefinition
            Dim Col1 As New System.Windows.Controls.ColumnDefinition
            Dim Col2 As New System.Windows.Controls.ColumnDefinition
            Dim Col3 As New System.Windows.Controls.ColumnDefinition
            Dim Col4 As New System.Windows.Controls.ColumnDefinition
            Dim Col5 As New System.Windows.Controls.ColumnDefinition

            ' The 120 on the Auto column has no effect, since Auto sizes to the preview button (60
            ' or 120 wide); the 200 is only a star weight, and as the sole star column it takes
            ' all leftover width.
            Col0.Width = New GridLength(30)
            Col1.Width = New GridLength(120, GridUnitType.Auto)
            Col2.Width = New GridLength(200, GridUnitType.Star)
            Col3.Width = New GridLength(60)
            Col4.Width = New GridLength(60)
            Col5.Width = New GridLength(70)

            ResGrid(i).ColumnDefinitions.Add(Col0)
            ResGrid(i).ColumnDefinitions.Add(Col1)
            ResGrid(i).ColumnDefinitions.Add(Col2)
            ResGrid(i).ColumnDefinitions.Add(Col3)
            ResGrid(i).ColumnDefinitions.Add(Col4)
            ResGrid(i).ColumnDefinitions.Add(Col5)


            System.Windows.Controls.Grid.SetColumn(ResID(i), 0)
            System.Windows.Controls.Grid.SetColumn(ResPreviewBt(i), 1)
            System.Windows.Controls.Grid.SetColumn(ResTitle(i), 2)
            System.Windows.Controls.Grid.SetColumn(ResDuration(i), 3)
            System.Windows.Controls.Grid.SetColumn(ResRating(i), 4)
            System.Windows.Controls.Grid.SetColumn(ResDownloadBt(i), 5)

            ResGrid(i).Children.Add(ResID(i))
            ResGrid(i).Children.Add(ResPreviewBt(i))
            ResGrid(i).Children.Add(ResTitle(i))
            ResGrid(i).Children.Add(ResDuration(i))
            ResGrid(i).Children.Add(ResRating(i))
            ResGrid(i).Children.Add(ResDownloadBt(i))
            ' The grid carries the same index as its Download button, so clicking anywhere on the
            ' row goes through the same toggle.
            ResGrid(i).Tag = i
            AddHandler ResGrid(i).MouseLeftButtonDown, AddressOf ResDownloadBt_Click
            AddHandler ResGrid(i).MouseEnter, AddressOf changeBG
            AddHandler ResGrid(i).MouseLeave, AddressOf changeBGtoOriginal
            ResultsStackPanel.Children.Add(ResGrid(i))
            ResLine(i) = New System.Windows.Shapes.Rectangle With {.Stroke = System.Windows.Media.Brushes.LightGray}
            ResLine(i).StrokeThickness = 1
            ResLine(i).Height = 1
            ResLine(i).HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            ResultsStackPanel.Children.Add(ResLine(i))
            ResURL(i) = UrlYT
            ' URLs already in downloadUrlArray from an earlier search are shown as downloaded when
            ' the page is rebuilt.
            If downloadUrlArray.Contains(ResURL(i)) Then
                changeBGtoDownloaded(ResGrid(i), Nothing)
                ResDownloadBt(i).Content = "OK!"
            End If
            i += 1
        Next
        If feed.Length = 0 Then
            MessageBox.Show("No results found. Try a different search.")
        End If
        'check if there is next page and enable next button
        If feed.Length < resPerPage Or Not dict.ContainsKey("nextPageToken") Then
            NextBt.IsEnabled = False
        Else
            NextBt.IsEnabled = True
        End If
    End Sub
    Private Sub ThumbnailOver(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Doubles the preview button from 60x45 to 120x90 on hover; the Auto column widens with
        ' it.
        sender.width = 120
        sender.height = 90
    End Sub
    Private Sub ThumbnailOut(ByVal sender As Object, ByVal e As RoutedEventArgs)
        sender.width = 60
        sender.height = 45
    End Sub
    Private Sub RespreviewBt_Click(sender As Object, e As RoutedEventArgs)
        'only for youtube vids!
        myPreviewWin.Show()
        myPreviewWin.Focus()
        ' A Tag with a slash is taken as a full URL; the video IDs set by the search have none, so
        ' they are appended to the watch URL.
        If sender.tag.ToString.IndexOf("/") <> -1 Then
            myPreviewWin.wbMain.Navigate(New System.Uri(sender.Tag))
        Else
            myPreviewWin.wbMain.Navigate(New System.Uri("http://www.youtube.com/watch?v=" & sender.Tag))
        End If

    End Sub
    Private Sub ResDownloadBt_Click(sender As Object, e As RoutedEventArgs)
        ' resIndex is the row's overall position, taken from the Tag of the button or grid that
        ' raised the event.
        Dim resIndex
        Try 'if left mousebutton is pressed twice on one of the download buttons just end the function
            ' The second press of a double-click would toggle the row straight back, so it is
            ' ignored; if e is not a MouseButtonEventArgs the cast throws, is swallowed, and the
            ' click proceeds.
            If CType(e, MouseButtonEventArgs).ClickCount > 1 Then Exit Sub
        Catch ex As Exception
        End Try
        resIndex = sender.Tag
        ' Acts as a toggle: an unlisted URL is queued, a listed one is removed through
        ' removeFromResList.
        If Not downloadUrlArray.Contains(ResURL(resIndex)) Then 'If is not queued
            'Add download to list otherwise remove it from list
            addToDownload(resIndex)
            'Button changes
            ResGrid(resIndex).Background = New System.Windows.Media.SolidColorBrush(Color.FromArgb(128, 255, 255, 150))
            ResTitle(resIndex).FontWeight = System.Windows.FontWeights.Bold
            ResDuration(resIndex).FontWeight = System.Windows.FontWeights.Bold
            ResDownloadBt(resIndex).Content = "Pending..."
            ' Pumps pending messages so the row's new look can appear before triggerDownload runs.
            Windows.Forms.Application.DoEvents()
            triggerDownload()
            ' When einaiEnergo is False a Nag window is shown modally, and this handler waits
            ' until it closes.
            If einaiEnergo = False Then
                Dim myNagWin As New Nag
                myNagWin.ShowDialog()
            End If
        Else
            removeFromResList(ResURL(resIndex))
        End If
        ' The button's handler runs on the preview event, and marking it handled keeps the same
        ' press from reaching the row's bubbling handler and toggling twice.
        e.Handled = True
    End Sub
    Private Sub removeFromResList(ByVal url As String)
        Dim inSlot As Boolean = False
        Dim j
        Dim tempTag As Integer
        For j = 0 To 2 'maximum array downloads is 3, so dont alter
            ' A URL held by one of the active slots is stopped by clearing its flags rather than
            ' being dropped from the queue.
            If MyDownload(j).pageURL = url Then
                inSlot = True
                MyDownload(j).Success = False
                MyDownload(j).isDownloading = False
            End If
        Next
        If Not inSlot Then
            downloadUrlQueue.Remove(url) 'remove url from the download list and the queue does the rest
        End If
        'stop control change while downloading, if page changes and/or delete results
        tempTag = Array.LastIndexOf(ResURL, url) 'finds the result control visible to the user from the url of the queue control
        ' LastIndexOf returns -1 when the URL is not on the page now shown, since the other slots
        ' hold other URLs or Nothing, and then no row is reset.
        If tempTag <> -1 Then
            changeBGtoOriginal(ResGrid(tempTag), Nothing)
            ResDownloadBt(tempTag).IsEnabled = True
            ResDownloadBt(tempTag).Content = "Download"
        End If
        ' Independent of the row lookup, the URL is also taken out of the download list by its own
        ' index there.
        tempTag = Array.LastIndexOf(downloadUrlArray, url)
        If tempTag <> -1 Then
            removeFromDownList(tempTag)
        End If
    End Sub
End Class

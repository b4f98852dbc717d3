' Builds and manages the download list shown in DownloadsStackPanel, with one row per result
' queued from the result list. Each row is stored as one slot in a set of parallel arrays (URL,
' path, completion flag, text boxes, buttons, cover, grid), and every control carries its slot
' number in Tag so that the shared handlers can find the row. The handlers rename the saved file,
' write MP3 tag text through m_UltraID3, toggle preview playback tracked by playMp3Id, and open
' the file. Removal keeps the controls in place, moves the data of later rows up one slot, and
' then drops the last grid.
Imports System.Net
Imports System.IO

Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows

Imports HundredMilesSoftware.UltraID3Lib

Partial Public Class Window1
    Inherits System.Windows.Window

#Region "Download Functions"

    Private Sub addToDownload(ByVal id As Integer)

        ' The new row's index equals the current row count, so each ReDim Preserve grows every
        ' array by one. Example: rows 0..2 exist, downIndex is 3, and the arrays get upper bound 3.
        ' After a removal, the next add reuses the freed last index.
        Dim downIndex As Object = If(downloadUrlArray Is Nothing, 0, downloadUrlArray.Count)
        ' The queue entry is kept apart from downloadUrlArray, and removeFromDownList checks this
        ' queue later to decide whether to call removeFromResList.
        downloadUrlQueue.Add(ResURL(id))    'add file to download queue

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''     CREATE NEW DOWNLOAD WIDGET ELEMENTS         ''' 
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim objectHeight As Integer = 24
        ' All eleven parallel arrays must stay the same length, because a slot number read from
        ' any control's Tag is used to index all of them.
        ReDim Preserve downloadUrlArray(downIndex)
        ReDim Preserve DownFilename(downIndex)
        ReDim Preserve DownTitle(downIndex)
        ReDim Preserve DownArtist(downIndex)
        ReDim Preserve DownAlbum(downIndex)
        ReDim Preserve DownGrid(downIndex)
        ReDim Preserve DownRemoveBt(downIndex)
        ReDim Preserve DownPlayBt(downIndex)
        ReDim Preserve DownPath(downIndex)
        ReDim Preserve DownCompleted(downIndex)
        ReDim Preserve DownAlbumCover(downIndex)


        downloadUrlArray(downIndex) = ResURL(id)  ' add file URL to download list
        DownFilename(downIndex) = New TextBox
        DownFilename(downIndex).MaxWidth = 200 'make filename 200 pixels /avoid tooltip 

        ' The file name comes from the result title's tooltip text, cleaned by ToFileName so that
        ' it can be used as a path segment.
        Dim titleFileName As String = ToFileName(Convert.ToString(ResTitle(id).ToolTip))
        ' The selected format item's name becomes the extension, so a title of "Song" with format
        ' "mp3" gives "Song.mp3", while "AsIs" leaves the name without an extension.
        DownFilename(downIndex).Text = titleFileName & "." & audioFormatCB.SelectedItem.name
        If audioFormatCB.SelectedItem.name = "AsIs" Then
            DownFilename(downIndex).Text = titleFileName
        End If

        ' The path is built once from the folder text at the time of adding, so a later change to
        ' SaveFolderTB does not change this row; only editFilename changes it.
        DownPath(downIndex) = SaveFolderTB.Text & "\" & DownFilename(downIndex).Text
        DownCompleted(downIndex) = False
        DownTitle(downIndex) = New TextBox
        DownTitle(downIndex).Text = ""
        DownArtist(downIndex) = New TextBox
        DownArtist(downIndex).Text = ""
        DownAlbum(downIndex) = New TextBox
        DownAlbum(downIndex).Text = ""

        DownFilename(downIndex).Height = objectHeight
        DownTitle(downIndex).Height = objectHeight
        DownArtist(downIndex).Height = objectHeight
        DownAlbum(downIndex).Height = objectHeight

        ' The LostFocus handlers read this Tag to find the row's path and sibling boxes.
        DownFilename(downIndex).Tag = downIndex
        DownTitle(downIndex).Tag = downIndex
        DownArtist(downIndex).Tag = downIndex
        DownAlbum(downIndex).Tag = downIndex

        AddHandler DownFilename(downIndex).LostFocus, AddressOf editFilename
        AddHandler DownAlbum(downIndex).LostFocus, AddressOf editID3Tag
        AddHandler DownTitle(downIndex).LostFocus, AddressOf editID3Tag
        AddHandler DownArtist(downIndex).LostFocus, AddressOf editID3Tag

        'color the background semi-transparent white
        Dim bgBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(128, 255, 255, 255))

        DownFilename(downIndex).Background = bgBrush
        DownTitle(downIndex).Background = bgBrush
        DownArtist(downIndex).Background = bgBrush
        DownAlbum(downIndex).Background = bgBrush

        ' The tag boxes start disabled; when rows shift, removeFromDownList copies their enabled
        ' state to the slot above.
        DownTitle(downIndex).IsEnabled = False 'disable mp3 tag label
        DownArtist(downIndex).IsEnabled = False 'disable mp3 tag label
        DownAlbum(downIndex).IsEnabled = False 'disable mp3 tag label

        '''CREATE REMOVE DOWNLOAD WIDGET
        DownRemoveBt(downIndex) = New Button()
        DownRemoveBt(downIndex).Content = "x"
        DownRemoveBt(downIndex).Height = 18
        DownRemoveBt(downIndex).Width = 22
        DownRemoveBt(downIndex).FontSize = 10
        DownRemoveBt(downIndex).Padding = New Thickness(0, 0, 0, 0)
        DownRemoveBt(downIndex).BorderBrush = New SolidColorBrush(Color.FromArgb(50, 120, 120, 120))
        DownRemoveBt(downIndex).Tag = downIndex
        '''CREATE DOWNLOAD ALBUM COVER WIDGET
        DownAlbumCover(downIndex) = New Image
        ' The cover image is shared from the result thumbnail, and clicking it opens the saved
        ' file through DownAlbumCover_Click.
        DownAlbumCover(downIndex).Source = ResThumbnail(id).Source
        DownAlbumCover(downIndex).Stretch = Stretch.UniformToFill
        DownAlbumCover(downIndex).Width = 60
        DownAlbumCover(downIndex).Height = 45
        DownAlbumCover(downIndex).HorizontalAlignment = HorizontalAlignment.Center
        DownAlbumCover(downIndex).VerticalAlignment = VerticalAlignment.Center
        DownAlbumCover(downIndex).Tag = downIndex

        '''CREATE PLAY SONG A PREVIEW WIDGET
        AddHandler DownAlbumCover(downIndex).MouseLeftButtonDown, AddressOf DownAlbumCover_Click
        AddHandler DownRemoveBt(downIndex).Click, AddressOf DownRemoveBt_Click

        DownPlayBt(downIndex) = New Button

        Dim albumBt As New Image
        albumBt.Source = New System.Windows.Media.Imaging.BitmapImage(previewUri)
        DownPlayBt(downIndex).Content = albumBt
        DownPlayBt(downIndex).Height = 22
        DownPlayBt(downIndex).Width = 22
        DownPlayBt(downIndex).Background = Brushes.Transparent
        DownPlayBt(downIndex).BorderBrush = Brushes.Transparent
        DownPlayBt(downIndex).Tag = downIndex
        ' Preview stays unavailable until the button is enabled; removeFromDownList moves this
        ' state with the row data.
        DownPlayBt(downIndex).IsEnabled = False
        AddHandler DownPlayBt(downIndex).Click, AddressOf DownPlayBt_Click
        ''' CREATE DOWNLOAD GRID ELEMENT
        DownGrid(downIndex) = New Grid
        DownGrid(downIndex).ShowGridLines = False
        DownGrid(downIndex).Height = 50

        'define header gradient box
        Dim rowBrush = New LinearGradientBrush()
        rowBrush.StartPoint = New Point(0.5, 0)
        rowBrush.EndPoint = New Point(0.5, 1)
        rowBrush.GradientStops.Add(New GradientStop(Colors.White, 0))
        rowBrush.GradientStops.Add(New GradientStop(Colors.WhiteSmoke, 1))

        DownGrid(downIndex).Background = rowBrush

        'define relative column widths for header grid
        Dim DownCol1 = New ColumnDefinition()
        Dim DownCol2 = New ColumnDefinition()
        Dim DownCol3 = New ColumnDefinition()
        Dim DownCol4 = New ColumnDefinition()
        Dim DownCol5 = New ColumnDefinition()
        Dim DownCol6 = New ColumnDefinition()
        Dim DownCol7 = New ColumnDefinition()

        DownCol1.Width = New GridLength(22)
        DownCol2.Width = New GridLength(30)
        DownCol3.Width = New GridLength(70)
        ' The star column takes whatever width the fixed columns leave. They add up to
        ' 22+30+70+60*3 = 302 pixels, so a 602-pixel row gives the filename box 300 pixels.
        DownCol4.Width = New GridLength(200, GridUnitType.Star)
        DownCol5.Width = New GridLength(60)
        DownCol6.Width = New GridLength(60)
        DownCol7.Width = New GridLength(60)

        DownGrid(downIndex).ColumnDefinitions.Add(DownCol1)
        DownGrid(downIndex).ColumnDefinitions.Add(DownCol2)
        DownGrid(downIndex).ColumnDefinitions.Add(DownCol3)
        DownGrid(downIndex).ColumnDefinitions.Add(DownCol4)
        DownGrid(downIndex).ColumnDefinitions.Add(DownCol5)
        DownGrid(downIndex).ColumnDefinitions.Add(DownCol6)
        DownGrid(downIndex).ColumnDefinitions.Add(DownCol7)

        Grid.SetColumn(DownRemoveBt(downIndex), 0)
        Grid.SetColumn(DownPlayBt(downIndex), 1)
        Grid.SetColumn(DownAlbumCover(downIndex), 2)
        Grid.SetColumn(DownFilename(downIndex), 3)
        Grid.SetColumn(DownArtist(downIndex), 4)
        Grid.SetColumn(DownTitle(downIndex), 5)
        Grid.SetColumn(DownAlbum(downIndex), 6)
        Grid.SetColumn(DownAlbum(downIndex), 7)

        DownGrid(downIndex).Children.Add(DownRemoveBt(downIndex))
        DownGrid(downIndex).Children.Add(DownPlayBt(downIndex))
        DownGrid(downIndex).Children.Add(DownAlbumCover(downIndex))
        DownGrid(downIndex).Children.Add(DownFilename(downIndex))
        DownGrid(downIndex).Children.Add(DownArtist(downIndex))
        DownGrid(downIndex).Children.Add(DownTitle(downIndex))
        DownGrid(downIndex).Children.Add(DownAlbum(downIndex))

        ' Grids are appended in slot order, so the position of each panel child equals its slot
        ' index. removeFromDownList relies on this when it removes the last child.
        DownloadsStackPanel.Children.Add(DownGrid(downIndex))

    End Sub

    ''' <summary>
    ''' Replaces every character that the platform forbids in file names with an underscore; for
    ''' example, "a:b" becomes "a_b".
    ''' </summary>
    Private Shared Function ToFileName(ByVal title As String) As String
        Dim name As String = If(title, "")
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        ' A name made only of dots and spaces, such as "..", would not work as a file name, so its
        ' dots become underscores and it turns into "__".
        If name.Trim("."c, " "c) = "" Then
            name = name.Replace("."c, "_"c)
        End If
        Return name
    End Function

    Private Sub editFilename(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'change the text file name by changing only file portion of the path

        Dim id As Object = sender.Tag
        On Error Resume Next
        ' Only a finished download exists on disk to move. MoveFile with True overwrites a file
        ' that already has the new name. When the move fails, DownPath keeps the file's path and
        ' the box shows its name again.
        If DownCompleted(id) = True Then
            ' The new path keeps the old directory and uses the edited text as the whole file
            ' name, extension included.
            My.Computer.FileSystem.MoveFile(DownPath(id), System.IO.Path.GetDirectoryName(DownPath(id)) & "\" & sender.Text, True)
        End If
        If Err.Number <> 0 Then
            sender.Text = System.IO.Path.GetFileName(DownPath(id))
            Exit Sub
        End If
        ' For a download that has not finished, only the stored path changes, so the edited name
        ' is the path kept for that row.
        DownPath(id) = System.IO.Path.GetDirectoryName(DownPath(id)) & "\" & sender.Text

    End Sub

    ''' <summary>
    ''' Runs when any of the three tag boxes loses focus and writes all three values at once, so the
    ''' artist, album and title on disk always match the row as a whole.
    ''' </summary>
    Private Sub editID3Tag(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'change album and artist ID3Tags for mp3 files

        Dim id As Object = sender.Tag
        ' Files that are not MP3 get no tag, and the box the user typed in is cleared so that it
        ' does not show text that was never saved.
        If System.IO.Path.GetExtension(DownPath(id)) = ".mp3" Then
            m_UltraID3.Read(DownPath(id))
            ' The encoding is set before the new text is assigned, so the values are written as
            ' UTF-16 frames.
            m_UltraID3.ID3v23Tag.Frames.SetTextEncoding(TextEncodingTypes.UTF16)
            With m_UltraID3.ID3v23Tag
                .WriteFlag = True
                .Artist = DownArtist(id).Text
                .Album = DownAlbum(id).Text
                .Title = DownTitle(id).Text
            End With
            Try
                ' Writing fails while another program holds the file open, so the message asks the
                ' user to close the player.
                m_UltraID3.Write()
            Catch ex As Exception
                MsgBox("MireVex cannot edit song information during playback. Please close media player and try again.", MsgBoxStyle.Information)
            End Try
        Else
            sender.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Toggles preview playback. playMp3Id holds the playing slot, or -1 when nothing plays, and
    ''' the button icon switches between the stop and preview images to show the state.
    ''' </summary>
    Private Sub DownPlayBt_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim newContent As New Image
        If playMp3Id = -1 Then   'if no mp3 is playing - start playing
            playMp3Id = sender.Tag
            newContent.Source = New System.Windows.Media.Imaging.BitmapImage(stopUri)
            playMp3(DownPath(sender.Tag))
        Else                     'if mp3 is playing
            If sender.Tag = playMp3Id Then 'if currently playing file is the same
                newContent.Source = New System.Windows.Media.Imaging.BitmapImage(previewUri)
                stopMp3()       'stop playback
                playMp3Id = -1
            Else
                'change stop to play image if something is playing
                Dim oldContent As New Image
                oldContent.Source = New System.Windows.Media.Imaging.BitmapImage(previewUri)
                ' The button of the row that was playing gets its preview icon back before another
                ' row starts, so that only one row ever shows the stop icon.
                DownPlayBt(playMp3Id).Content = oldContent


                'change play to stop image 
                stopMp3()
                playMp3Id = sender.Tag
                newContent.Source = New System.Windows.Media.Imaging.BitmapImage(stopUri)
                playMp3(DownPath(sender.Tag))
            End If
        End If
        ' The clicked button's icon is replaced last, after the branch has chosen which image it
        ' shows.
        sender.Content = newContent

    End Sub

    Private Sub DownAlbumCover_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Only an existing file is passed to Process.Start, so clicking a row whose download has
        ' not produced a file does nothing.
        If File.Exists(DownPath(sender.Tag)) Then
            System.Diagnostics.Process.Start(DownPath(sender.Tag))
        End If

    End Sub

    ''' <summary>
    ''' The Tag holds the button's slot, which does not change when rows shift, because the data
    ''' moves into the controls rather than the controls moving.
    ''' </summary>
    Private Sub DownRemoveBt_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        removeFromDownList(sender.Tag)
    End Sub

    ''' <summary>
    ''' Controls stay in their slots, and each later row's data is copied one slot up. Example: with
    ''' rows 0..3, removing 1 copies 2 into 1 and 3 into 2, and then deletes the last grid.
    ''' </summary>
    Private Sub removeFromDownList(ByVal id As Integer)
        Dim index As Integer = id

        'STOP PLAYING MP3!
        If CType(DownPlayBt(id).Content, Image).Source.ToString.IndexOf("stop.png") <> -1 Then
            ' The stop icon marks the row that is playing, which is the icon DownPlayBt_Click sets
            ' on the active button.
            stopMp3()
            playMp3Id = -1
        ElseIf playMp3Id > id Then
            ' The playing row moves up one slot with the rows below the removed one.
            playMp3Id -= 1
        End If

        'change the color and text of all the progress bars below the selected one
        For index = id To downloadUrlArray.Count - 2
            ' The loop stops at Count - 2 because each step reads from index + 1, and
            ' downloadUrlArray has not been shortened yet.
            DownFilename(index).Text = DownFilename(index + 1).Text
            DownTitle(index).Text = DownTitle(index + 1).Text
            DownArtist(index).Text = DownArtist(index + 1).Text
            DownAlbum(index).Text = DownAlbum(index + 1).Text
            DownPath(index) = DownPath(index + 1)
            DownCompleted(index) = DownCompleted(index + 1)
            DownTitle(index).IsEnabled = DownTitle(index + 1).IsEnabled
            DownArtist(index).IsEnabled = DownArtist(index + 1).IsEnabled
            DownAlbum(index).IsEnabled = DownAlbum(index + 1).IsEnabled
            DownPlayBt(index).IsEnabled = DownPlayBt(index + 1).IsEnabled
            ' Copying the icon moves the stop image together with a playing row, which keeps it in
            ' step with the playMp3Id shift above.
            CType(DownPlayBt(index).Content, Image).Source = CType(DownPlayBt(index + 1).Content, Image).Source

            'move color down
            DownGrid(index).Background = DownGrid(index + 1).Background
            DownFilename(index).Background = DownFilename(index + 1).Background
            DownAlbumCover(index).Source = DownAlbumCover(index + 1).Source
        Next
        'remove the last element 
        DownloadsStackPanel.Children.RemoveAt(DownloadsStackPanel.Children.Count - 1)

        'CHECK IF DOWNLOADS NOW HAVE THE SAME URL
        Dim tempUrl As String = downloadUrlArray(id)
        ' The shortened array's Count becomes the slot index used by the next addToDownload.
        downloadUrlArray = RemoveItemfromArray(downloadUrlArray, id)

        Dim inDLqueue As Boolean = False
        ' Three MyDownload entries are checked, so a URL that is still waiting in the queue or
        ' active in any of them causes removeFromResList to be called.
        For index = 0 To 2
            If MyDownload(index).pageURL = tempUrl Then
                inDLqueue = True
            End If
        Next
        If (downloadUrlQueue.Contains(tempUrl) Or inDLqueue) Then
            removeFromResList(tempUrl)
        End If

    End Sub

    ''' <summary>
    ''' Applies a background only to result items whose URL is not in the download list.
    ''' </summary>
    Private Sub changeBG(ByVal sender As Object, ByVal e As EventArgs)
        If Not downloadUrlArray.Contains(ResURL(sender.Tag)) Then
            Dim bcConverter As New BrushConverter
            sender.Background = bcConverter.ConvertFrom("#10000000")
        End If


    End Sub

#End Region

End Class

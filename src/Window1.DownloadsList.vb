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
        ' array by one. Example: rows 0..2 exist, pageNum is 3, and the arrays get upper bound 3.
        ' After a removal, the next add reuses the freed last index.
        Dim pageNum As Object = If(downloadUrlArray Is Nothing, 0, downloadUrlArray.Count)    'get page number
        downloadUrlQueue.Add(ResURL(id))    'add file to download queue

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''     CREATE NEW DOWNLOAD WIDGET ELEMENTS         ''' 
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim objectHeight As Integer = 24
        ' These arrays are parallel: one index addresses one row in all of them. They must always
        ' be resized together.
        ReDim Preserve downloadUrlArray(pageNum)
        ReDim Preserve DownFilename(pageNum)
        ReDim Preserve DownTitle(pageNum)
        ReDim Preserve DownArtist(pageNum)
        ReDim Preserve DownAlbum(pageNum)
        ReDim Preserve DownGrid(pageNum)
        ReDim Preserve DownRemoveBt(pageNum)
        ReDim Preserve DownPlayBt(pageNum)
        ReDim Preserve DownPath(pageNum)
        ReDim Preserve DownCompleted(pageNum)
        ReDim Preserve DownAlbumCover(pageNum)


        downloadUrlArray(pageNum) = ResURL(id)  ' add file URL to download list
        DownFilename(pageNum) = New TextBox
        DownFilename(pageNum).MaxWidth = 200 'make filename 200 pixels /avoid tooltip 

        Dim titleFileName As String = ToFileName(Convert.ToString(ResTitle(id).ToolTip))
        ' The extension comes from the selected ComboBoxItem's name, for example "Song" with mp3
        ' gives "Song.mp3". "AsIs" leaves the title without an extension.
        DownFilename(pageNum).Text = titleFileName & "." & audioFormatCB.SelectedItem.name
        If audioFormatCB.SelectedItem.name = "AsIs" Then
            DownFilename(pageNum).Text = titleFileName
        End If

        ' The path is fixed when the row is queued. Renaming later changes only the file part.
        DownPath(pageNum) = SaveFolderTB.Text & "\" & DownFilename(pageNum).Text
        DownCompleted(pageNum) = False
        DownTitle(pageNum) = New TextBox
        DownTitle(pageNum).Text = ""
        DownArtist(pageNum) = New TextBox
        DownArtist(pageNum).Text = ""
        DownAlbum(pageNum) = New TextBox
        DownAlbum(pageNum).Text = ""

        DownFilename(pageNum).Height = objectHeight
        DownTitle(pageNum).Height = objectHeight
        DownArtist(pageNum).Height = objectHeight
        DownAlbum(pageNum).Height = objectHeight

        ' Handlers find their row only through Tag, which is used to index the parallel arrays.
        DownFilename(pageNum).Tag = pageNum
        DownTitle(pageNum).Tag = pageNum
        DownArtist(pageNum).Tag = pageNum
        DownAlbum(pageNum).Tag = pageNum

        AddHandler DownFilename(pageNum).LostFocus, AddressOf editFilename
        AddHandler DownAlbum(pageNum).LostFocus, AddressOf editID3Tag
        AddHandler DownTitle(pageNum).LostFocus, AddressOf editID3Tag
        AddHandler DownArtist(pageNum).LostFocus, AddressOf editID3Tag

        'color the background semi-transparent white
        Dim bgBrush As SolidColorBrush = New SolidColorBrush(Color.FromArgb(128, 255, 255, 255))

        DownFilename(pageNum).Background = bgBrush
        DownTitle(pageNum).Background = bgBrush
        DownArtist(pageNum).Background = bgBrush
        DownAlbum(pageNum).Background = bgBrush

        ' Tag fields start disabled, since no file exists yet to write tags into.
        DownTitle(pageNum).IsEnabled = False 'disable mp3 tag label
        DownArtist(pageNum).IsEnabled = False 'disable mp3 tag label
        DownAlbum(pageNum).IsEnabled = False 'disable mp3 tag label

        '''CREATE REMOVE DOWNLOAD WIDGET
        DownRemoveBt(pageNum) = New Button()
        DownRemoveBt(pageNum).Content = "x"
        DownRemoveBt(pageNum).Height = 18
        DownRemoveBt(pageNum).Width = 22
        DownRemoveBt(pageNum).FontSize = 10
        DownRemoveBt(pageNum).Padding = New Thickness(0, 0, 0, 0)
        DownRemoveBt(pageNum).BorderBrush = New SolidColorBrush(Color.FromArgb(50, 120, 120, 120))
        DownRemoveBt(pageNum).Tag = pageNum
        '''CREATE DOWNLOAD ALBUM COVER WIDGET
        DownAlbumCover(pageNum) = New Image
        DownAlbumCover(pageNum).Source = ResThumbnail(id).Source
        DownAlbumCover(pageNum).Stretch = Stretch.UniformToFill
        DownAlbumCover(pageNum).Width = 60
        DownAlbumCover(pageNum).Height = 45
        DownAlbumCover(pageNum).HorizontalAlignment = HorizontalAlignment.Center
        DownAlbumCover(pageNum).VerticalAlignment = VerticalAlignment.Center
        DownAlbumCover(pageNum).Tag = pageNum

        '''CREATE PLAY SONG A PREVIEW WIDGET
        AddHandler DownAlbumCover(pageNum).MouseLeftButtonDown, AddressOf DownAlbumCover_Click
        AddHandler DownRemoveBt(pageNum).Click, AddressOf DownRemoveBt_Click

        DownPlayBt(pageNum) = New Button

        Dim albumBt As New Image
        albumBt.Source = New System.Windows.Media.Imaging.BitmapImage(previewUri)
        DownPlayBt(pageNum).Content = albumBt
        DownPlayBt(pageNum).Height = 22
        DownPlayBt(pageNum).Width = 22
        DownPlayBt(pageNum).Background = Brushes.Transparent
        DownPlayBt(pageNum).BorderBrush = Brushes.Transparent
        DownPlayBt(pageNum).Tag = pageNum
        DownPlayBt(pageNum).IsEnabled = False
        AddHandler DownPlayBt(pageNum).Click, AddressOf DownPlayBt_Click
        ''' CREATE DOWNLOAD GRID ELEMENT
        DownGrid(pageNum) = New Grid
        DownGrid(pageNum).ShowGridLines = False
        DownGrid(pageNum).Height = 50

        'define header gradient box
        Dim G2 = New LinearGradientBrush()
        G2.StartPoint = New Point(0.5, 0)
        G2.EndPoint = New Point(0.5, 1)
        G2.GradientStops.Add(New GradientStop(Colors.White, 0))
        G2.GradientStops.Add(New GradientStop(Colors.WhiteSmoke, 1))

        DownGrid(pageNum).Background = G2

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
        ' The star column takes the width left over after the fixed columns.
        DownCol4.Width = New GridLength(200, GridUnitType.Star)
        DownCol5.Width = New GridLength(60)
        DownCol6.Width = New GridLength(60)
        DownCol7.Width = New GridLength(60)

        DownGrid(pageNum).ColumnDefinitions.Add(DownCol1)
        DownGrid(pageNum).ColumnDefinitions.Add(DownCol2)
        DownGrid(pageNum).ColumnDefinitions.Add(DownCol3)
        DownGrid(pageNum).ColumnDefinitions.Add(DownCol4)
        DownGrid(pageNum).ColumnDefinitions.Add(DownCol5)
        DownGrid(pageNum).ColumnDefinitions.Add(DownCol6)
        DownGrid(pageNum).ColumnDefinitions.Add(DownCol7)

        Grid.SetColumn(DownRemoveBt(pageNum), 0)
        Grid.SetColumn(DownPlayBt(pageNum), 1)
        Grid.SetColumn(DownAlbumCover(pageNum), 2)
        Grid.SetColumn(DownFilename(pageNum), 3)
        Grid.SetColumn(DownArtist(pageNum), 4)
        Grid.SetColumn(DownTitle(pageNum), 5)
        Grid.SetColumn(DownAlbum(pageNum), 6)
        Grid.SetColumn(DownAlbum(pageNum), 7)

        DownGrid(pageNum).Children.Add(DownRemoveBt(pageNum))
        DownGrid(pageNum).Children.Add(DownPlayBt(pageNum))
        DownGrid(pageNum).Children.Add(DownAlbumCover(pageNum))
        DownGrid(pageNum).Children.Add(DownFilename(pageNum))
        DownGrid(pageNum).Children.Add(DownArtist(pageNum))
        DownGrid(pageNum).Children.Add(DownTitle(pageNum))
        DownGrid(pageNum).Children.Add(DownAlbum(pageNum))

        DownloadsStackPanel.Children.Add(DownGrid(pageNum))

    End Sub

    Private Shared Function ToFileName(ByVal title As String) As String
        ' A null title becomes an empty name. Characters Windows rejects in file names become "_".
        ' A name made only of dots and spaces has its dots replaced, so ".." becomes "__".
        Dim name As String = If(title, "")
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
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
            My.Computer.FileSystem.MoveFile(DownPath(id), System.IO.Path.GetDirectoryName(DownPath(id)) & "\" & sender.Text, True)
        End If
        If Err.Number <> 0 Then
            sender.Text = System.IO.Path.GetFileName(DownPath(id))
            Exit Sub
        End If
        DownPath(id) = System.IO.Path.GetDirectoryName(DownPath(id)) & "\" & sender.Text

    End Sub

    Private Sub editID3Tag(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'change album and artist ID3Tags for mp3 files

        Dim id As Object = sender.Tag
        ' Tags are written only for ".mp3", and the comparison is case-sensitive. For any other
        ' extension the edited field is cleared instead.
        If System.IO.Path.GetExtension(DownPath(id)) = ".mp3" Then
            m_UltraID3.Read(DownPath(id))
            ' UTF-16 text encoding lets non-ASCII artist, album and title text be stored in the
            ' ID3v2.3 frames.
            m_UltraID3.ID3v23Tag.Frames.SetTextEncoding(TextEncodingTypes.UTF16)
            With m_UltraID3.ID3v23Tag
                .WriteFlag = True
                .Artist = DownArtist(id).Text
                .Album = DownAlbum(id).Text
                .Title = DownTitle(id).Text
            End With
            Try
                ' Write fails while another program holds the file open. The message is shown and
                ' the tag change is not saved.
                m_UltraID3.Write()
            Catch ex As Exception
                MsgBox("MireVex cannot edit song information during playback. Please close media player and try again.", MsgBoxStyle.Information)
            End Try
        Else
            sender.Text = ""
        End If

    End Sub

    Private Sub DownPlayBt_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim newContent As New Image
        ' -1 means nothing is playing. Clicking the playing row stops it. Clicking another row
        ' stops the current file, resets that row's icon, and starts the new one.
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
                DownPlayBt(playMp3Id).Content = oldContent


                'change play to stop image 
                stopMp3()
                playMp3Id = sender.Tag
                newContent.Source = New System.Windows.Media.Imaging.BitmapImage(stopUri)
                playMp3(DownPath(sender.Tag))
            End If
        End If
        sender.Content = newContent

    End Sub

    Private Sub DownAlbumCover_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' The file opens with its default program, and only once it exists on disk.
        If File.Exists(DownPath(sender.Tag)) Then
            System.Diagnostics.Process.Start(DownPath(sender.Tag))
        End If

    End Sub

    Private Sub DownRemoveBt_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        removeFromDownList(sender.Tag)
    End Sub

    ''' <summary>
    ''' Rows are never removed from the middle. Each later row's text, path, state and colors move
    ''' up one slot and the last grid leaves the panel, so every control's Tag still matches its
    ''' position. Example: removing 1 of rows 0..3 copies 2 into 1 and 3 into 2, then drops the
    ''' fourth grid.
    ''' </summary>
    Private Sub removeFromDownList(ByVal id As Integer)
        ' A row counts as playing when its button image path contains "stop.png".
        Dim index As Integer = id

        'STOP PLAYING MP3!
        If CType(DownPlayBt(id).Content, Image).Source.ToString.IndexOf("stop.png") <> -1 Then
            stopMp3()
            playMp3Id = -1
        ElseIf playMp3Id > id Then
            ' The playing row moves up one slot with the rows below the removed one.
            playMp3Id -= 1
        End If

        'change the color and text of all the progress bars below the selected one
        For index = id To downloadUrlArray.Count - 2
            ' The loop stops at Count - 2 because it reads index + 1. downloadUrlArray still has
            ' its full length here, since it only shrinks after the loop.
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
        ' The URL is read before the array shrinks. Otherwise the entry at id would already belong
        ' to the next row.
        downloadUrlArray = RemoveItemfromArray(downloadUrlArray, id)

        Dim inDLqueue As Boolean = False
        For index = 0 To 2
            If MyDownload(index).pageURL = tempUrl Then
                inDLqueue = True
            End If
        Next
        If (downloadUrlQueue.Contains(tempUrl) Or inDLqueue) Then
            removeFromResList(tempUrl)
        End If

    End Sub

    Private Sub changeBG(ByVal sender As Object, ByVal e As EventArgs)
        ' Only results whose URL is not already queued for download get the shaded background.
        If Not downloadUrlArray.Contains(ResURL(sender.Tag)) Then
            Dim bcConverter As New BrushConverter
            sender.Background = bcConverter.ConvertFrom("#10000000")
        End If


    End Sub

#End Region

End Class

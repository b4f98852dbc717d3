Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Threading
Imports System.Net
Imports Un4seen.Bass
Imports System.Web.HttpUtility
Imports <xmlns:ns="http://www.w3.org/TR/REC-html40">
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class Window1
    Inherits System.Windows.Window

    ''' <summary>
    ''' Builds a tiled 8x8 image brush and sets it as the background of sender, which must expose a
    ''' Background property. The viewport is shifted right by i pixels, so calling this again with a
    ''' larger i moves the pattern; for example, i = 3 starts the tile at x = 3.
    ''' </summary>
    Private Sub changeBGConverting(ByVal sender As Object, ByVal i As Integer, ByVal myURI As Uri)
        Dim myBrush As New ImageBrush()
        myBrush.ImageSource = New BitmapImage(myURI)
        myBrush.TileMode = TileMode.Tile
        myBrush.Stretch = Stretch.None
        myBrush.ViewportUnits = BrushMappingMode.Absolute
        myBrush.Viewport = New Rect(i, 0, 8, 8)
        sender.Background = myBrush
    End Sub

    ''' <summary>
    ''' Sender's Tag indexes ResURL, ResTitle and ResDuration. The row is reset only while its URL
    ''' is not in downloadUrlArray, the same test changeBG uses, so rows that are already queued
    ''' keep their marking.
    ''' </summary>
    Private Sub changeBGtoOriginal(sender As Object, e As EventArgs)
        If Not downloadUrlArray.Contains(ResURL(sender.Tag)) Then
            sender.Background = Brushes.Transparent
            ResTitle(sender.Tag).FontWeight = FontWeights.Normal
            ResDuration(sender.Tag).FontWeight = FontWeights.Normal
        End If
    End Sub

    Private Sub changeBGtoDownloaded(sender As Object, e As EventArgs)
        ' An alpha of 20 out of 255 gives a faint green tint.
        sender.Background = New SolidColorBrush(Color.FromArgb(20, 0, 255, 55))
    End Sub

    ''' <summary>
    ''' Minutes come from TotalMinutes and are not split into hours. For example, 3725 seconds is
    ''' 62.08 minutes, which Fix truncates to 62, and the 5 leftover seconds are padded to "62:05".
    ''' </summary>
    Public Function secsToTime(Seconds As Double) As String
        Dim iTime As TimeSpan
        iTime = TimeSpan.FromSeconds(Seconds)
        secsToTime = String.Format("{0:D}:{1:D2}", CInt(Fix(iTime.TotalMinutes)), iTime.Seconds)
    End Function

    ''' <summary>
    ''' value is a percentage, and EndPoint.X = value / 100 ends the green part at that fraction of
    ''' the width. For example, 40 paints green up to 0.4 and Azure after it. A Nothing panel is
    ''' skipped.
    ''' </summary>
    Private Sub setProgress(sPanel As Object, value As Integer)
        If Not sPanel Is Nothing Then

            Dim myBrush As New LinearGradientBrush
            myBrush.StartPoint = New Point(0, 0.5)
            myBrush.EndPoint = New Point(value / 100, 0.5)
            myBrush.GradientStops.Add(New GradientStop(Colors.LightGreen, 0))
            myBrush.GradientStops.Add(New GradientStop(Colors.LimeGreen, 0.999))
            myBrush.GradientStops.Add(New GradientStop(Colors.Azure, 1))

            sPanel.Background = myBrush
        End If
    End Sub

    Private Sub playMp3(filename As String)

        ' BASS is initialised with the default device (-1) at 44100 Hz. The stream handle goes
        ' into the shared field chan, which stopMp3 later stops and frees.
        Bass.BASS_Init(-1, 44100, BASSInit.BASS_DEVICE_DEFAULT, IntPtr.Zero)
        chan = Bass.BASS_StreamCreateFile(filename, 0, 0, BASSFlag.BASS_DEFAULT)
        Bass.BASS_ChannelPlay(chan, False)

    End Sub

    Private Sub stopMp3()

        ' The channel is stopped before its stream is freed.
        Bass.BASS_ChannelStop(chan)
        Bass.BASS_StreamFree(chan)

    End Sub

    Private Sub triggerDownload()

        Dim MyDownload_CurrentRun
        Dim freeSlot As Integer = -1

        ' Each idle slot overwrites freeSlot, so the highest idle index wins. For example, if
        ' slots 0 and 2 are idle, freeSlot is 2.
        For MyDownload_CurrentRun = 0 To 2
            If MyDownload(MyDownload_CurrentRun).isDownloading = False Then
                freeSlot = MyDownload_CurrentRun
            End If
        Next

        ' At most one download starts per call. It needs both an idle slot and a non-empty queue,
        ' and it always takes the head of the queue.
        If (freeSlot <> -1) And (downloadUrlQueue.Count > 0) Then

            MyDownload(freeSlot).isDownloading = True
            MyDownload(freeSlot).Success = True
            ' The leading dot plus the selected item's name, for example ".mp3", is the suffix
            ' that downloadSegmentedComplete appends to the saved file.
            MyDownload(freeSlot).audioFormat = "." & audioFormatCB.SelectedItem.Name
            downloadVideo(downloadUrlQueue(0), freeSlot, False)

            ' Finds the result row showing this URL so its button label can change. The value is
            ' -1 when the current results no longer list it.
            Dim iLastIndexOf As Integer = Array.LastIndexOf(ResURL, downloadUrlQueue(0))
            If iLastIndexOf <> -1 Then
                ResDownloadBt(iLastIndexOf).Content = "Starting..."
            End If

            ' The head is removed only after downloadVideo and the label lookup have read it.
            downloadUrlQueue.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Unknown ids fall back to ".flv", the same as the listed flv ids. For example, "22" gives
    ''' ".mp4" and "99" gives ".flv".
    ''' </summary>
    Public Function getVideoFormat(id) As String
        Dim fileExt As String

        Select Case id
            Case "5", "34", "35"
                fileExt = ".flv"
            Case "18", "22", "37", "38", "17"
                fileExt = ".mp4"
            Case "43", "45"
                fileExt = ".WebM"
            Case Else
                fileExt = ".flv"
        End Select

        Return fileExt
    End Function

    ''' <summary>
    ''' Settings are written first. Each of the three slots then gets Success = False, and
    ''' Environment.Exit ends the whole process, worker threads included.
    ''' </summary>
    Private Sub Window1_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WriteSettings()
        Dim i
        For i = 0 To 2
            MyDownload(i).Success = False
        Next

        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' The relative path resolves against the current directory, which Window1_Initialized sets
    ''' before calling this. With On Error Resume Next, a missing file returns the initial empty
    ''' string.
    ''' </summary>
    Private Function ReadSerial()
        Dim contents As String = ""
        On Error Resume Next
        Dim serialpath As String: serialpath = "serial.txt"
        Dim mytextstream As StreamReader = New StreamReader(serialpath)
        contents = mytextstream.ReadToEnd()
        mytextstream.Close()
        Return contents
    End Function

    Private Sub Window1_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        ' The per-user application data folder is created if missing and made the current
        ' directory. This must happen before ReadSerial, whose relative "serial.txt" depends on
        ' it.
        Dim myApp = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MireVex"
        If Not My.Computer.FileSystem.DirectoryExists(myApp) Then
            My.Computer.FileSystem.CreateDirectory(myApp)
        End If
        Directory.SetCurrentDirectory(myApp)
        Serial = ReadSerial()
        einaiEnergo = GetURL("http://www.licensing.example/cs.asp?s=" + UrlEncode(Encrypt(Serial, 22)))

        ' An empty reply is replaced with False, so the test below does not pass. Only a reply of
        ' "True" or a positive number calls unDemonize.
        If einaiEnergo = "" Then einaiEnergo = False
        If einaiEnergo = "True" Or Val(einaiEnergo) > 0 Then
            unDemonize()
        End If

        startIndex = 1
        NextBt.IsEnabled = False
        BackBt.IsEnabled = False

        previewURL = ""
        ' downloadUrlArray gets one empty entry, so Contains works before anything is queued.
        ' Because addToDownload uses Count as the new index, the first row lands at index 1.
        ReDim downloadUrlArray(0)
        ' -1 means nothing is playing, the state DownPlayBt_Click checks.
        playMp3Id = -1

        SaveFolderTB.Text = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        If Not My.Computer.FileSystem.DirectoryExists(SaveFolderTB.Text) Then
            SaveFolderTB.Text = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        ' Property DefaultConnectionLimit = maximum number of concurrent connections deactivated by default in .NET 4.0 -> Enable!
        System.Net.ServicePointManager.DefaultConnectionLimit = 30

        Dim i
        ' Three slots match the fixed 0 To 2 loops in triggerDownload, Window1_Closing and
        ' removeFromDownList. They must exist before any download is queued.
        For i = 0 To 2
            MyDownload(i) = New DownloadSegmentedClass
        Next

    End Sub

#Region "Prev/Next/Back Buttons"

    Private Sub NextBt_Click(sender As Object, e As RoutedEventArgs) Handles NextBt.Click
        ' Moving forward means an earlier page exists, so Back is enabled before the new search.
        startIndex += resPerPage
        BackBt.IsEnabled = True
        searchSongs()
    End Sub

    Private Sub BackBt_Click(sender As Object, e As RoutedEventArgs) Handles BackBt.Click
        ' For example, with resPerPage 10, startIndex 11 goes back to 1, and 1 < 10 disables Back
        ' on the first page.
        startIndex -= resPerPage
        searchSongs()

        If startIndex < resPerPage Then
            BackBt.IsEnabled = False
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns a copy one element shorter. Entries before item are kept and later ones move down
    ''' one. For example, {"a","b","c"} with item 1 gives {"a","c"}, and a one-element array gives
    ''' an empty one.
    ''' </summary>
    Private Function RemoveItemfromArray(MyArray() As String, item As Integer) As String()
        Dim NewArray(UBound(MyArray) - 1) As String

        Dim iIndex As Integer = 0

        For iIndex = 0 To UBound(MyArray) - 1
            If iIndex < item Then
                NewArray(iIndex) = MyArray(iIndex)
            Else
                NewArray(iIndex) = MyArray(iIndex + 1)
            End If
        Next

        Return NewArray
    End Function


    Private Sub SearchBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles SearchBox.GotFocus
        ' A LightGray foreground marks placeholder text. Is compares references, so this matches
        ' only the shared Brushes.LightGray instance. The first focus clears the placeholder and
        ' switches to black.
        If SearchBox.Foreground Is Brushes.LightGray Then
            SearchBox.Foreground = Brushes.Black
            SearchBox.Text = ""
        End If
    End Sub

    Private Sub SearchBox_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles SearchBox.PreviewKeyUp
        If e.Key = System.Windows.Input.Key.Enter Then
            ' Enter runs the search button's handler with Nothing for both the sender and the
            ' event arguments.
            SearchBt_Click(Nothing, Nothing)
        End If
    End Sub

#Region "SaveFolder"

    Private Sub changeSaveFolderBt_Click(sender As Object, e As RoutedEventArgs) Handles changeSaveFolderBt.Click
        Dim ofd As New System.Windows.Forms.FolderBrowserDialog
        ofd.SelectedPath = SaveFolderTB.Text

        ' Cancelling leaves the folder unchanged. Setting the text raises
        ' SaveFolderTB_TextChanged, which repoints pending downloads.
        If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            SaveFolderTB.Text = ofd.SelectedPath
        End If
    End Sub

    Private Sub setSaveFolder_Click(sender As Object, e As RoutedEventArgs) Handles setSaveFolder.Click
        changeSaveFolderBt_Click(Nothing, Nothing)
    End Sub

    Private Sub openSaveFolder_Click(sender As Object, e As RoutedEventArgs) Handles openSaveFolder.Click
        openFolder_Click(Nothing, Nothing)
    End Sub

    Private Sub SaveFolderTB_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles SaveFolderTB.TextChanged
        ' DownPath is Nothing until the first row is queued, including when initialisation sets
        ' the text. Only unfinished downloads move to the new folder, because finished files
        ' already sit in the old one. TrimEnd prevents a doubled backslash: "C:\Music\" with
        ' "a.mp3" gives "C:\Music\a.mp3".
        If DownPath IsNot Nothing Then
            Dim i%
            For i = 0 To DownPath.Count - 1
                If (DownCompleted(i) = False) Then
                    DownPath(i) = SaveFolderTB.Text.TrimEnd("\"c) + "\" + System.IO.Path.GetFileName(DownPath(i))
                End If
            Next
        End If
    End Sub

#End Region

    ' Menu Options

    Private Sub audioFormatMenu(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Works like a radio group: every format item except the sender is unchecked. The index
        ' set below must follow the combo box order, AsIs 0 through wav 9.
        If sender.Name <> "AsIsMenu" Then AsIsMenu.IsChecked = False
        If sender.Name <> "aviMenu" Then aviMenu.IsChecked = False
        If sender.Name <> "mp4Menu" Then mp4Menu.IsChecked = False
        If sender.Name <> "wmvMenu" Then wmvMenu.IsChecked = False
        If sender.Name <> "mpegMenu" Then mpegMenu.IsChecked = False
        If sender.Name <> "mp3Menu" Then mp3Menu.IsChecked = False
        If sender.Name <> "m4aMenu" Then m4aMenu.IsChecked = False
        If sender.Name <> "wmaMenu" Then wmaMenu.IsChecked = False
        If sender.Name <> "aacMenu" Then aacMenu.IsChecked = False
        If sender.Name <> "wavMenu" Then wavMenu.IsChecked = False

        If sender.Name = "AsIsMenu" Then audioFormatCB.SelectedIndex = 0
        If sender.Name = "aviMenu" Then audioFormatCB.SelectedIndex = 1
        If sender.Name = "mp4Menu" Then audioFormatCB.SelectedIndex = 2
        If sender.Name = "wmvMenu" Then audioFormatCB.SelectedIndex = 3
        If sender.Name = "mpegMenu" Then audioFormatCB.SelectedIndex = 4
        If sender.Name = "mp3Menu" Then audioFormatCB.SelectedIndex = 5
        If sender.Name = "m4aMenu" Then audioFormatCB.SelectedIndex = 6
        If sender.Name = "wmaMenu" Then audioFormatCB.SelectedIndex = 7
        If sender.Name = "aacMenu" Then audioFormatCB.SelectedIndex = 8
        If sender.Name = "wavMenu" Then audioFormatCB.SelectedIndex = 9

    End Sub

    Private Sub audioFormatCB_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles audioFormatCB.SelectionChanged
        ' Skipped while mp3Menu is not yet assigned. The item whose Name matches the combo
        ' selection gets checked, which mirrors audioFormatMenu.
        If Not (mp3Menu Is Nothing) Then
            If audioFormatCB.SelectedItem.Name = "AsIs" Then AsIsMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "avi" Then aviMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "mp4" Then mp4Menu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "wmv" Then wmvMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "mpeg" Then mpegMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "mp3" Then mp3Menu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "m4a" Then m4aMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "wma" Then wmaMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "aac" Then aacMenu.IsChecked = True
            If audioFormatCB.SelectedItem.Name = "wav" Then wavMenu.IsChecked = True
        End If
    End Sub

    Public Sub DownloadThread(freeSlot As Integer, VideoCode As String, pageURL As String, SaveAs As String, Artist As String, SongTitle As String, VideoTitle As String)
        ' The lambda captures the slot's object as it is at this call, and the thread runs its
        ' DownloadSegmented.
        Dim MyDownloadRef = MyDownload(freeSlot)
        Dim downloadWorker As New Thread(Sub() MyDownloadRef.DownloadSegmented())

        ' Every field is copied before Start, so the worker sees complete input. DownloadSegmented
        ' sends Serial to the server.
        MyDownload(freeSlot).Serial = Serial

        MyDownload(freeSlot).VideoCode = VideoCode
        MyDownload(freeSlot).pageURL = pageURL
        MyDownload(freeSlot).SaveAs = SaveAs
        MyDownload(freeSlot).Artist = Artist
        MyDownload(freeSlot).SongTitle = SongTitle
        MyDownload(freeSlot).VideoTitle = VideoTitle
        ' Album and cover URL are cleared so values from the slot's previous download do not carry
        ' over.
        MyDownload(freeSlot).Album = ""
        MyDownload(freeSlot).AlbumCoverURL = ""
        downloadWorker.Start()
    End Sub

End Class

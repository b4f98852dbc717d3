Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Web
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Security.Cryptography
Imports System.Convert
Imports System.Windows.Threading
Imports System.Windows.Controls.Image
Imports System.Windows
Imports System.Windows.Controls
Imports System.Web.Script.Serialization

Partial Public Class Window1
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs every 120 ms on the UI thread. It checks each of the three download slots and mirrors
    ''' that slot's progress onto two places: its row in the download list and, if the same URL is
    ''' on the result page now shown, its search-result row.
    ''' </summary>
    Private Sub onTimer()

        ' frame cycles 0 to 7 and picks the animation step for the converting and ID3 backgrounds.
        ' For example, 7 + 1 = 8, and 8 Mod 8 gives 0.
        frame += 1
        frame = frame Mod 8

        For i = 0 To 2

            ' Rows are only updated once a slot has reported some progress and is still marked as
            ' downloading and successful. removeFromResList clears both flags, so a cancelled slot
            ' stops updating its rows here.
            If MyDownload(i).Percent > 0 And MyDownload(i).isDownloading And MyDownload(i).Success = True Then

                ' The slot is matched to its download-list row by page URL. DownFilename uses the
                ' same index as downloadUrlArray.
                Dim resNum = Array.LastIndexOf(downloadUrlArray, MyDownload(i).pageURL)


                If resNum <> -1 And MyDownload(i).State <> "Converting" Then
                    setProgress(DownFilename(resNum), MyDownload(i).Percent)
                End If

                If resNum <> -1 And MyDownload(i).State = "Converting" Then
                    changeBGConverting(DownFilename(resNum), frame, convertingUri)
                End If

                If resNum <> -1 And MyDownload(i).State = "Add ID3 Tags" Then
                    changeBGConverting(DownFilename(resNum), frame, ID3Uri)
                End If

                ' This lookup is done separately because the result arrays are rebuilt on every
                ' page change. A downloading URL that is not on the current page gives -1, and its
                ' result row is skipped.
                resNum = Array.LastIndexOf(ResURL, MyDownload(i).pageURL)
                If resNum <> -1 Then

                    If MyDownload(i).State = "Converting" Then
                        changeBGConverting(ResGrid(resNum), frame, convertingUri)
                    ElseIf MyDownload(i).State = "Add ID3 Tags" Then
                        changeBGConverting(ResGrid(resNum), frame, ID3Uri)
                    Else
                        setProgress(ResGrid(resNum), MyDownload(i).Percent)
                    End If

                    ' The button shows the percentage first. Any non-empty State text replaces it,
                    ' so the percentage is only visible while State is "".
                    ResDownloadBt(resNum).Content = MyDownload(i).Percent & "%"
                    If MyDownload(i).State <> "" Then
                        ResDownloadBt(resNum).Content = MyDownload(i).State
                    End If

                End If


            End If

            ' This check does not depend on the progress test above. isComplete is reset before
            ' downloadComplete runs, so a later tick cannot handle the same finished download
            ' twice.
            If MyDownload(i).isComplete And MyDownload(i).Success Then

                MyDownload(i).isComplete = False
                downloadComplete(i)


            End If

        Next

    End Sub

    Private Sub Window1_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Title = "MireVex Universal Video Downloader v" & version

        ' Send priority makes the ticks run ahead of normal input and render work in the
        ' dispatcher queue.
        Dim timer As New DispatcherTimer(DispatcherPriority.Send)
        ' Subscribe to the Tick event.
        AddHandler timer.Tick, AddressOf onTimer
        ' Set the timer's interval to 120 ms.
        timer.Interval = New TimeSpan(0, 0, 0, 0, 120)
        ' Start the timer.
        timer.Start()

        ' These defaults are set before ReadSettings, so any values loaded from the settings file
        ' replace them.
        mp3Menu.IsChecked = True

        audioFormatCB.SelectedIndex = 0

        ReadSettings()

        ' The splash window stored under this key is closed once loading has finished.
        ' MenuAbout_Click stores its window under the same key.
        Application.Current.Properties("mySplashName").Close()

        ' If it has been more than a week, do another update check.
        If (DateDiff(DateInterval.Day, DateSerial(2000, 1, 1), Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) - lastUpdateCheck > 7) Then
            ' lastUpdateCheck counts days since 1 Jan 2000. If the last check was day 8992, day
            ' 9000 gives 8 and runs a silent check, while day 8999 gives 7 and does not.
            checkVersion(False)
        End If


    End Sub

    Private Sub openFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles openFolder.Click
        Process.Start("explorer.exe", SaveFolderTB.Text)
    End Sub

    Public Function dosfilter(ByVal inputDOS As String) As String
        ' HTML entities are decoded first, so an encoded "&lt;" is also replaced. Characters that
        ' Windows file names reject become spaces, a double quote becomes a single quote, and line
        ' breaks are removed. For example, "A: B/C?" becomes "A  B C ".
        Return Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(HttpUtility.HtmlDecode(inputDOS), ">", " "), "<", " "), ":", " "), """", "'"), "/", " "), "\", " "), "?", " "), "*", " "), "|", " "), vbLf, ""), vbCr, "")
    End Function

    Private Sub removeAllBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles removeAllBt.Click


        stopMp3()


        ' The loop bound is read once. Each pass removes position 1, so every entry except
        ' position 0 is removed.
        For i = 1 To downloadUrlArray.Length - 1
            removeFromDownList(1)
        Next

    End Sub

    Private Sub removeFinishedBt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles removeFinishedBt.Click


        stopMp3()

        For i = 1 To downloadUrlArray.Length - 1
            ' The end above is read once, and every removal shortens the list.
            If i > downloadUrlArray.Length - 1 Then Exit For

            If DownCompleted(i) = True Then

                ' The next entry shifts into position i, and stepping i back makes the loop check
                ' it next.
                removeFromDownList(i)

                ' Only position 0 is left, so there is nothing more to scan.
                If downloadUrlArray.Length = 1 Then Exit For


                i = i - 1

            End If

        Next


    End Sub


    Private Sub addToiTunesCB_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles addToiTunesCB.Checked

        ' Nothing happens when the box and the menu item are both already checked. This test stops
        ' the handler from running again when it sets IsChecked itself.
        If Not (addToiTunesCB.IsChecked AndAlso addToiTunesMenu.IsChecked).GetValueOrDefault() Then
            Try
                Dim myLoading As New iTunesLoading
                myLoading.Show()
                ' Creating the iTunes COM object checks that iTunes is present. If it fails, both
                ' controls are unchecked again.
                Dim test As New iTunesLib.iTunesApp
                addToiTunesCB.IsChecked = True
                addToiTunesMenu.IsChecked = True

                myLoading.Close()
            Catch ex As Exception
                MsgBox("Cannot find iTunes on your computer. Make sure you have the latest version of iTunes installed.")
                addToiTunesCB.IsChecked = False
                addToiTunesMenu.IsChecked = False
            End Try
        End If

    End Sub

    Private Sub addToiTunesCB_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles addToiTunesCB.Unchecked
        addToiTunesCB.IsChecked = False
        addToiTunesMenu.IsChecked = False
    End Sub

    Private Sub addToiTunes(ByVal filename As String)
        Try
            ' A new iTunes object is created for each file. Any failure only shows a message box,
            ' and the download is not affected.
            Dim itunesApp As New iTunesLib.iTunesApp
            itunesApp.LibraryPlaylist.AddFile(filename)
        Catch ex As Exception
            MsgBox("Cannot find iTunes on your computer. Make sure you have the latest version of iTunes installed.")
        End Try

    End Sub

    Private Sub MenuBuy_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuBuy.Click
        Process.Start("http://www.videotool.example/buy.asp?refID=program")
    End Sub

    Private Sub MenuHelp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuHelp.Click
        Process.Start("http://www.videotool.example/help.asp?refID=program")
    End Sub

    Private Sub MenuUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuUpdate.Click
        checkVersion(True)
    End Sub

    Private Sub MenuAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuAbout.Click
        Dim mySplash As New MySplash
        mySplash.versionLb.Content = version
        ' ShowDialog blocks, so the window is stored for Window1_Loaded only after the user closes
        ' it.
        mySplash.ShowDialog()
        Application.Current.Properties("mySplashName") = mySplash
    End Sub


    Private Sub exitMenu_Clicked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles exitMenu.Click
        Close()
    End Sub

    Private Sub unDemonize()


        ' Hides the demo label and the buy menu, and renames the activation menu. It runs after a
        ' successful activation.
        DemoLb.Visibility = Visibility.Hidden
        MenuBuy.Visibility = Visibility.Hidden
        activateMenu.Header = "Change serial"

    End Sub

    Private Sub activateMenu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles activateMenu.Click

        einaiEnergo = GetURL("http://www.videotool.example/cs.asp?s=" & HttpUtility.UrlEncode(Encrypt(Serial, 22)))

        Dim myActivate As New Activate
        myActivate.SerialTB.Text = Serial
        myActivate.ShowDialog()

        einaiEnergo = GetURL("http://www.videotool.example/cs.asp?s=" & HttpUtility.UrlEncode(Encrypt(myActivate.Serial, 22)))
        ' "True" or a positive number activates the copy. Any other text, except "False", counts
        ' as expired because Val gives 0 for it, so "abc" gives the expired message. "False" gives
        ' the wrong-serial message.
        If einaiEnergo = "True" Or Val(einaiEnergo) > 0 Then
            Dim filename As String = "serial.txt"
            ' The relative path puts serial.txt in the process's current directory.
            Dim fileStream As New StreamWriter(filename)
            fileStream.Write(myActivate.Serial)
            fileStream.Close()
            unDemonize()
            Serial = myActivate.Serial
            MsgBox("Congatulations! Your copy is now activated!")

        ElseIf (Val(einaiEnergo) <= 0 And einaiEnergo <> "False") Then
            MsgBox("This serial number has expired.")
        Else
            MsgBox("Wrong serial number.")
        End If

    End Sub


    ''' <summary>
    ''' Performs a blocking GET and returns the whole response body as a string. Closing the
    ''' response also releases its stream.
    ''' </summary>
    Private Function GetURL(ByVal URL) As String

        ' Create...
        Dim req As HttpWebRequest = WebRequest.Create(URL)
        req.Method = "GET"

        ' Get response...
        Dim response As HttpWebResponse = req.GetResponse()

        ' Get reader for response...
        Dim reader As New StreamReader(response.GetResponseStream())

        ' Read...
        Dim myhtml As String = reader.ReadToEnd()

        ' Clean up...
        response.Close()
        Return myhtml

    End Function

    Private Sub LogoImg_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LogoImg.MouseLeftButtonDown
        Process.Start("http://www.videotool.example/index.asp?refID=program")
    End Sub

    Private Sub checkVersion(ByVal showMessage As Boolean)

        Dim s As New System.Net.WebClient
        ' showMessage is passed as the user state, so the completion handler knows whether the
        ' check was started from the menu.
        AddHandler s.DownloadStringCompleted, AddressOf AlertCheckUpdateDownloaded
        Dim sourceFile As New System.Uri("http://www.videotool.example/checkversion.asp?version=" & version)
        s.DownloadStringAsync(sourceFile, showMessage)

        ' The check date is stored as soon as the request starts, so a request that fails still
        ' delays the next automatic check by a week.
        lastUpdateCheck = DateDiff(DateInterval.Day, DateSerial(2000, 1, 1), Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

    End Sub


    Public Sub AlertCheckUpdateDownloaded(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)

        ' Errors and cancellations are ignored without a message, even when the check was started
        ' from the menu.
        If Not e.Cancelled AndAlso e.Error Is Nothing Then


            ' Only the exact reply "Update" offers the download. If the user accepts, the update
            ' page opens and the window closes.
            If e.Result = "Update" Then
                If (MsgBox("A new version of MireVex is available. Would you like to download it now?", MsgBoxStyle.YesNo, "Update MireVex") = MsgBoxResult.Yes) Then
                    Process.Start("http://www.videotool.example/update.asp?version=" & version)
                    Close()
                End If
            ElseIf e.UserState = True Then ' showVersionMessage
                MsgBox("You have the latest version of MireVex (v " & version & ")", , "MireVex")
            End If


        End If


    End Sub


    Public Sub WriteSettings()

        ' Any failure skips the rest of the write without a message. FileMode.Create truncates any
        ' existing file first.
        On Error Resume Next

        Dim filename As String = "settings.txt"
        Dim fileStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim strmWriter As New StreamWriter(fileStream)

        ' The header line must match the exact text that ReadSettings checks for. The other four
        ' lines must stay in the same order that ReadSettings reads them.
        strmWriter.WriteLine("MireVex 1.0")
        strmWriter.WriteLine(SaveFolderTB.Text)
        strmWriter.WriteLine(audioFormatCB.SelectedIndex)
        strmWriter.WriteLine(addToiTunesCB.IsChecked)
        strmWriter.WriteLine(lastUpdateCheck)

        strmWriter.Close()

    End Sub

    Public Sub ReadSettings()
        Dim strmReader As StreamReader = Nothing
        Try

            Dim filename As String = "settings.txt"
            Dim fileStream As New FileStream(filename, FileMode.Open, FileAccess.Read)
            strmReader = New StreamReader(fileStream)
            ' If the header is wrong, Exit Sub still runs the Finally block, so the reader is
            ' closed and the defaults stay in place.
            If strmReader.ReadLine <> "MireVex 1.0" Then

                MsgBox("Wrong settings file. Using defaults.")
                Exit Sub

            End If

            Dim tempdir As String = strmReader.ReadLine
            ' A saved folder is only used if it still exists.
            If IO.Directory.Exists(tempdir) Then
                SaveFolderTB.Text = tempdir
            End If
            ' A line that fails to convert throws. The exception is swallowed, so the fields read
            ' before it are kept and the later ones keep their defaults.
            audioFormatCB.SelectedIndex = CInt(strmReader.ReadLine)
            addToiTunesCB.IsChecked = CBool(strmReader.ReadLine)
            lastUpdateCheck = CInt(strmReader.ReadLine)

            strmReader.Close()

        Catch ex As Exception

        Finally
            If strmReader IsNot Nothing Then strmReader.Close()
        End Try
    End Sub

    Private Sub Window1_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        On Error Resume Next
        ' The loop ends at startIndex + resPerPage, one slot past the current page, and some slots
        ' stay Nothing when a page has fewer rows. On Error Resume Next skips those slots. The 300
        ' px reserve matches the value used when the rows are built.
        For i = startIndex To startIndex + resPerPage
            ResTitle(i).MaxWidth = ResultsStackPanel.ActualWidth - 300
        Next
    End Sub

    Private Sub MenuLike_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuLike.Click
        Process.Start("https://www.facebook.com/MireVex")
    End Sub

    Private Sub MenuTwitter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuTwitter.Click
        Process.Start("http://twitter.com/share?url=http%3A%2F%2Fvideotool.example%2F&text=MireVex+YouTube+Downloader")
    End Sub

    Private Sub MenuGoogle_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuGoogle.Click
        Process.Start("https://plusone.google.com/_/+1/confirm?hl=en&url=http%3A%2F%2Fvideotool.example%2F&title=MireVex+YouTube+Downloader")
    End Sub

End Class

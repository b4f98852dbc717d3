' Writes ID3 tags into an audio file and handles the file work around segmented downloads.
' addID3Tags takes a first artist and title from VideoTitle and lets queryLastFm scrape a track
' page that may refine SongTitle, Album, Artist and AlbumCoverURL. It then writes the tags and a
' cover picture; these fields are state that the scrapers overwrite and the tagger reads.
' DownloadRangeClass fetches one HTTP byte range into a file, JoinFile concatenates numbered part
' files in order, and ConvertSegmentedAudio runs a converter from prog_dir.
Imports System.Runtime.InteropServices
Imports System.IO.Path
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Web


Partial Public Class Window1
    Inherits System.Windows.Window

    Partial Public Class DownloadSegmentedClass


        ''' <summary>
        ''' Fills Artist and SongTitle from VideoTitle when both are empty, lets queryLastFm replace
        ''' them, writes ID3v2.3 text tags plus a front-cover picture, then re-reads the file and
        ''' writes the text tags once more.
        ''' </summary>
        Private Sub addID3Tags(ByVal inFilename As String)

            Dim SaveImageAs As String
            ' Any runtime error, in the scrape, the cover download, the helper program or the tag
            ' library, jumps to the label at the end, so the file may be left without some or all
            ' of its tags.
            On Error GoTo NoID3v1Tag
            ' Example: "Band - Song" splits at the last hyphen into Artist "Band " and SongTitle "
            ' Song", spaces kept; "A-B - C" gives "A-B " and " C". With no hyphen both stay empty.
            If Artist = "" And SongTitle = "" Then
                'Split tokens from video title
                Dim splitPosition As Integer = VideoTitle.LastIndexOf("-")

                'There's a split, so lets set the tags
                If splitPosition <> -1 Then
                    Artist = VideoTitle.Substring(0, splitPosition)
                    SongTitle = VideoTitle.Substring(splitPosition + 1)
                End If
            End If

            ' queryLastFm may overwrite SongTitle, Album, Artist and AlbumCoverURL, so the split
            ' above is only a starting value; VideoTitle becomes the title only if it is still
            ' empty afterwards.
            queryLastFm()
            If SongTitle = "" Then SongTitle = VideoTitle

            ' Read the MP3 information. In addition to calling the 'Read' method here, you could also call the
            ' GetSongInfo method.
            m_UltraID3.Read(inFilename)

            ' This line of code is unnecessary, but it makes sure we're possibly enforcing the limitations
            ' of the ID3v1.x standard (for MP3 files that already have ID3v1.x tags).
            m_UltraID3.ID3v23Tag.Frames.SetTextEncoding(HundredMilesSoftware.UltraID3Lib.TextEncodingTypes.ID3TextEncodingISO88591)


            ' Enable ID3v2.3 here, to update all of the information.
            With m_UltraID3.ID3v23Tag
                ' Set the 'WriteFlag' to 'True', which will force ID3v2.3 to write its information
                ' to the MP3 file.
                .WriteFlag = True

                ' You could add album information here, if you want...
                .Artist = Artist
                .Comments = "www.MireVex.example"
                .Album = Album
                .Title = SongTitle
            End With

            ' The cover is saved beside the audio file with ".jpg" added to its full name, e.g.
            ' song.mp3.jpg, and the helper program then gets that same path as both input and
            ' output.
            If (AlbumCoverURL <> "") Then
                SaveImageAs = inFilename & ".jpg"
                DownloadImage(AlbumCoverURL, SaveImageAs)
                ' From here on AlbumCoverURL names the local cover file, which the picture step
                ' below reads and downloadComplete shows and then deletes.
                AlbumCoverURL = SaveImageAs
                ' The helper is started hidden, without the shell, and waited on, so the picture
                ' step below reads the file only after it has finished.
                Dim psi As New ProcessStartInfo(prog_dir & "mntge.xml")
                psi.WindowStyle = ProcessWindowStyle.Hidden
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                psi.Arguments = " -label " & """" & "www.MireVex.example" & """" & "  """ & SaveImageAs & """" & " -geometry +0+0 -background Gold " & """" & SaveImageAs & """"
                Process.Start(psi).WaitForExit()
            End If

            ' Without a cover URL the bundled default-cdcover.jpg in prog_dir is embedded instead.
            Dim FILE_NAME = "default-cdcover.jpg"
            If AlbumCoverURL = "" Then
                SaveImageAs = prog_dir & FILE_NAME
            Else
                SaveImageAs = AlbumCoverURL
            End If
            ' A Bitmap opened from a path keeps the file open until disposed, which is why bm is
            ' disposed right after Write and again on the error path.
            Dim bm As New Drawing.Bitmap(SaveImageAs)
            Dim frame As New HundredMilesSoftware.UltraID3Lib.ID3PictureFrame(bm, HundredMilesSoftware.UltraID3Lib.PictureTypes.FrontCover, [String].Empty, HundredMilesSoftware.UltraID3Lib.TextEncodingTypes.ID3TextEncodingISO88591)
            m_UltraID3.ID3v23Tag.Frames.Add(frame)

            ' Finally, before exitting, calling the 'Write' method will write the MP3 information to disk.
            m_UltraID3.Write()
            bm.Dispose()

            ' This second pass sets the same text fields and writes again, but adds no picture
            ' frame.
            m_UltraID3.Read(inFilename)

            ' This line of code is unnecessary, but it makes sure we're possibly enforcing the limitations
            ' of the ID3v1.x standard (for MP3 files that already have ID3v1.x tags).
            m_UltraID3.ID3v23Tag.Frames.SetTextEncoding(HundredMilesSoftware.UltraID3Lib.TextEncodingTypes.ID3TextEncodingISO88591)

            With m_UltraID3.ID3v23Tag
                .WriteFlag = True
                .Artist = Artist
                .Comments = "www.MireVex.example"
                .Album = Album
                .Title = SongTitle
            End With

            m_UltraID3.Write()


            'Catch when ID3v1 tag was not found. Exit then from sub.
NoID3v1Tag:
            ' An error before the dispose above would leave the cover file locked.
            If bm IsNot Nothing Then bm.Dispose()

        End Sub

        ''' <summary>
        ''' Any error jumps to noResult. Fields already set by then keep their new values.
        ''' </summary>
        Private Sub queryLastFm()
            On Error GoTo noResult

            Dim client As New System.Net.WebClient()
            ' Example: "Band - Song (Official Video)" becomes "Band+-+Song+(Official+Video)", the
            ' bracket removal leaves "Band+-+Song+", UrlEncode turns each "+" into "%2b", and the
            ' Replace below turns them back into "+".
            Dim searchurl As String = VideoTitle.Trim
            searchurl = searchurl.Replace(" ", "+")

            searchurl = removeTextInside(searchurl, "(", ")")
            searchurl = removeTextInside(searchurl, "[", "]")

            searchurl = System.Web.HttpUtility.UrlEncode(searchurl)

            searchurl = searchurl.Replace("%2b", "+")
            Dim lastfm As String = "http://www.last.fm/search?q=" & searchurl & "&type=track"

            Dim pageStream As System.IO.Stream = client.OpenRead(lastfm)
            Dim sreader As New StreamReader(pageStream)

            Dim buffer As String = sreader.ReadToEnd()

            ' The first link after this marker is taken as the track page. If the marker is
            ' missing, lastfm still holds the search URL, that page is fetched a second time, and
            ' only the default_album check below can change a field.
            Dim startIndex As Integer = buffer.IndexOf("Track results for")

            If startIndex <> -1 Then
                'URL found
                lastfm = "http://www.last.fm" & FindInText(startIndex, buffer, "<a href=""", """").ToString.Trim
            End If


            pageStream = client.OpenRead(lastfm)
            sreader = New StreamReader(pageStream)
            buffer = sreader.ReadToEnd()

            'SONGNAME
            If startIndex <> -1 Then
                ' FindInText starts at position 1, so the first og:title and og:image meta tags of
                ' the page are used.
                SongTitle = FindInText(1, buffer, """og:title"" content=""", """")
            End If

            'Cover Art
            If startIndex <> -1 Then
                AlbumCoverURL = FindInText(1, buffer, """og:image"" content=""", """")
            End If

            ' A cover link containing default_album is cleared, so addID3Tags embeds the bundled
            ' default image.
            If AlbumCoverURL.IndexOf("default_album") <> -1 Then
                AlbumCoverURL = ""
            End If
            'Album

            If startIndex <> -1 Then startIndex = buffer.IndexOf("inAlbum")

            If startIndex <> -1 Then
                Album = FindInText(startIndex, buffer, "itemprop=""name"" content=""", """")
            End If

            If startIndex <> -1 Then startIndex = buffer.IndexOf("byArtist")

            If startIndex <> -1 Then
                Artist = FindInText(startIndex, buffer, "itemprop=""name"" content=""", """")
            End If

            Exit Sub
noResult:

        End Sub

        ''' <summary>
        ''' Removes everything from the first d1 to the last d2, both included. For example
        ''' "a(b)c(d)e" with "(" and ")" gives "ae". If either mark is missing, or the last d2
        ''' comes before the first d1, s comes back unchanged.
        ''' </summary>
        Public Function removeTextInside(ByVal s As String, ByVal d1 As String, ByVal d2 As String) As String
            Dim myResult As String
            Dim f As String = s
            ' InStr and InStrRev are 1-based and return 0 when nothing is found, so If ii is False
            ' only when d1 is absent.
            Dim ii As Long = InStr(s, d1)

            If ii Then
                Dim ij As Long = InStrRev(s, d2)

                If ij > ii Then
                    myResult = Mid(s, ii, (ij - ii) + 1)
                    ' Replace removes every copy of the cut span in f, not just the one located.
                    f = f.Replace(myResult, "")
                End If
            End If

            Return f
        End Function


        ''' <summary>
        ''' Searches MusicBrainz for the track, restricted to the artist when Artist is set, takes
        ''' title, artist, album and release link from the first result, then reads the release page
        ''' for a cover image. Errors end the method quietly and fields already set keep their
        ''' values.
        ''' </summary>
        Private Sub queryMusicBrainz()
            On Error GoTo noResult

            Dim client As New System.Net.WebClient()
            Dim musicbrainz As String = "http://musicbrainz.org/search/textsearch.html?query="
            If Artist <> "" Then
                musicbrainz &= SongTitle.Replace(" ", "+")
                musicbrainz &= "+AND+artist%3A" & Artist & "&adv=on"
            Else
                musicbrainz &= VideoTitle.Replace(" ", "+")
            End If

            musicbrainz &= "&type=track&limit=1&handlearguments=1"
            Dim pageStream As System.IO.Stream = client.OpenRead(musicbrainz)
            Dim sreader As New StreamReader(pageStream)

            Dim buffer As String = sreader.ReadToEnd()

            'SONGNAME
            Dim startIndex As Integer = buffer.IndexOf("searchresultseven")
            ' Each search starts from the previous match, so the artist and release links are the
            ' ones after the first track link.
            If startIndex <> -1 Then startIndex = buffer.IndexOf("href=""/track/", startIndex)

            If startIndex <> -1 Then
                SongTitle = System.Web.HttpUtility.HtmlDecode(FindInText(startIndex, buffer, ">", "</").ToString.Trim)
            End If

            'ARTIST
            If startIndex <> -1 Then startIndex = buffer.IndexOf("href=""/artist/", startIndex)

            If startIndex <> -1 Then
                Artist = System.Web.HttpUtility.HtmlDecode(FindInText(startIndex, buffer, ">", "</").ToString.Trim)
            End If


            'ALBUM URL
            If startIndex <> -1 Then startIndex = buffer.IndexOf("href=""/release/", startIndex)

            If startIndex <> -1 Then
                ' Starting 15 characters back puts the search before the /release/ text inside the
                ' href just found; the id up to the closing quote is appended to the release URL.
                musicbrainz = "http://musicbrainz.org/release/" & FindInText(startIndex - 15, buffer, "/release/", """").ToString.Trim
            End If

            'Album
            If startIndex <> -1 Then
                Album = System.Web.HttpUtility.HtmlDecode(FindInText(startIndex, buffer, ">", "</").ToString.Trim)
            End If

            'Cover
            pageStream = client.OpenRead(musicbrainz)
            sreader = New StreamReader(pageStream)
            buffer = sreader.ReadToEnd()

            ' When no release link was found, musicbrainz still held the search URL, so the page
            ' read above is the search page again; the cover is the src of the first asin image.
            startIndex = buffer.IndexOf("<img class=""asin""")
            If startIndex <> -1 Then
                AlbumCoverURL = FindInText(startIndex, buffer, "src=""", """").ToString.Trim
            End If
            Exit Sub
noResult:


        End Sub


        ''' <summary>
        ''' Errors are not caught here. They reach the caller's handler, after the response and the
        ''' image are released.
        ''' </summary>
        Private Sub DownloadImage(ByVal URL As String, ByVal SaveAs As String)

            Dim myWebRequest As System.Net.WebRequest
            Dim myWebResponse As System.Net.WebResponse

            Dim myImageFromUrl As System.Drawing.Image

            Dim ResponseStream As System.IO.Stream


            myWebRequest = System.Net.WebRequest.Create(URL)

            myWebResponse = myWebRequest.GetResponse()
            Try
                ResponseStream = myWebResponse.GetResponseStream()

                ' Save with only a path keeps the decoded image's own format; the .jpg ending of
                ' SaveAs does not convert it.
                myImageFromUrl = System.Drawing.Image.FromStream(ResponseStream)

                myImageFromUrl.Save(SaveAs)
                ResponseStream.Flush()
                ResponseStream.Close()
            Finally
                myWebResponse.Close()
                If myImageFromUrl IsNot Nothing Then myImageFromUrl.Dispose()
            End Try

        End Sub


        ''' <summary>
        ''' Returns the text between the first Pattern1 at or after the 1-based position start and
        ''' the next Pattern2. Example: start 1, "a&lt;b&gt;c", "&lt;", "&gt;": Pattern1 at 2,
        ''' startPos 3, Pattern2 at 4, result "b". If Pattern2 is not found after startPos, the
        ''' whole text comes back.
        ''' </summary>
        Private Function FindInText(ByVal start, ByVal text, ByVal Pattern1, ByVal Pattern2)
            Dim startPos As Integer = InStr(start, text, Pattern1) + Len(Pattern1)
            Dim ii As Integer = InStr(startPos, text, Pattern2)
            If ii >= startPos Then
                Return Mid(text, startPos, ii - startPos)
            End If
            Return text
        End Function


        ''' <summary>
        ''' Chooses encoder options from the target extension, runs the converter in prog_dir hidden
        ''' and blocks until it exits; extensions not listed get no extra options.
        ''' </summary>
        Private Sub ConvertSegmentedAudio(ByVal inFilename As String, ByVal ToFilename As String, ByVal ext As String)

            Dim param As String = "-ab 192k"
            Select Case ext
                Case ".mp3"
                    param = "-vn -ab 192k"
                Case ".m4a"
                    param = "-vn -acodec aac -strict experimental -ab 192k"
                Case ".aac"
                    param = "-vn -acodec aac -strict experimental -ab 192k"
                Case ".wma"
                    param = "-vn -acodec wmav2 -ab 192k"
                Case ".wav"
                    param = "-vn "
                Case ".mpeg"
                    param = "-vcodec mpeg2video "
                Case Else
                    param = ""
            End Select

            Dim psi As New ProcessStartInfo(prog_dir & "cnlayout.xml")
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            ' Example for ".mp3": -i "in.webm" -y -qscale 5 -vn -ab 192k "out.mp3", with both
            ' paths quoted so spaces survive.
            psi.Arguments = "-i " & """" & inFilename & """" & " -y -qscale 5 " & param & " " & """" & ToFilename & """"


            Dim exe As Process = Process.Start(psi)
            exe.WaitForExit()
            exe.Close()

            Return


        End Sub

        ''' <summary>
        ''' A HEAD request returns only headers; the result is the Content-Length, which
        ''' HttpWebResponse reports as -1 when the server sends none. Request errors reach the
        ''' caller.
        ''' </summary>
        Function GetFileSize(ByVal URL As String) As Long
            Dim fsize As Long
            Dim WebReq As Net.HttpWebRequest = Net.HttpWebRequest.Create(URL)
            Dim WebResp As Net.HttpWebResponse

            WebReq.Method = "HEAD"
            WebReq.UserAgent = "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1; Trident/4.0; GTB6.6; SLCC2; .NET CLR 2.0.50727; .NET CLR 3.5.30729; .NET CLR 3.0.30729; Media Center PC 6.0; .NET4.0C; .NET4.0E; .NET CLR 1.1.4322; FDM)"
            WebReq.Accept = "image/jpeg, application/x-ms-application, image/gif, application/xaml+xml, image/pjpeg, application/x-ms-xbap, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, */*"

            WebResp = WebReq.GetResponse()

            fsize = WebResp.ContentLength()
            WebResp.Close()

            Return fsize
        End Function
        ''' <summary>
        ''' Shifts each character code by Shift and wraps once within printable ASCII 32 to 126.
        ''' Example: "~" (126) with Shift 1 gives 127, wrapped to (32 + 1) - 1 = 32, a space; "A"
        ''' (65) with Shift -1 gives "@".
        ''' </summary>
        Function Encrypt(ByVal Text As String, ByVal Shift As Integer) As String
            Dim I
            Dim c
            Dim s As String = ""
            Dim ohigh As Integer
            Dim olow As Integer

            ohigh = 126 : olow = 32
            For I = 1 To Len(Text)
                c = Asc(Mid(Text, I, 1))
                c = c + Shift
                If (c > ohigh) Then c = (olow + ((c) - ohigh)) - 1
                If (c < olow) Then c = (ohigh + ((c) - olow)) + 1

                s = s & Chr(c)
            Next I
            Return s
        End Function
        
        ''' <summary>
        ''' With numparts 3 the parts are filename.part-0.dat to filename.part-2.dat in data_dir,
        ''' joined in that order into data_dir &amp; filename. They are deleted only after
        ''' CombineFiles returns, so a failed join leaves them on disk.
        ''' </summary>
        Public Sub JoinFile(filename As String, numparts As Integer)
            Dim MyList As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
            Dim i

            For i = 0 To numparts - 1 Step 1
                MyList.Add(data_dir & filename & ".part-" & i & ".dat")
            Next

            CombineFiles(MyList, data_dir & filename)

            For i = 0 To numparts - 1 Step 1
                System.IO.File.Delete(data_dir & filename & ".part-" & i & ".dat")
            Next
        End Sub

        ''' <summary>
        ''' FileMode.Create replaces any existing target. Each source is read whole into memory and
        ''' written at once, so memory use grows with the largest part.
        ''' </summary>
        Public Sub CombineFiles(sourceFileList As List(Of String), targetFile As String)
            Using fsTarget = New FileStream(targetFile, FileMode.Create)
                Using bw = New BinaryWriter(fsTarget)
                    For Each sourceFile In sourceFileList

                        Using fsSource = New FileStream(sourceFile, FileMode.Open)
                            Using br = New BinaryReader(fsSource)
                                bw.Write(br.ReadBytes(fsSource.Length))
                            End Using
                        End Using
                    Next
                End Using
            End Using

        End Sub


    End Class


    ''' <summary>
    ''' One HTTP byte-range download: the caller sets URL, StartByte, EndByte and SaveAs, then can
    ''' poll BytesRead and isRunning while DownloadRange runs; setting Success to False from outside
    ''' ends the read loop after the current chunk.
    ''' </summary>
    Public Class DownloadRangeClass


        Public BytesRead = 0
        Public URL
        Public isRunning = True
        Public StartByte As Integer
        Public EndByte As Integer
        Public SaveAs
        Public Success = True
        Public prog_dir = System.AppDomain.CurrentDomain.BaseDirectory


        Public Function DownloadRange() As Boolean
            Dim myStream As Stream
            Dim myResponse As Net.HttpWebResponse
            Dim fs As FileStream

            Try
                Dim myRequest As Net.HttpWebRequest = Net.HttpWebRequest.Create(URL)
                Dim buffer() As Byte
                Dim numBytes As Integer

                Dim bufferout As New MemoryStream 'bereikt de bytes in 4kb chunks uit bestand

                myRequest.UserAgent = "Mozilla/4.0 (compatible; MSIE 8.0; Windows NT 6.1; Trident/4.0; GTB6.6; SLCC2; .NET CLR 2.0.50727; .NET CLR 3.5.30729; .NET CLR 3.0.30729; Media Center PC 6.0; .NET4.0C; .NET4.0E; .NET CLR 1.1.4322; FDM)"
                myRequest.Accept = "image/jpeg, application/x-ms-application, image/gif, application/xaml+xml, image/pjpeg, application/x-ms-xbap, application/vnd.ms-excel, application/vnd.ms-powerpoint, application/msword, */*"
                ' Both bounds are inclusive, so StartByte 0 and EndByte 4095 ask for 4096 bytes.
                myRequest.AddRange(StartByte, EndByte)
                myResponse = myRequest.GetResponse()
                myStream = myResponse.GetResponseStream

                ReDim buffer(0 To 4096) '4kb buffer

                fs = IO.File.OpenWrite(SaveAs)

                Me.Success = True

                ' The whole range is gathered in memory and written to SaveAs in one call after
                ' the loop, so BytesRead counts bytes received, not bytes on disk.
                Do
                    numBytes = myStream.Read(buffer, 0, 4096)
                    If numBytes > 0 Then
                        bufferout.Write(buffer, 0, numBytes)
                        BytesRead += numBytes
                    End If
                Loop While numBytes > 0 And Me.Success = True

                fs.Write(bufferout.ToArray, 0, bufferout.Position)
                fs.Close()

            Catch ex As Exception
                ' The Finally block still runs after this Return, closing whatever was opened.
                Me.Success = False
                Me.isRunning = False

                Return False
            Finally
                If Not IsNothing(fs) Then
                    fs.Close()
                End If
                If Not IsNothing(myStream) Then
                    myStream.Close()
                End If
                If Not IsNothing(myResponse) Then
                    myResponse.Close()
                End If
                If IsNothing(myResponse) Then Me.Success = False
            End Try


            ' isRunning ends False on both the success and the failure path, so a poller can wait
            ' on it.
            Me.Success = True
            Me.isRunning = False

            Return True
        End Function
       
    End Class

End Class

Imports System.IO

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup

Imports System.Web
Imports System.Net
Imports System.IO.Compression
Imports System.Security.Cryptography

Imports System.Threading
Imports System.Runtime.InteropServices

Imports HundredMilesSoftware.UltraID3Lib




Partial Public Class Window1
    Inherits System.Windows.Window

#Region "Download Class Segmented"


    'DOWNLOADSEGMENTED CLASS
    'USED BY DOWNLOAD ITEMS
    Public Class DownloadSegmentedClass

        'OBJECT VARIABLES
        'Object voi: Serial, Percent, isComplete, isDownloading
        Public Serial = ""
        Public Percent = 0
        Public isComplete = False
        Public isDownloading = False

        'STRING VARIABLES
        Public pageURL As String
        Public URL As String
        Public SaveAs As String

        'STRING VARIABLES FOR ID3 TAGS
        Public Artist As String
        Public SongTitle As String
        Public VideoTitle As String
        Public Album As String
        Public AlbumCoverURL As String

        'BOOLEAN VARIABLE
        Public Success = True

        'DOWNLOADSEGMENTED VARIABLES
        Public VideoCode As String
        Public audioFormat As String
        Public State As String
        Public NeedConvert As Boolean

        'ADD ID3 TAGS VARIABLES
        Public prog_dir = AppDomain.CurrentDomain.BaseDirectory
        ''' <summary>
        ''' The trailing backslash lets file names be joined directly onto data_dir.
        ''' </summary>
        Public data_dir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MireVex\"
        Public m_UltraID3 As New UltraID3

        'INIT FUNCTION
        Public Sub init()
            Percent = 0
            isComplete = False
            Success = True
            isDownloading = False
            NeedConvert = True

            pageURL = ""
            URL = ""
            SaveAs = ""
            Artist = ""
            SongTitle = ""
            VideoTitle = ""
            Album = ""
            AlbumCoverURL = ""

            VideoCode = ""
            State = ""
        End Sub

        'REQUESTURL FUNCTION
        'RETURN HIGH QUALITY VIDEO LINK FROM THE SERVER
        'ENCRYPT SERIAL & VIDEOCODE
        'POST VIDEOCODE TO THE SERVER AND GET THE RESPONSE LINK
        'RESPONSE FORMAT: VideoLink followed by one isSegmented character ("Y" when segmented)
        '*INPUT: VideoCode and Serial Number
        '*OUTPUT: isSegmented & URL
        Public Function requestURL(ByVal VideoCode, ByVal Serial) As String


            VideoCode = Encrypt(VideoCode, -20)
            VideoCode = "data=" & HttpUtility.UrlEncode(VideoCode)

            Dim myRequest As HttpWebRequest = WebRequest.Create("http://www.media-service.example/getData.asp?s=" & HttpUtility.UrlEncode(Encrypt(Serial, 33)))
            myRequest.Method = "POST"
            ' ContentLength counts characters. It equals the byte count only because the
            ' URL-encoded body is plain ASCII, and the StreamWriter writes UTF-8 without a byte
            ' order mark.
            myRequest.ContentLength = VideoCode.Length
            myRequest.ContentType = "application/x-www-form-urlencoded"

            Dim sw As New StreamWriter(myRequest.GetRequestStream())
            sw.Write(VideoCode)
            ' The request stream must be closed before GetResponse so the body is complete when it
            ' is sent.
            sw.Close()

            Dim myResponse As HttpWebResponse = CType(myRequest.GetResponse(), HttpWebResponse)
            Dim sr As StreamReader = New StreamReader(myResponse.GetResponseStream())
            Dim responseValue As String = sr.ReadToEnd()
            myResponse.Close()

            Return responseValue
        End Function

        'DOWNLOAD SEGMENTED FUNCTION
        'RETURN THE RESULT OF WHETHER THE DOWNLOAD PROCESS IS SUCCESSFUL
        '*INPUT: pageURL, audioFormat
        '*OUTPUT: Audio file in Data folder
        Public Function DownloadSegmented() As Boolean

            Try
                Percent = 0
                isComplete = False
                isDownloading = True

                Dim LAST_THREAD = 4

                'STEP 1. GET HIGH QUALITY VIDEO LINK USING MQBACKGROUND

                If isUrlYoutube2(pageURL) Then
                    VideoCode = runExe2(pageURL, "-g -f " & VideoCode)
                Else
                    VideoCode = runExe2(pageURL, "-g")
                End If

                'STEP 2. REQUEST URL AND GET URL FROM THE SERVER VIA REQUESTURL FUNCTION
                Dim responseValue As String = requestURL(VideoCode, Serial)
                ' The server reply is the link with one flag character appended, so the last
                ' character is cut off here and read on the next line. An empty reply gives Mid a
                ' negative length, which throws and lands in the Catch below.
                URL = Mid(responseValue, 1, Len(responseValue) - 1)
                Dim isSegmented As Boolean = Mid(responseValue, Len(responseValue), 1) = "Y"

                'STEP 3. INIT THREADS
                Dim FileSize As Long = GetFileSize(URL)
                ' For a segmented link, only the first quarter of the bytes is fetched. For
                ' example, FileSize 1000 becomes 250, and the parts and Percent are then based on
                ' 250.
                Dim HALF_FILE As Double = Int(FileSize / 4)
                If (isSegmented And (FileSize > HALF_FILE)) Then
                    FileSize = HALF_FILE
                End If


                ' Five parts, because the loop runs 0 To LAST_THREAD inclusive. For FileSize
                ' 1003, PartSize is 201, giving ranges 0-200, 201-401, 402-602, 603-803 and
                ' 804-1002.
                Dim PartSize As Integer = Math.Ceiling(FileSize / numsegments)
                If FileSize < numsegments Then
                    MessageBox.Show("File error or file too small.")
                    Return False
                End If

                ' Arrays declared with LAST_THREAD as the upper bound hold indexes 0 to 4, so
                ' five ranges. The numsegments passed to JoinFile must match this count.
                Dim dr(LAST_THREAD) As DownloadRangeClass
                Dim dt(LAST_THREAD) As Thread

                Dim sb As Integer = 0
                For i As Integer = 0 To LAST_THREAD
                    dr(i) = New DownloadRangeClass
                    dt(i) = New Thread(AddressOf dr(i).DownloadRange)
                    dr(i).URL = URL
                    dr(i).StartByte = sb
                    dr(i).EndByte = sb + PartSize - 1
                    If i = LAST_THREAD Then
                        ' The last part always ends at FileSize - 1, so the rounding up in
                        ' PartSize never asks for bytes past the end of the file.
                        dr(i).EndByte = FileSize - 1
                    End If
                    sb = sb + PartSize
                    dr(i).SaveAs = (SaveAs & ".part-" & i & ".dat")
                    ' Start must stay after the fields are set, because Download reads URL,
                    ' StartByte, EndByte and SaveAs once the thread runs.
                    dt(i).Start()
                Next

                'STEP 4. GET PERCENT, CHECK THREAD STATE & GET SUCCESS
                Dim Complete As Boolean = False
                Do
                    Complete = True
                    Dim BytesRead As Double = 0
                    For i As Integer = 0 To LAST_THREAD
                        If dr(i).isRunning Then
                            Complete = False
                        End If
                        BytesRead = BytesRead + dr(i).BytesRead
                        If (dr(i).Success = False) Then
                            Success = False
                        End If
                    Next

                    ' FileSize is at least 5 here, so the division is safe. For example, 500 bytes
                    ' read of 1000 gives 50.
                    Percent = Int(100 * BytesRead / FileSize)
                    Thread.Sleep(100)
                Loop Until Complete Or (Success = False)

                'STEP 5. JOIN FILE
                If Success Then
                    JoinFile(SaveAs, numsegments)
                    downloadSegmentedComplete()
                    isComplete = True
                Else
                    For i As Integer = 0 To LAST_THREAD
                        dr(i).Success = False
                    Next
                    Percent = 0
                End If

                isDownloading = False
                ' A failed part still returns True, so callers must read Success for the outcome.
                ' Only an exception makes the function return False, by falling out of the Catch.
                Return True
            Catch ex As Exception
                MsgBox(ERROR_CONNECTION_MSG, MsgBoxStyle.Critical, "Network Error")
            End Try
        End Function


        'runExe2 FUNCTION
        'RETURN LINK OF USEFUL VIDEO USING MQBACKGROUND AND RUNNING FUNCTION
        Public Function runExe2(pageUrl As String, arg As String) As String

            Dim runMQ As New Process()

            ' The playlist parameter is removed up to the next "&" or the end of the URL, and its
            ' separators stay. For example, "watch?v=abc&list=XYZ&t=5" becomes "watch?v=abc&&t=5".
            Dim startIndex As Integer = pageUrl.IndexOf("list=")
            If startIndex <> -1 Then
                Dim endIndex As Integer = pageUrl.IndexOf("&", startIndex)
                If endIndex = -1 Then endIndex = pageUrl.Length
                pageUrl = pageUrl.Remove(startIndex, (endIndex - startIndex))
            End If

            runMQ.StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory & "mqbackground.xml"
            runMQ.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            runMQ.StartInfo.UseShellExecute = False
            runMQ.StartInfo.RedirectStandardOutput = True
            runMQ.StartInfo.RedirectStandardError = False
            runMQ.StartInfo.CreateNoWindow = True
            runMQ.StartInfo.Arguments = (arg & " " & QuoteArgument(pageUrl))
            runMQ.Start()
            ' Standard output is read to the end before WaitForExit. Otherwise a full pipe buffer
            ' would block the child process and this thread together. Only the first line is used,
            ' and Trim removes a trailing carriage return.
            Dim results() As String = runMQ.StandardOutput.ReadToEnd().Split(CType(vbLf, Char))
            runMQ.WaitForExit()
            runMQ.Close()

            Return results(0).Trim

        End Function

        'QUOTEARGUMENT FUNCTION
        'RETURN VALUE AS ONE QUOTED COMMAND LINE ARGUMENT
        Private Shared Function QuoteArgument(ByVal value As String) As String
            ' Quoting follows the Windows command line rules. Backslashes are doubled only when
            ' they come before a quote or the closing quote. For example, a\"b becomes "a\\\"b",
            ' and C:\dir\ becomes "C:\dir\\".
            Dim sb As New System.Text.StringBuilder("""")
            Dim backslashes As Integer = 0
            For Each c As Char In value
                If c = "\"c Then
                    backslashes += 1
                ElseIf c = """"c Then
                    sb.Append("\"c, backslashes * 2 + 1)
                    sb.Append(c)
                    backslashes = 0
                Else
                    sb.Append("\"c, backslashes)
                    sb.Append(c)
                    backslashes = 0
                End If
            Next
            sb.Append("\"c, backslashes * 2)
            sb.Append(""""c)
            Return sb.ToString()
        End Function

        'ISURLYOUTUBE2 FUNCTION
        Private Function isUrlYoutube2(ByVal url As String) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(url, "(?i)^https?://(www\.)?youtube\.com/watch\?v=")
        End Function


        'DOWNLOADSEGMENTEDCOMPLETE FUNCTION
        'CONVERT FILE AND ADD ID3 TAGS WHEN DOWNLOAD PROCESS IS COMPLETE
        '*INPUT: video file in Data folder
        '*OUTPUT: audio file in Data folder
        Public Sub downloadSegmentedComplete()

            State = "Converting"

            If NeedConvert = True Then
                ' audioFormat includes its leading dot, for example ".mp3", so the output is the
                ' downloaded name with that extension appended. The source file is deleted only
                ' after ConvertSegmentedAudio returns.
                ConvertSegmentedAudio(data_dir & SaveAs, data_dir & SaveAs & audioFormat, audioFormat)

                My.Computer.FileSystem.DeleteFile(data_dir & SaveAs)
            Else
                ' RenameFile takes only the new file name, not a path, so data_dir is left off the
                ' second argument.
                My.Computer.FileSystem.RenameFile(data_dir & SaveAs, SaveAs & audioFormat)
            End If

            State = "Add ID3 Tags"

            ' Tags are written only for an exact lowercase ".mp3" match.
            If audioFormat = ".mp3" Then
                addID3Tags(data_dir & SaveAs & audioFormat)
            End If

            State = "OK!"
        End Sub


    End Class

#End Region

End Class

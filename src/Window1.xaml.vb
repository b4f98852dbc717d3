' This window's code-behind keeps its search-result and download rows as parallel control arrays,
' offers a character-shift Encrypt, and begins fetching a video page. downloadVideo starts an
' asynchronous read of a page and packs the URL, download slot and preview flag into a state array
' for OpenReadCallback. readVideoPage parses the returned HTML for the title, artist and stream
' format tags. It picks a format automatically for audio targets or through a SelectVideo dialog,
' then passes the choice to DownloadThread. Both methods rely on shared state: the MyDownload
' slots, downloadUrlArray and the Down* row arrays, whose positions must line up.
Imports System.Timers
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Text.RegularExpressions         'imports the regex class
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports HundredMilesSoftware.UltraID3Lib
Imports System.Text.RegularExpressions.Regex
Imports Un4seen.Bass
Imports Un4seen.Bass.AddOn.Tags
Imports System.ComponentModel
Partial Public Class Window1
    Inherits System.Windows.Window

    ''' <summary>
    ''' Shared message text for connection failures, public and constant so callers outside this
    ''' class can show the same wording.
    ''' </summary>
    Public Const ERROR_CONNECTION_MSG As String = "Cannot connect to the Internet or the server is not available at the moment. Please check your internet connection or try again later."
    ''' <summary>
    ''' Shifts each character's code by Shift and wraps within printable ASCII, 32 (space) to 126
    ''' (~), so "~" shifted by 1 becomes 127, then 32 + (127 - 126) - 1 = 32, a space.
    ''' </summary>
    Public Function Encrypt(ByVal Text As String, ByVal Shift As Integer) As String
        ' i and n are Object, so the arithmetic below is late bound; the result starts empty, so
        ' an empty Text returns "".
        Dim i, n As Object : Encrypt = ""
        Dim chMax As Integer = Asc("~") 'topThreshold character
        Dim chMin As Integer = Asc(" ") 'bottomThreshold character
        ' Mid is 1-based, so n runs from 1 to the length rather than from 0.
        For n = 1 To Len(Text)
            i = Asc(Mid(Text, n, 1))
            'Apply the encrypt key For the character:
            i = i + Shift
            '
            'If at the end of the character set, circle back to the beginning:
            If i > chMax Then i = chMin + (i - chMax) - 1
            '
            'IF at beginning of the character-set wrap to the end
            If i < chMin Then i = chMax + (i - chMin) + 1
            '
            'Build the encrypted text
            Encrypt = Encrypt & Chr(i)
            '
            'Get the next character for encryption
        Next n
        Encrypt = Encrypt 'Send back our final encrypted string
    End Function

    Public Serial = ""
    Public Const numdownloads As Integer = 3
    Public Shared einaiEnergo = False
    Public Const numsegments As Integer = 5
    ''' <summary>
    ''' The upper bound is 3, so there are four slots (0 to 3); readVideoPage uses freeSlot to index
    ''' this array.
    ''' </summary>
    Private MyDownload(3) As DownloadSegmentedClass
    Public frame = 0
    Public Const version As String = "4.5"
    Private lastUpdateCheck = 0
    Private Http
    ''' <summary>
    ''' Base folder of the running application, used below to locate the default cover image on
    ''' disk.
    ''' </summary>
    Private AppPath = AppDomain.CurrentDomain.BaseDirectory
    Private chan As Integer
    ''' <summary>
    ''' Pack URIs that address image resources compiled into the application's assembly.
    ''' </summary>
    Private ratingUri = New Uri("pack://application:,,,/MireVex;component/Images/rating.png")
    Private rating_ghostUri = New Uri("pack://application:,,,/MireVex;component/Images/rating_ghost.png")
    Private previewUri = New Uri("pack://application:,,,/MireVex;component/Images/preview.png")
    Private stopUri = New Uri("pack://application:,,,/MireVex;component/Images/stop.png")
    Private loadingUri = New Uri("pack://application:,,,/MireVex;component/Images/loading.png")
    Private convertingUri = New Uri("pack://application:,,,/MireVex;component/Images/stripe.png")
    Private ID3Uri = New Uri("pack://application:,,,/MireVex;component/Images/stripe2.png")
    Private defaultCoverUri = New Uri(AppPath & "default-cdcover.jpg")
    Private downloadUrlQueue As New List(Of String)()
    ''' <summary>
    ''' readVideoPage finds a download row with Array.LastIndexOf on this array, so its positions
    ''' must match DownFilename and DownPath.
    ''' </summary>
    Private downloadUrlArray As String()
    Private startIndex As Integer
    Private previewURL As String
    Private m_UltraID3 As New UltraID3()
    Private m_PictureFrames As ID3FrameCollection
    ''' <summary>
    ''' Per-result-row controls, all indexed by the same row number; readVideoPage takes non-YouTube
    ''' titles from ResTitle(0).
    ''' </summary>
    Private ResTitle As Label() : Private ResThumbnail As Image() : Private ResDownloadBt As Button() : Private ResPreviewBt As Button() : Private ResID As Label() : Private ResDuration As Label() : Private ResRating As Border() : Private ResRatingImg As Image() : Private ResGrid As Grid() : Private ResLine As Rectangle() : Private ResProgress As ProgressBar() : Private ResURL As String()
    ''' <summary>
    ''' Per-download-row state, indexed like downloadUrlArray.
    ''' </summary>
    Private DownFilename As TextBox() : Private DownPath As String() : Private DownCompleted As Boolean()
    Private DownTitle As TextBox() : Private DownArtist As TextBox() : Private DownAlbum As TextBox() : Private DownAlbumCover As Image() : Private DownGrid As Grid() : Private DownRemoveBt As Button() : Private DownPlayBt As Button()
    Private playMp3Id As Integer : Private myPreviewWin As New Preview

    ''' <summary>
    ''' Fields for named XAML elements; WithEvents lets Handles clauses bind to their events.
    ''' </summary>
    Friend WithEvents BottomBorder As System.Windows.Controls.Border
    Friend WithEvents TopBorder As System.Windows.Controls.Border
    Friend WithEvents Image1 As System.Windows.Controls.Image
    Friend WithEvents SearchLb As System.Windows.Controls.Label
    Friend WithEvents SearchBoxBorder As System.Windows.Controls.Border
    Friend WithEvents Grid1 As System.Windows.Controls.Grid
    Friend WithEvents ResultsBorder As System.Windows.Controls.Border
    Friend WithEvents DownloadsBorder As System.Windows.Controls.Border
    Friend WithEvents ScrollViewer1 As System.Windows.Controls.ScrollViewer
    Friend WithEvents Grid2 As System.Windows.Controls.Grid
    Friend WithEvents Label3 As System.Windows.Controls.Label
    Friend WithEvents Label2 As System.Windows.Controls.Label
    Friend WithEvents Label4 As System.Windows.Controls.Label
    Friend WithEvents Label5 As System.Windows.Controls.Label
    Friend WithEvents GridSplitter1 As System.Windows.Controls.GridSplitter
    Friend WithEvents removeFinishedImage As System.Windows.Controls.Image
    Friend WithEvents removeFinishedLb As System.Windows.Controls.Label
    Friend WithEvents removeAllImage As System.Windows.Controls.Image
    Friend WithEvents removeAllLb As System.Windows.Controls.Label
    Friend WithEvents Label7 As System.Windows.Controls.Label
    Friend WithEvents Label8 As System.Windows.Controls.Label
    Friend WithEvents orderbyCB As System.Windows.Controls.ComboBox
    Friend WithEvents relevance As System.Windows.Controls.ComboBoxItem
    Friend WithEvents published As System.Windows.Controls.ComboBoxItem
    Friend WithEvents viewCount As System.Windows.Controls.ComboBoxItem
    Friend WithEvents rating As System.Windows.Controls.ComboBoxItem
    Friend WithEvents strictSearch As System.Windows.Controls.CheckBox
    Friend WithEvents changeSaveFolderImage As System.Windows.Controls.Image
    Friend WithEvents changeSaveFolderLb As System.Windows.Controls.Label
    Friend WithEvents Label1 As System.Windows.Controls.Label
    Friend WithEvents Label9 As System.Windows.Controls.Label
    Friend WithEvents Label6 As System.Windows.Controls.Label
    Friend WithEvents openFolderImage As System.Windows.Controls.Image
    Friend WithEvents openFolderLb As System.Windows.Controls.Label
    Friend WithEvents TopShadow As System.Windows.Controls.Image
    Friend WithEvents Menu1 As System.Windows.Controls.Menu
    Friend WithEvents MenuItem1 As System.Windows.Controls.MenuItem
    Friend WithEvents audioFormatMainMenu As System.Windows.Controls.MenuItem

    Sub New()
        ' Registration runs first, before InitializeComponent builds the XAML tree.
        BassNet.Registration("user@example.com", "YOUR_BASS_NET_REGISTRATION_KEY")
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Starts fetching the page without blocking. The result arrives later in OpenReadCallback.
    ''' </summary>
    Private Sub downloadVideo(ByVal url As String, ByVal freeSlot As Integer, ByVal Preview As Boolean)
        ' A new WebClient for each request keeps each call's handler and state separate.
        Dim client As New WebClient()
        Dim u As New Uri(url)
        ' The handler is attached before OpenReadAsync starts, so the completion cannot be missed.
        AddHandler client.OpenReadCompleted, AddressOf OpenReadCallback
        ' OpenReadAsync hands this array back as the user state of OpenReadCompleted, so
        ' OpenReadCallback relies on this order: url, slot, preview flag.
        Dim state As Object() = New Object(3) {}
        state(0) = url
        state(1) = freeSlot
        state(2) = Preview
        ' Returns at once; the page is read in the background.
        client.OpenReadAsync(u, state)
    End Sub

    Private Sub readVideoPage(ByVal html As String, ByVal url As String, ByVal freeSlot As Integer, ByVal Preview As Boolean)
        Dim Title As String = ""
        Dim artist As String = ""
        Dim TitleOnly As String = ""
        Dim YoutubeVideo As String
        Dim s As Object
        ' YouTube pages are parsed for metadata and format tags; any other URL is used directly as
        ' the source.
        If isUrlYoutube(url) Then
            Dim start As Integer = 1
            Dim i As Integer, ii As Integer
            ' Takes the og:title meta content and passes it through dosfilter before using it.
            Title = FindInText(start, html, "og:title"" content=""", """")
            Title = dosfilter(Title)
            ' The stream map is a comma-separated list of entries; only each entry's itag is used
            ' below.
            YoutubeVideo = FindInText(start, html, "url_encoded_fmt_stream_map"": """, """")
            ii = html.IndexOf("watch-extra-info-left")
            ' Artist and title are read only when the marker exists; otherwise both stay "".
            If ii <> -1 Then
                artist = FindInText(ii, html, "<strong>", "</strong>").ToString.Trim
                TitleOnly = FindInText(ii, html, "</a> - ", "</span>").ToString.Trim
            End If


            ' formats has one row per token, with column 0 holding the itag.
            Dim token() As Object = YoutubeVideo.Split(",")
            Dim formats(UBound(token), 1)
            i = 0
            YoutubeVideo = ""
            For x As Integer = 0 To UBound(token)
                Dim itag As String = ""
                Dim s0 As String = ""
                token(x) += "\u0026"
                itag = FindInText(1, token(x).ToString, "itag=", "\u0026")
                s0 = ""
                formats(i, 0) = itag
                formats(i, 1) = s0
                YoutubeVideo += formats(i, 0) & "|" & formats(i, 1) & ","
                i += 1
            Next
            ' Split on an empty map still gives one token, so the string holds at least "|," and
            ' dropping the last character is safe.
            YoutubeVideo = Mid(YoutubeVideo, 1, Len(YoutubeVideo) - 1)

            ' Audio targets get a format chosen automatically; any other target, including
            ' ".AsIs", asks the user.
            Select Case MyDownload(freeSlot).audioFormat
                Case ".mp3", ".wma", ".m4a", ".aac", ".wav"
                    s = FindOptimumVideoFormat(formats)
                Case Else

                    Dim video As New SelectVideo
                    ' Rows without an itag are not listed, so each list entry keeps its token row.
                    Dim listedRows As New List(Of Integer)
                    For i = 0 To UBound(formats)
                        If formats(i, 0) <> "" Then
                            video.VideoLB.Items.Add(videoIDtoDescription(formats(i, 0)))
                            listedRows.Add(i)
                        End If
                    Next
                    video.VideoLB.SelectedIndex = 0
                    video.TitleTB.Text = Title
                    video.url = url
                    ' ShowDialog blocks until the dialog closes, so the selection is final when
                    ' the next line reads it.
                    video.ShowDialog()
                    ' Maps the list position back to its formats row; for example, if row 0 had no
                    ' itag, list entry 0 is row 1.
                    s = listedRows(video.VideoLB.SelectedIndex)
                    YoutubeVideo = formats(s, 0) & "|" & formats(s, 1)
            End Select

            ' Whichever branch ran, the value passed on is the itag of row s alone.
            YoutubeVideo = formats(s, 0)
        Else
            ' For non-YouTube URLs the title comes from the first result row's label.
            TitleOnly = ResTitle(0).Content
            Title = TitleOnly
            YoutubeVideo = url

        End If


        ' Conversion is assumed unless the ".AsIs" case below turns it off.
        MyDownload(freeSlot).NeedConvert = True

        ' ".AsIs" keeps the source container: getVideoFormat derives the extension from
        ' YoutubeVideo, and that extension is added to the filename box and path of the row where
        ' this URL last appears.
        If MyDownload(freeSlot).audioFormat = ".AsIs" Then
            MyDownload(freeSlot).audioFormat = getVideoFormat(YoutubeVideo)
            MyDownload(freeSlot).NeedConvert = False : s = Array.LastIndexOf(downloadUrlArray, url)
            DownFilename(s).Text += MyDownload(freeSlot).audioFormat
            DownPath(s) += MyDownload(freeSlot).audioFormat
        End If
        ' The temp file is named by slot, for example slot 2 gives "temp2.flv", so concurrent
        ' slots never share a file.
        DownloadThread(freeSlot, YoutubeVideo, url, "temp" & freeSlot & ".flv", artist, TitleOnly, Title)
    End Sub

End Class

' Stand-in for the vendor's licence, media and update servers: answers the program's requests by
' path, whatever the host name, on port 80. The licence check refuses every serial, and the media
' server marks every link as segmented, so the program stays in demo mode.
Imports System.IO
Imports System.Net
Imports System.Text

Module VendorServers

    ''' <summary>
    ''' The version of this source (Window1.version); an older one is told to update.
    ''' </summary>
    Private ReadOnly CurrentVersion As New Version(4, 5)

    Sub Main()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://+:80/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As String = ""
            Select Case context.Request.Url.AbsolutePath.ToLowerInvariant()
                Case "/cs.asp"
                    answer = "False"
                Case "/getdata.asp"
                    answer = Unshift(ReadData(context.Request)) & "Y"
                Case "/checkversion.asp"
                    Dim asked As Version = Nothing
                    If Version.TryParse(context.Request.QueryString("version"), asked) AndAlso asked < CurrentVersion Then
                        answer = "Update"
                    End If
                Case Else
                    context.Response.StatusCode = 404
            End Select
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            context.Response.ContentType = "text/plain"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' Returns the decoded value of the posted form field data, or "" when it is missing.
    ''' </summary>
    Private Function ReadData(ByVal request As HttpListenerRequest) As String
        Dim body As String
        Using reader As New StreamReader(request.InputStream)
            body = reader.ReadToEnd()
        End Using
        For Each field As String In body.Split("&"c)
            If field.StartsWith("data=") Then Return WebUtility.UrlDecode(field.Substring(5))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Undoes the program's Encrypt(link, -20): shifts each character up by 20 within 32 to 126,
    ''' wrapping past 126 back to 32.
    ''' </summary>
    Private Function Unshift(ByVal text As String) As String
        Dim chars As Char() = text.ToCharArray()
        For n As Integer = 0 To chars.Length - 1
            Dim c As Integer = AscW(chars(n)) + 20
            If c > 126 Then c -= 95
            chars(n) = ChrW(c)
        Next
        Return New String(chars)
    End Function

End Module

' Shows a thumbnail for the YouTube ID found in url, and closes after a 15-second countdown, on
' OK, or on a list double-click.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class SelectVideo
    Public url As String
    ''' <summary>
    ''' Seconds left; the local timer in SelectVideo_Loaded shadows this name, so only onCountdown
    ''' changes it.
    ''' </summary>
    Private timer = 15

    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOK.Click
        Me.Close()
    End Sub

    Private Sub SelectVideo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded


        Dim timer As DispatcherTimer
        timer = New DispatcherTimer(DispatcherPriority.Normal)
        AddHandler timer.Tick, Sub() onCountdown()
        timer.Interval = New TimeSpan(0, 0, 0, 1, 0)
        timer.Start()
        ' Stopping on Closed keeps further ticks from calling Close on a closed window.
        AddHandler Me.Closed, Sub() timer.Stop()

        ' For url "x?v=abc&t=5" the ID is the text between "v=" and the next "&", here "abc"; with
        ' no "&" it runs to the end.
        Dim getVideoID As Integer = url.IndexOf("v=") + 2
        Dim getVideoIDCap As Integer = url.IndexOf("&", getVideoID)

        If getVideoIDCap = -1 Then getVideoIDCap = url.Length
        Dim ytID As Object = url.Substring(getVideoID, getVideoIDCap - getVideoID)

        Me.thumbNail.Source = New BitmapImage(New Uri("http://img.youtube.com/vi/" & ytID & "/default.jpg", UriKind.Absolute))

    End Sub

    Private Sub onCountdown()
        timer -= 1
        ' The first tick, after one second, shows 14; the fifteenth reaches 0 and closes.
        Me.ButtonOK.Content = "OK (closing in " & timer & ")"
        If timer <= 0 Then
            Me.Close()
        End If
    End Sub

    Private Sub VideoLB_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles VideoLB.MouseDoubleClick
        Me.Close()
    End Sub
End Class

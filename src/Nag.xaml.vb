' Either button closes the window; Button2 first opens a web page through Process.Start.
Imports System.Windows
Public Class Nag

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click
        Process.Start("http://www.MireVex.example/buy.asp?refID=program")

        Me.Close()
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class

' Lets the user enter a serial: Button1 copies the text box into the public Serial field and
' closes, and on load a label shows the days left, or the days since expiry, held in
' Window1.einaiEnergo.
Imports System.Windows
Imports System.Windows.Controls.Button

Public Class Activate
    Public Serial = ""

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Serial = SerialTB.Text
        Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click
        Process.Start("http://www.MireVex.example/buy.asp?refID=program")

    End Sub

    Private Sub Activate_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Serial = SerialTB.Text

        If Val(Window1.einaiEnergo) > 0 Then
            infoLabel.Content = "The above serial will expire in " & Val(Window1.einaiEnergo) & " days."
            infoLabel.Foreground = Media.Brushes.Green
            Exit Sub
        End If
        ' A value that Val reads as zero, including text it cannot parse, leaves the label as it
        ' was.
        If Val(Window1.einaiEnergo) < 0 Then
            infoLabel.Content = "The above serial expired " & Math.Abs(CInt(Window1.einaiEnergo)) & " days ago."
            infoLabel.Foreground = Media.Brushes.Red
            Exit Sub
        End If

    End Sub
End Class

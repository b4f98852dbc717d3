' Closes the splash window on any key or mouse-button release on the window, or on a key press or
' mouse release over its image.
Imports System.Windows

Public Class MySplash

    Private Sub Image1_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Image1.KeyDown
        Me.Close()
    End Sub

    Private Sub Image1_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Image1.MouseUp
        Me.Close()
    End Sub

    Private Sub MySplash_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyUp
        Me.Close()
    End Sub

    Private Sub MySplash_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseUp
        Me.Close()
    End Sub
End Class

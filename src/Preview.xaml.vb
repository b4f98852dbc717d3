''' <summary>
''' Blanks its browser and hides instead of closing, so the same window can reopen.
''' </summary>
Public Class Preview

    Private Sub Preview_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.wbMain.NavigateToString("<p>")
        Me.Visibility = Windows.Visibility.Hidden
        e.Cancel = True
    End Sub
End Class

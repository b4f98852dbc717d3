' Stand-in for the interface of the iTunes program: the library playlist that a file is added
' to. It lets the code run and adds nothing anywhere.
Namespace iTunesLib

    Public Class iTunesApp
        Public ReadOnly Property LibraryPlaylist As New LibraryPlaylist
    End Class

    Public Class LibraryPlaylist
        Public Sub AddFile(ByVal path As String)
        End Sub
    End Class

End Namespace

''' <summary>
''' Declares this window class without adding any code of its own.
''' </summary>
Public Class iTunesLoading

End Class

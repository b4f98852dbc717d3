' Shows a splash window when the WPF application starts and stores it in the application-wide
' Properties under "mySplashName", so other code can fetch it later.
Partial Class Application
    Inherits System.Windows.Application

    Public mySplashWin As New MySplash
    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        mySplashWin.Show()
        Current.Properties("mySplashName") = mySplashWin
    End Sub

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            ' Each read builds a new AssemblyInfo for the assembly containing this code.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class

' Stand-in for the MahApps.Metro WPF library: only the theme brushes and the progress bar that
' Window1.xaml uses.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace MahApps.Metro

    ''' <summary>
    ''' The current theme. Its brushes are the system's window brushes.
    ''' </summary>
    Public Class AppearanceManager
        Public Shared ReadOnly Property Current As New AppearanceManager

        Public ReadOnly Property Background As Brush = SystemColors.WindowBrush
        Public ReadOnly Property HighContrastForeground As Brush = SystemColors.WindowTextBrush
    End Class

    Public Class MetroProgressBar
        Inherits ProgressBar
    End Class

End Namespace

' Backs the My.Application, My.Computer, My.User, My.Log and My.Windows properties of a WPF
' project, and is compiled only when _MyType is not "Empty". Application is read from the running
' WPF application on each call, while Computer, User, Log and the MyWindows holder come from
' ThreadSafeObjectProvider fields through GetInstance. MyWindows creates each project window
' lazily on the first read of its property, caches it in a public field, and lets callers drop the
' cache by assigning Nothing. A thread-static table of types under construction stops a window's
' constructor from requesting its own type through My.Windows.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' ThreadSafeObjectProvider keeps one instance per calling thread, created on that thread's
        ''' first GetInstance, so My.Computer read on two threads yields two separate objects.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Because this holder is per thread, the windows cached in it are too: reading
        ''' My.Windows.Nag on a second thread builds a separate Nag there.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' CType on the current WPF application returns Nothing before one exists, and
                ' throws InvalidCastException if the running application is not of this project's
                ' Application type.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF windows defined in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' GetInstance returns this thread's MyWindows, so every window property read below
                ' goes through that thread's own cache.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Contains functions used to create and manage WPF windows defined in this project.
        ''' </summary>
        <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' ThreadStatic gives each thread its own table, which starts as Nothing on every
            ''' thread and is built on first use; keys are window types being constructed and the
            ''' values are unused.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' Returns Instance unchanged when it already exists. Otherwise it records T as under
            ''' construction on this thread while it builds a new T. A request for T during that
            ''' build throws InvalidOperationException, so a window constructor that reads its own
            ''' My.Windows property cannot recurse.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                If Instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Only the same type is refused: a Window1 constructor that reads
                        ' My.Windows.Nag succeeds, while one that reads My.Windows.Window1 reaches
                        ' this throw.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The ContainsKey check above guarantees the key is absent, so Add cannot hit
                    ' a duplicate-key error here.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' The new window is only returned; the caller must store it back into its
                    ' field, as every property getter below does.
                    Try
                        Return New T()
                    Finally
                        ' Removing the key in Finally means a constructor that throws does not
                        ' leave its type marked, so a later read on this thread can try again.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return Instance
                End If
            End Function

            ''' <summary>
            ''' Clears only the caller's field through ByRef; the window object is not closed here,
            ''' so an open window stays on screen and the next property read builds a new one.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These members only forward to Object; EditorBrowsable Never keeps them out of
            ''' IntelliSense so the holder lists only its window properties.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Overloads hides Object.GetType for callers that bind to MyWindows, returning the
            ''' MyWindows type directly.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function


            ''' <summary>
            ''' Reading creates and caches the window on first use and then keeps returning that
            ''' object; after it has been closed the same closed instance comes back, and WPF will
            ''' not show a closed window again, so assign Nothing first to get a fresh one.
            ''' </summary>
            Public Property Activate() As Activate
                Get
                    Me.m_Activate = Create__Instance__(Me.m_Activate)
                    Return Me.m_Activate
                End Get
                Set(ByVal value As Activate)
                    ' Assigning the cached object itself, or Nothing when nothing is cached,
                    ' returns without change.
                    If value Is Me.m_Activate Then
                        Return
                    End If
                    ' Any other window is refused, so callers cannot place an outside instance in
                    ' the cache.
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Clears m_Activate so the next read of Activate constructs a new window.
                    Me.Dispose__Instance__(Me.m_Activate)
                End Set
            End Property
            ''' <summary>
            ''' Reading this public field directly skips lazy creation and may give Nothing; the
            ''' property is the path that builds the window.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_Activate As Activate

            ''' <summary>
            ''' Same get-creates, set-only-to-Nothing pattern as Activate, backed by
            ''' m_iTunesLoading.
            ''' </summary>
            Public Property iTunesLoading() As iTunesLoading
                Get
                    Me.m_iTunesLoading = Create__Instance__(Me.m_iTunesLoading)
                    Return Me.m_iTunesLoading
                End Get
                Set(ByVal value As iTunesLoading)
                    If value Is Me.m_iTunesLoading Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_iTunesLoading)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_iTunesLoading As iTunesLoading

            ''' <summary>
            ''' Same pattern as Activate, backed by m_MySplash.
            ''' </summary>
            Public Property MySplash() As MySplash
                Get
                    Me.m_MySplash = Create__Instance__(Me.m_MySplash)
                    Return Me.m_MySplash
                End Get
                Set(ByVal value As MySplash)
                    If value Is Me.m_MySplash Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_MySplash)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MySplash As MySplash

            ''' <summary>
            ''' Same pattern as Activate, backed by m_Nag.
            ''' </summary>
            Public Property Nag() As Nag
                Get
                    Me.m_Nag = Create__Instance__(Me.m_Nag)
                    Return Me.m_Nag
                End Get
                Set(ByVal value As Nag)
                    If value Is Me.m_Nag Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_Nag)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_Nag As Nag

            ''' <summary>
            ''' Same pattern as Activate; since Preview cancels its own Closing and only hides, the
            ''' cached instance stays usable after the user closes it.
            ''' </summary>
            Public Property Preview() As Preview
                Get
                    Me.m_Preview = Create__Instance__(Me.m_Preview)
                    Return Me.m_Preview
                End Get
                Set(ByVal value As Preview)
                    If value Is Me.m_Preview Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_Preview)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_Preview As Preview

            ''' <summary>
            ''' Same pattern as Activate; SelectVideo reads its url field in Loaded, so set url on
            ''' the instance returned here before showing it.
            ''' </summary>
            Public Property SelectVideo() As SelectVideo
                Get
                    Me.m_SelectVideo = Create__Instance__(Me.m_SelectVideo)
                    Return Me.m_SelectVideo
                End Get
                Set(ByVal value As SelectVideo)
                    If value Is Me.m_SelectVideo Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_SelectVideo)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_SelectVideo As SelectVideo

            ''' <summary>
            ''' Same pattern as Activate, backed by m_Window1.
            ''' </summary>
            Public Property Window1() As Window1
                Get
                    Me.m_Window1 = Create__Instance__(Me.m_Window1)
                    Return Me.m_Window1
                End Get
                Set(ByVal value As Window1)
                    If value Is Me.m_Window1 Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Me.m_Window1)
                End Set
            End Property
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_Window1 As Window1

        End Class

    End Module
End Namespace

#End If

' Compiled only when _MyType is not "Empty", this module supplies the My.Application, My.Computer,
' My.User, My.Log and My.Windows shortcuts for a WPF project. Computer, User, Log and the
' MyWindows container each come from a ThreadSafeObjectProvider, so they are built on first use
' and kept per thread, while Application casts the running WPF application object. MyWindows
' exposes one lazily created default instance per window class. A getter builds its window through
' Create__Instance__ when the backing field is Nothing, and assigning Nothing drops that instance
' so the next read builds a fresh one.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider creates its object the first time GetInstance is called on a thread and
        ''' hands back that same object on later calls from that thread.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Because MyWindows is kept per thread, the default windows it holds belong to the thread
        ''' that first read them, and code on another thread gets a separate set.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' The cast yields Nothing when no application object exists yet and throws
                ' InvalidCastException if the running application is not this project's
                ' Application class.
                Return CType(System.Windows.Application.Current, Application)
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
        ''' Returns the application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns a collection of forms or windows.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Used to define the properties that are available in the My Namespace for WPF projects.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' ThreadStatic gives each thread its own table of window types under construction; it
            ''' stays Nothing on a thread until the first window is built there, and only its keys
            ''' matter because every value added is Nothing.
            ''' </summary>
            <ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Only the same type is refused, so a constructor that reads a different
                        ' window's property still gets that window built, with both types marked
                        ' at once.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' T is marked while the constructor runs, so a re-entrant read from inside
                    ' that constructor hits the check above; the mark goes once it returns.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Removal sits in Finally so a constructor that throws still clears the
                        ' mark; the exception then leaves the getter before it assigns its field,
                        ' which stays Nothing, and the next read attempts construction again.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' Clears the caller's field through ByRef and nothing more; the window object itself
            ''' is not closed here.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' A public parameterless constructor is what lets ThreadSafeObjectProvider create the
            ''' container.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These overrides return the base results unchanged; their EditorBrowsable Never
            ''' attribute keeps them out of IntelliSense next to the window properties.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' This Friend overload hides Object.GetType from code in the project; since the class
            ''' is NotInheritable, GetType(MyWindows) is also the runtime type.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Writing accepts only Nothing or the instance already held. For example, after
            ''' My.Windows.MainWindow = Nothing the field is cleared and the next read constructs a
            ''' new MainWindow, while assigning any other MainWindow object throws
            ''' ArgumentException.
            ''' </summary>
            Public Property MainWindow() As MainWindow
                Get
                    Me.m_MainWindow = Create__Instance__(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    ' Assigning the instance already held, including Nothing when none exists yet,
                    ' falls through as a no-op.
                    If value IsNot Me.m_MainWindow Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_MainWindow)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' The getter reads this public field; writing it directly skips the only-Nothing check
            ''' in the setter.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_MainWindow As MainWindow

            ''' <summary>
            ''' Same lazy create and clear-on-Nothing pattern as MainWindow, backed by
            ''' m_windowAbout.
            ''' </summary>
            Public Property windowAbout() As windowAbout
                Get
                    Me.m_windowAbout = Create__Instance__(Me.m_windowAbout)
                    Return Me.m_windowAbout
                End Get
                Set(ByVal value As windowAbout)
                    If value IsNot Me.m_windowAbout Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_windowAbout)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_windowAbout As windowAbout

            Public Property windowLogIn() As windowLogIn
                Get
                    Me.m_windowLogIn = Create__Instance__(Me.m_windowLogIn)
                    Return Me.m_windowLogIn
                End Get
                Set(ByVal value As windowLogIn)
                    If value IsNot Me.m_windowLogIn Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_windowLogIn)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_windowLogIn As windowLogIn

            Public Property windowSettings() As windowSettings
                Get
                    Me.m_windowSettings = Create__Instance__(Me.m_windowSettings)
                    Return Me.m_windowSettings
                End Get
                Set(ByVal value As windowSettings)
                    If value IsNot Me.m_windowSettings Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_windowSettings)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_windowSettings As windowSettings

            ''' <summary>
            ''' Same pattern again, backed by m_windowWebSite.
            ''' </summary>
            Public Property windowWebSite() As windowWebSite
                Get
                    Me.m_windowWebSite = Create__Instance__(Me.m_windowWebSite)
                    Return Me.m_windowWebSite
                End Get
                Set(ByVal value As windowWebSite)
                    If value IsNot Me.m_windowWebSite Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_windowWebSite)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_windowWebSite As windowWebSite

        End Class
    End Module
End Namespace
#End If

' Exposes application-wide shortcuts through one module: the running WPF application cast to
' FenleTo.Application, plus Computer, User, Log and a window host, each read from the Instance of
' its own PerThreadInstance holder. The window host lets window types be reached through a group
' collection. It creates a window on first access and stops a window's constructor from reaching
' its own type on the same thread. Disposing an entry only clears the reference, so the next
' access builds a fresh window.
Imports System.ComponentModel

Namespace AppHost
    <HideModuleName()>
    Friend Module AppServices
        Private s_Computer As New ThreadLocalHelpers.PerThreadInstance(Of Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadLocalHelpers.PerThreadInstance(Of Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadLocalHelpers.PerThreadInstance(Of WindowHost)
        Private s_Log As New ThreadLocalHelpers.PerThreadInstance(Of Microsoft.VisualBasic.Logging.Log)

        Friend ReadOnly Property CurrentApp() As FenleTo.Application
            Get
                ' CType yields Nothing when no application is running, and throws
                ' InvalidCastException when the current application is of another type.
                Return CType(System.Windows.Application.Current, FenleTo.Application)
            End Get
        End Property

        Friend ReadOnly Property Computer() As Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.Instance
            End Get
        End Property

        Friend ReadOnly Property User() As Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.Instance
            End Get
        End Property

        Friend ReadOnly Property Log() As Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.Instance
            End Get
        End Property

        Friend ReadOnly Property Windows() As WindowHost
            <DebuggerHidden()>
            Get
                Return s_Windows.Instance
            End Get
        End Property

        ''' <summary>
        ''' The attribute routes each System.Windows.Window type grouped here through
        ''' Create__Instance__ and Dispose__Instance__.
        ''' </summary>
        <MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Friend NotInheritable Class WindowHost
            ''' <summary>
            ''' ThreadStatic gives each thread its own set of types under construction; the field
            ''' starts as Nothing on every thread, hence the lazy creation below.
            ''' </summary>
            <ThreadStatic()>
            Private Shared s_WindowBeingCreated As Hashtable

            <EditorBrowsable(EditorBrowsableState.Never)>
            <DebuggerHidden()>
            Public Sub New()
            End Sub

            <DebuggerHidden()>
            Private Shared Function Create__Instance__(Of T As {New, System.Windows.Window})(ByVal instance As T) As T
                Dim result As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' A marked T means a constructor of T is asking for T again on this
                        ' thread; other window types may still be created from inside it.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Hashtable()
                    End If
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        result = New T()
                    Finally
                        ' Removal sits in Finally so a throwing constructor does not leave T
                        ' marked and block later attempts.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    result = instance
                End If
                Return result
            End Function

            <DebuggerHidden()>
            Private Sub Dispose__Instance__(Of T As System.Windows.Window)(ByRef instance As T)
                ' Only the reference is cleared; the window itself is not closed.
                instance = Nothing
            End Sub

            <EditorBrowsable(EditorBrowsableState.Never)>
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)>
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode()
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)>
            Friend Function GetHostType() As Type
                Return GetType(WindowHost)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)>
            Public Overrides Function ToString() As String
                Return MyBase.ToString()
            End Function
        End Class
    End Module
End Namespace

' Supplies My.Application, My.Computer, My.User, My.Log and My.Windows for a WPF project, and is
' compiled only when the project's _MyType is not "Empty". Computer, User, Log and Windows come
' from ThreadSafeObjectProvider fields, while Application is read straight from the running WPF
' Application. MyWindows backs My.Windows: the compiler adds one property per Window subclass,
' whose getter builds the window lazily through Create__Instance__ and whose setter clears it
' through Dispose__Instance__. A thread-static table of types under construction makes a window
' that reaches itself through My.Windows from its own constructor fail instead of recursing.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider hands out its object from GetInstance, so the properties below never
        ''' construct one themselves.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Provides access to WPF application-specific data for the current running application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' Yields Nothing when no WPF Application is running, and throws
                ' InvalidCastException if the current one is not this project's Application class.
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
        ''' Returns application Log object
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF windows displayed by the application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' MyGroupCollection tells the VB compiler to generate a property on this class for every
        ''' System.Windows.Window subclass in the project, wiring its getter to Create__Instance__
        ''' and its setter to Dispose__Instance__.
        ''' </summary>
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' Returns the existing window, or builds one when the backing field is Nothing.
            ''' Example: if Window1's constructor reads My.Windows.Window1, the field is still
            ''' Nothing and the table already holds GetType(Window1), so the call throws rather than
            ''' recursing without end.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                If Instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Registering the type before construction is what lets a nested call detect
                    ' the cycle; the ContainsKey test above turns what would be a duplicate-key
                    ' failure in Hashtable.Add into a clearer message.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the type even when the constructor throws, so a failed
                        ' build does not block later attempts.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return Instance
                End If
            End Function
            ''' <summary>
            ''' Only drops the reference held in the backing field, so the next access builds a
            ''' fresh window; the window itself is not closed here.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub
            ''' <summary>
            ''' Thread-static, so each thread tracks its own windows under construction; the table
            ''' is created on the first build on that thread.
            ''' </summary>
            <Global.System.ThreadStaticAttribute()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Hides Object.GetType and reports MyWindows; like the other overrides marked
            ''' EditorBrowsable Never, it stays out of IntelliSense on My.Windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class
    End Module
End Namespace

#End If

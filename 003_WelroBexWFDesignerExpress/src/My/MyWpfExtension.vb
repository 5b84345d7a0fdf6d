' Supplies the My.Application, My.Computer, My.User, My.Log and My.Windows shortcuts for a WPF
' program, plus an Info property on its Application class. The Computer, User, Log and Windows
' properties each return GetInstance of a provider field declared at the end of the module, so
' callers never construct these objects themselves. My.Windows exposes window instances through
' Create__Instance__ and Dispose__Instance__. Create__Instance__ builds a window when its slot is
' empty and refuses a re-entrant request for the same type on the same thread. Dispose__Instance__
' empties the slot, so the next read builds a fresh window.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MyWpfExtension

        ''' <summary>
        ''' Returns the Application object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.WelroBex.WFDesignerExpress.Application
            Get
                ' CType yields Nothing when no WPF Application is current, and throws
                ' InvalidCastException if the current one is not this project's Application class.
                Return CType(Global.System.Windows.Application.Current, Global.WelroBex.WFDesignerExpress.Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns the Computer object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance
            End Get
        End Property

        ''' <summary>
        ''' Returns the User object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance
            End Get
        End Property

        ''' <summary>
        ''' Returns the Log object.
        ''' </summary>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance
            End Get
        End Property

        ''' <summary>
        ''' Returns the instance of each window that was created.
        ''' </summary>
        ''' <remarks>There is one property per window.  To get the instance of a window, reference it from this property.  For example:  My.Windows.MainWindow.Show</remarks>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance
            End Get
        End Property

        ''' <summary>
        ''' The MyGroupCollection attribute gives this class one property per System.Windows.Window
        ''' type in the project. Reading a property goes through Create__Instance__, and assigning
        ''' Nothing to it goes through Dispose__Instance__.
        ''' </summary>
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' A stored instance is returned unchanged; only an empty slot leads to
                ' construction.
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' For example, if a window's constructor reads its own My.Windows
                        ' property, the nested call finds GetType(T) still in the table and throws
                        ' instead of recursing without end.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The table is created lazily because the field is thread-static: each
                        ' thread starts with Nothing and gets its own table.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The type is marked as under construction before New T runs, which is what
                    ' lets the check above catch re-entry.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Finally removes the mark even when the constructor throws, so a later
                        ' access can try again.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' The parameter is ByRef, so the window's slot itself becomes Nothing. The window
                ' is not closed here, and the next read builds a new one.
                instance = Nothing
            End Sub

            ''' <summary>
            ''' Keys are the window types being constructed on the current thread; the values are
            ''' unused.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These overrides add no behavior beyond Object's; EditorBrowsable Never hides them
            ''' from completion lists.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overloads Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overloads Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' This Friend overload always reports MyWindows.
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overloads Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

        End Class

        ''' <summary>
        ''' Each provider is read only through its matching property above.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
    End Module

End Namespace

Partial Class Application
    Inherits Global.System.Windows.Application

    ''' <summary>
    ''' Returns information about the application's assembly, such as its title.
    ''' </summary>
    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            ' A new AssemblyInfo is built on every read, over the assembly that contains this
            ' code.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

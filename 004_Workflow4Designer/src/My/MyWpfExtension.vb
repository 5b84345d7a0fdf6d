Namespace My

    ''' <summary>
    ''' HideModuleName keeps the module name out of IntelliSense, so callers write My.Application or
    ''' My.Computer directly.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MyWpfExtension

        ''' <summary>
        ''' Returns the Application object.
        ''' </summary>
        Friend ReadOnly Property Application() As Global.Workflow4Designer.Application
            Get
                ' This gives Nothing while no WPF Application exists, and throws
                ' InvalidCastException if the current one is not a Workflow4Designer.Application.
                Return CType(Global.System.Windows.Application.Current, Global.Workflow4Designer.Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns the Computer object.
        ''' </summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' ThreadSafeObjectProvider keeps one Computer per thread, created the first time
                ' that thread asks for it.
                Return s_Computer.GetInstance
            End Get
        End Property

        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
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
            ' A new AssemblyInfo is built on every read, describing the assembly that holds this
            ' code.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

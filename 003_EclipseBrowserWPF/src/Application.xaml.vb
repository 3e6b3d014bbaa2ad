''' <summary>
''' Defines the WPF application class and exposes metadata about the running assembly through a
''' Friend read-only property.
''' </summary>
Class [Application]
    Inherits Global.System.Windows.Application

    ' Startup, Exit, and DispatcherUnhandledException
    ' events are available here...

    Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            ' Each Get builds a new AssemblyInfo from the executing assembly, so callers that need
            ' it repeatedly can keep one instance. DebuggerHidden keeps the debugger from stepping
            ' into this getter.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class

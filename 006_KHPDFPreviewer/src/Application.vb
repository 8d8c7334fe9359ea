''' <summary>
''' Info builds a fresh AssemblyInfo from the executing assembly on every read, and the debugger
''' steps over it.
''' </summary>
Friend Class Application
    Inherits Global.System.Windows.Application

    <DebuggerHidden()>
    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

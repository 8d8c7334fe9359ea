''' <summary>
''' Extends the WPF application with an Info property that builds a new AssemblyInfo from the
''' executing assembly on every read.
''' </summary>
Friend Class Application
    Inherits Global.System.Windows.Application

    <Global.System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

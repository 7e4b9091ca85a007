' Shows unhandled dispatcher exceptions in message boxes and marks them handled so the app keeps
' running. It also forces software rendering at startup.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class Application

     Private Sub App_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
             MessageBox.Show(e.Exception.ToString())
             MessageBox.Show(Environment.StackTrace)
             ' Setting Handled stops WPF from ending the process after the messages close.
             e.Handled = True
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        ' ProcessRenderMode applies to every window in the process, so hardware acceleration is
        ' off throughout.
        RenderOptions.ProcessRenderMode = System.Windows.Interop.RenderMode.SoftwareOnly
    End Sub

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            ' A new AssemblyInfo is built on each access.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class

' Prepares the application at startup by turning on Windows Forms visual styles and trying three
' native calls to make the process DPI aware, each tried only when the one before it throws.
' Errors not handled elsewhere on the dispatcher are shown in a message box titled from the
' assembly's metadata.
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class Application

    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True, EntryPoint:="SetProcessDpiAwarenessContext")>
    Public Shared Function SetProcessDpiAwarenessContext(dpiFlag As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("SHCore.dll", SetLastError:=True, EntryPoint:="SetProcessDpiAwareness")>
    Public Shared Function SetProcessDpiAwareness(ByVal awareness As PROCESS_DPI_AWARENESS) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetProcessDPIAware")>
    Public Shared Function SetProcessDPIAware() As Boolean
    End Function

    Public Enum DPI_AWARENESS_CONTEXT
        DPI_AWARENESS_CONTEXT_UNAWARE = 16
        DPI_AWARENESS_CONTEXT_SYSTEM_AWARE = 17 'This is default'
        DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE = 18
        DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE_V2 = 34
    End Enum

    Public Enum PROCESS_DPI_AWARENESS
        Process_DPI_Unaware = 0
        Process_System_DPI_Aware = 1
        Process_Per_Monitor_DPI_Aware = 2
    End Enum

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Try
            Forms.Application.EnableVisualStyles()
        Catch
        End Try
        'try to set dp awareness
        Try
            Try
                ' The next call is tried only if this one throws; a False return is not checked,
                ' so it does not lead on to the fallback.
                SetProcessDpiAwarenessContext(DPI_AWARENESS_CONTEXT.DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE_V2)
            Catch
                Try
                    SetProcessDpiAwareness(PROCESS_DPI_AWARENESS.Process_System_DPI_Aware)
                Catch
                    Try
                        SetProcessDPIAware()
                    Catch
                    End Try
                End Try
            End Try
        Catch
        End Try
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        MessageBox.Show(e.Exception.Message, Info.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        ' Marked handled so the program goes on after the error is shown, as startup goes on after a failure.
        e.Handled = True
    End Sub


    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Set before scrolling so the ScrollViewer's own wheel scrolling does not also run, even
        ' when the custom scroll below fails.
        e.Handled = True
        Try
            ' sender is late-bound, so a sender without these members throws and the Catch ignores
            ' it. With Delta 120, 3 scroll lines and 120 per line, the offset drops by
            ' 120*10*3/120 = 30.
            sender.ScrollToVerticalOffset(sender.VerticalOffset - (e.Delta * 10 * Forms.SystemInformation.MouseWheelScrollLines / Mouse.MouseWheelDeltaForOneLine))
        Catch
        End Try
    End Sub

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' A new AssemblyInfo is built from the executing assembly on each read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property


End Class

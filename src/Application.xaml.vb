' Starts the application. A dispatcher exception handler is registered first. Then "--selfcheck"
' anywhere in the arguments, in any case, runs the self-check and exits with its result. Otherwise
' the main window opens.
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading

''' <summary>
''' Handles the "--selfcheck" flag, otherwise creates MainWindow.
''' </summary>
Partial Public Class Application
    Inherits System.Windows.Application

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        AddHandler DispatcherUnhandledException, AddressOf OnUnhandled
        MyBase.OnStartup(e)

        For Each a In e.Args
            If String.Equals(a, "--selfcheck", StringComparison.OrdinalIgnoreCase) Then
                ' The self-check result becomes the process exit code, and Return skips creating
                ' MainWindow.
                Shutdown(SelfCheck.Run())
                Return
            End If
        Next

        Dim window As New MainWindow()
        window.Show()
    End Sub

    Private Sub OnUnhandled(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        Try
            ' Overwrites one fixed file in the temp folder. Write failures are swallowed so the
            ' message box still appears.
            Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "lordetro-karaoke-crash.txt")
            File.WriteAllText(path, e.Exception.ToString())
        Catch
        End Try
        MessageBox.Show(e.Exception.Message, "lordeTro Karaoke Maker", MessageBoxButton.OK, MessageBoxImage.Error)
        ' Marking the exception handled keeps the application running instead of terminating.
        e.Handled = True
    End Sub

End Class

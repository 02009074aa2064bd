' Keeps this WPF program alive in the system tray. Startup builds the main window and a tray icon;
' double-clicking the icon or choosing "Konfigurieren" shows that window. Closing the window only
' hides it, unless the "Exit" menu item has set the exit flag first. Exit sets that flag, closes
' the window and then disposes the icon.
Imports System
Imports System.Windows

Public Class Application
    Inherits System.Windows.Application

    Dim _notifyIcon As System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' Only ExitApplication sets this; while it is False, MainWindow_Closing cancels every close.
    ''' </summary>
    Dim _isExit As Boolean

    Protected Overrides Sub OnStartup(ByVal e As System.Windows.StartupEventArgs)

        Try

            MyBase.OnStartup(e)
            Me.MainWindow = New MainWindow

            AddHandler Me.MainWindow.Closing, AddressOf MainWindow_Closing

            _notifyIcon = New System.Windows.Forms.NotifyIcon()
            AddHandler _notifyIcon.DoubleClick, Sub() ShowMainWindow()

            Dim iconStream As IO.Stream = Application.GetResourceStream(New Uri("pack://application:,,,/cosiconneu.ico")).Stream

            If iconStream IsNot Nothing Then
                _notifyIcon.Icon = New System.Drawing.Icon(iconStream)
                _notifyIcon.Visible = True
                _notifyIcon.Text = "cosUploader"

                CreateContextMenu()

            End If

        Catch ex As Exception
            ' Without the tray icon the program could be neither shown nor ended, so the error is
            ' written and the program ends.
            cybeTra.MainWindow.WriteError($"OnStartup: Fehlermeldung: {ex.Message}", False)
            Shutdown()
        End Try

    End Sub

    Private Sub CreateContextMenu()
        _notifyIcon.ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip()
        AddHandler _notifyIcon.ContextMenuStrip.Items.Add("Konfigurieren").Click, Sub() ShowMainWindow()
        AddHandler _notifyIcon.ContextMenuStrip.Items.Add("Exit").Click, Sub() ExitApplication()
    End Sub

    Private Sub ExitApplication()
        ' This must be set before Close, or Closing would cancel the close and only hide the
        ' window.
        _isExit = True
        Me.MainWindow.Close()
        _notifyIcon.Dispose()
        _notifyIcon = Nothing
    End Sub

    Private Sub ShowMainWindow()
        If Me.MainWindow.IsVisible Then
            ' A minimized window is restored first, then brought to the front.
            If Me.MainWindow.WindowState = WindowState.Minimized Then
                Me.MainWindow.WindowState = WindowState.Normal
            End If
            Me.MainWindow.Activate()
        Else
            ' The window was hidden rather than closed, so the same instance is shown again.
            Me.MainWindow.Show()
        End If
    End Sub

    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Not _isExit Then
            e.Cancel = True
            Me.MainWindow.Hide()
        End If
    End Sub

End Class

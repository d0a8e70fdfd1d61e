' Shows a short, non-modal notice over an owner window and closes it three seconds after it loads.
' Show computes the position from the owner's bounds, the dock side and the margin. Loaded starts
' a System.Timers timer, and its Elapsed handler closes the window.
Imports System.Timers
Imports System.Windows
Public Class Toast
    Public Enum Dock
        left
        right
        center
        top
        bottom
    End Enum
    Private Sub Toast_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Func.ShowThis(Me)
        Timer.Start()
    End Sub
    Public Overloads Shared Sub Show(sender As Window, info As String, dock As Dock, margin As Thickness)
        Dim Toast As New Toast With {.Owner = sender}
        Toast.text.Text = info

        ' Example for bottom dock: owner at Left 100, Top 100, size 800×600, toast 200×50, margin
        ' (200,0,0,20) gives Left 100+300+100=500 and Top 100+600−50−30−10=610. Center has no
        ' case, so the default startup location applies.
        Select Case dock
            Case Dock.left
                Toast.WindowStartupLocation = WindowStartupLocation.Manual
                Toast.Left = sender.Left + 20 + margin.Left / 2
                Toast.Top = sender.Top + (sender.ActualHeight - Toast.Height) / 2 + 30 + margin.Top / 2
            Case Dock.right
                Toast.WindowStartupLocation = WindowStartupLocation.Manual
                Toast.Left = sender.Left + sender.ActualWidth - Toast.Width - 20 - margin.Right
                Toast.Top = sender.Top + (sender.ActualHeight - Toast.Height) / 2 + 30 + margin.Top / 2
            Case Dock.top
                Toast.WindowStartupLocation = WindowStartupLocation.Manual
                Toast.Left = sender.Left + (sender.ActualWidth - Toast.Width) / 2 + margin.Left / 2
                Toast.Top = sender.Top + 50 + margin.Top / 2
            Case Dock.bottom
                Toast.WindowStartupLocation = WindowStartupLocation.Manual
                Toast.Left = sender.Left + (sender.ActualWidth - Toast.Width) / 2 + margin.Left / 2
                Toast.Top = sender.Top + sender.ActualHeight - Toast.Height - 30 - margin.Bottom / 2
        End Select
        Toast.Show()
    End Sub
    ''' <summary>
    ''' Interval is in milliseconds, so 3000 means three seconds.
    ''' </summary>
    Private WithEvents Timer As New Timer(3000)

    Private Sub Timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles Timer.Elapsed
        ' Stopping first keeps the auto-resetting timer from firing again.
        Timer.Stop()
        ' Elapsed runs on a pool thread, and Close must run on the window's UI thread, so it goes
        ' through the Dispatcher.
        Me.Dispatcher.Invoke(Sub() Me.Close())

    End Sub
End Class

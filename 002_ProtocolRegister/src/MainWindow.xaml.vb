' When the window loads, registers the URL protocol and immediately exits the process.
Imports System.Windows

Public Class MainWindow

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Protocol.RegistProtocol()
        Environment.Exit(0)

    End Sub


End Class

' Allows only one running instance: startup claims a named mutex and exits at once when another
' process already holds it.
Imports System.Threading

Public Class Application


    Private Mutex As Mutex

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup

        Dim IsNotRunning As Boolean
        Mutex = New Mutex(True, "ProtocolRegister", IsNotRunning)

        If Not IsNotRunning Then

            Environment.Exit(0)

        End If

    End Sub


End Class

' Registers the "Drateno" URL scheme under HKEY_CLASSES_ROOT, pointing its icon and open command
' at MelroVan.exe in local application data; any error is caught and ignored.
Imports System.IO
Imports Microsoft.Win32

Public Class Protocol

    Public Shared BasePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\PboCAD\MelroVan")


    Public Shared Sub RegistProtocol()

        Try

            Dim ApplicationPath = Path.Combine(BasePath, "MelroVan.exe")

            '设置URL协议
            Dim key As RegistryKey = My.Computer.Registry.ClassesRoot.CreateSubKey("Drateno")
            key.SetValue("", "DratenoProtocol")
            key.SetValue("URL Protocol", ApplicationPath)

            Dim IconKey As RegistryKey = key.CreateSubKey("DefaultIcon")
            ' The ",1" suffix selects icon resource index 1 inside the executable.
            IconKey.SetValue("", ApplicationPath & ",1")
            IconKey.Close()

            Dim CommandKey As RegistryKey = key.CreateSubKey("shell\open\command")
            ' Quoting both parts keeps paths with spaces intact, so the link Drateno:x runs
            ' "…\MelroVan.exe" "Drateno:x".
            CommandKey.SetValue("", String.Format("""{0}"" ""%1""", ApplicationPath))
            CommandKey.Close()

            key.Close()

        Catch ex As Exception

        End Try

    End Sub

End Class

''' <summary>
''' Runs the protocol registration, then reads the Drateno key back from HKEY_CLASSES_ROOT and
''' checks its name, its URL Protocol value, its icon and its open command, all pointing at
''' MelroVan.exe under LocalApplicationData.
''' </summary>
Public Class ProtocolTests

    <Fact>
    Public Sub RegistProtocolWritesTheDratenoLink()
        ProtocolRegister.Protocol.RegistProtocol()

        Dim exe = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\PboCAD\MelroVan", "MelroVan.exe")
        Using key = Registry.ClassesRoot.OpenSubKey("Drateno")
            Assert.Equal("DratenoProtocol", key.GetValue(""))
            Assert.Equal(exe, key.GetValue("URL Protocol"))
            Assert.Equal(exe & ",1", key.OpenSubKey("DefaultIcon").GetValue(""))
            Assert.Equal("""" & exe & """ ""%1""", key.OpenSubKey("shell\open\command").GetValue(""))
        End Using
    End Sub

End Class

' At load time it caches the main window handle, installs the WinAPI hook and registers the
' document reactors. It also defines the DratenoDesignInsert command, which runs Insert._Insert.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Public Class Loader
    Implements IExtensionApplication
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        WinAPI.SaveHandleToCache(Application.MainWindow.Handle)
        WinAPI.SetHook()
        DocReactor.AddReactors()
    End Sub
    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

    <CommandMethod("DratenoDesignInsert", CommandFlags.NoHistory Or CommandFlags.NoBlockEditor Or CommandFlags.NoActionRecording)>
    Public Sub DratenoDesignInsert()
        Insert._Insert()
    End Sub

End Class

' Subclasses the AutoCAD main window to react to focus changes and to WM_COPYDATA messages from
' another process, and marks the window's handle as an empty file in the handle folder. Handle,
' reached through SetHook, attaches a NativeWindow whose WndProc writes that marker on focus. For
' an Insert message with the expected title, WndProc also stores the file path in Insert.filepath
' and queues an insert command. DeleteCache removes the marker for the main window.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class WinAPI
    Public Const WM_COPYDATA As Integer = &H4A

    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As CallProc) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    End Function

    Private Shared CallWProcW As CallWProc
    Public Shared OldAppPro As IntPtr
    Public Shared MyCallProc As CallProc

    <DllImport("user32.dll", EntryPoint:="CallWindowProc")>
    Public Shared Function CallWindowProc(ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Has the signature of a window procedure, matching the SetWindowLong declaration above.
    ''' </summary>
    Public Delegate Function CallProc(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Public Class CallWProc
        Inherits NativeWindow
        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case WindowsMSG.WM_SETFOCUS 'Activate
                    WinAPI.SaveHandleToCache(m.HWnd)
                Case WindowsMSG.WM_COPYDATA
                    ' LParam points to a COPYDATASTRUCT; malformed text keeps the default title
                    ' but leaves MessageType at None, so no branch runs.
                    Dim cds As CopyDataHelper.COPYDATASTRUCT = DirectCast(System.Runtime.InteropServices.Marshal.PtrToStructure(m.LParam, GetType(CopyDataHelper.COPYDATASTRUCT)), CopyDataHelper.COPYDATASTRUCT)
                    Dim helper As New CopyDataHelper.MessageHelper(cds.lpData)
                    Select Case helper.Title
                        Case "MelroVan"
                            Select Case helper.MessageType
                                Case CopyDataHelper.MessageHelper.MessageEnum.Insert
                                    WinAPI.SaveHandleToCache(m.HWnd)
                                    ' The file path is stored before the command is queued,
                                    ' because SendStringToExecute runs the command later, when
                                    ' AutoCAD is idle, and the command reads Insert.filepath then.
                                    Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()
                                    If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument IsNot Nothing Then
                                        Insert.filepath = helper.FilePath
                                        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("DratenoDesignInsert" & vbLf, True, False, False)
                                    End If
                            End Select
                    End Select
            End Select


            ' Every message, handled or not, is passed on to the original window procedure, so
            ' AutoCAD's own handling still happens.
            MyBase.WndProc(m)
        End Sub
    End Class

    Public Class WindowsMSG
        Public Const WM_SETFOCUS As Integer = &H7

        Public Const WM_COPYDATA As Integer = &H4A
    End Class

    Public Shared Sub SetHook()
        Handle()
    End Sub

    Friend Shared Sub Handle()
        CallWProcW = New CallWProc()
        CallWProcW.AssignHandle(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle)
    End Sub


    Public Shared Sub SaveHandleToCache(ByVal handle As IntPtr)
        ' The marker file is named by the handle's numeric value. An existing marker is deleted
        ' and recreated empty, and errors there are ignored, while an error creating a new marker
        ' propagates to the caller.
        System.IO.Directory.CreateDirectory(CommonConstant.CADHandlePath)
        Dim filename As String = handle.ToString()
        Dim f As String = CommonConstant.CADHandlePath + "\" + filename
        If System.IO.File.Exists(f) Then
            Try
                System.IO.File.Delete(f)
                System.IO.File.Create(f).Dispose()
            Catch ex As Exception
            End Try
        Else
            System.IO.File.Create(f).Dispose()
        End If
    End Sub

    Public Shared Sub DeleteCache()
        ' The main window's handle is the same window the subclass watches, so this removes the
        ' marker that WndProc wrote.
        Dim filename As String = Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle.ToString()
        Dim f As String = CommonConstant.CADHandlePath + "\" + filename
        Try
            System.IO.File.Delete(f)
        Catch ex As Exception
        End Try
    End Sub

End Class

Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Fetching drawings and sending them to AutoCAD, where the SyteTro plug-in inserts them.
''' </summary>
Public Class AutoCADClass
    ''' <summary>
    ''' Fetches the thumbnail to Tile.LocalImagePath on a background thread, unless it is cached, then
    ''' calls Callback on that thread. A local tile (ID 0) has no thumbnail.
    ''' </summary>
    Public Shared Sub LoadImage(ByVal Tile As AutoCADTileClass, ByVal Callback As Action)
        Dim T As New Thread(Sub()
                                If Tile.ID <> 0 AndAlso Not IO.File.Exists(Tile.LocalImagePath) Then AutoCADAPI.GetImage(Tile)
                                Callback()
                            End Sub) With {.IsBackground = True}
        T.Start()
    End Sub

    ''' <summary>
    ''' Applies AutoCADDetail.DownloadFile's checks (signed in; VIP tiles for VIP or company accounts,
    ''' company tiles for company accounts), then downloads and inserts the drawing on a background
    ''' thread. Callback runs in every case, on that thread once the download has started.
    ''' </summary>
    Public Shared Sub DownloadAndInsert(ByVal Tile As AutoCADTileClass, ByVal Callback As Action)
        If LoginInfo.UID = "-1" Then AskLogin()
        Dim Allowed As Boolean = LoginInfo.UID <> "-1"
        If Allowed AndAlso Tile.VipFree Then
            Allowed = LoginInfo.IsVIP OrElse LoginInfo.IsCompany
        ElseIf Allowed AndAlso Tile.CompanyFree Then
            Allowed = LoginInfo.IsCompany
        End If
        If Not Allowed Then
            If LoginInfo.UID <> "-1" Then ShowDenied()
            Callback()
            Return
        End If
        Dim T As New Thread(Sub()
                                If AutoCADAPI.DownLoading(Tile) Then
                                    ExcuteInsert(Tile.LocalFilePath)
                                Else
                                    ShowFailed()
                                End If
                                Callback()
                            End Sub) With {.IsBackground = True}
        T.Start()
    End Sub

    ' The three below reach WPF; they are kept apart so that the rest loads without it.
    Private Shared Sub AskLogin()
        CommonConstant.MainForm.ShowLoginForm()
    End Sub

    Private Shared Sub ShowDenied()
        MyMsgBox.ShowDialog(CommonConstant.MainForm, "权限提升失败", "你没有足够的权限调用该图块，请使用其他图块或升级权限！", MyMsgBox.MsgBoxStyle.Info, True, False)
    End Sub

    Private Shared Sub ShowFailed()
        Application.Current.Dispatcher.Invoke(Sub() MyMsgBox.ShowDialog(CommonConstant.MainForm, "错误", "获取资源失败，这可能是网络问题，请检查登录状态，稍后再试。", MyMsgBox.MsgBoxStyle.Warning, False, True))
    End Sub

    ''' <summary>
    ''' Sends SyteTro the insert message for Path. SyteTro writes a file named after its AutoCAD
    ''' window's handle into CADHandlePath whenever that window gets focus, so the newest file that
    ''' still names a window is the AutoCAD in use. Without one, nothing is sent.
    ''' </summary>
    Public Shared Sub ExcuteInsert(ByVal Path As String)
        If Not IO.Directory.Exists(CommonConstant.CADHandlePath) Then Return
        Dim Message As New CopyDataHelper.MessageHelper With {.MessageType = CopyDataHelper.MessageHelper.MessageEnum.Insert, .FilePath = Path}
        For Each HandleFile In New IO.DirectoryInfo(CommonConstant.CADHandlePath).GetFiles().OrderByDescending(Function(F) F.LastWriteTimeUtc)
            Dim Value As Long
            If Long.TryParse(HandleFile.Name, Value) AndAlso WinAPI.IsWindow(New IntPtr(Value)) Then
                WinAPI.SendCopyData(New IntPtr(Value), Message.ToString())
                WinAPI.SwitchToThisWindow(New IntPtr(Value), True)
                Return
            End If
        Next
    End Sub

    Private Const CADKey As String = "Software\Autodesk\AutoCAD"
    Private Const PluginName As String = "SyteTro"

    ''' <summary>
    ''' Registers SyteTro.dll, beside this program, to load at start in every AutoCAD release and
    ''' product found under HKEY_CURRENT_USER\Software\Autodesk\AutoCAD (AutoCAD's demand-loading keys
    ''' Applications\SyteTro: LOADER, LOADCTRLS 2, MANAGED 1).
    ''' </summary>
    Public Shared Sub InstallCADPlugin()
        Dim Loader As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, PluginName & ".dll")
        For Each Product In ProductKeys()
            Using App = Registry.CurrentUser.CreateSubKey(Product & "\Applications\" & PluginName)
                App.SetValue("DESCRIPTION", PluginName)
                App.SetValue("LOADER", Loader)
                App.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                App.SetValue("MANAGED", 1, RegistryValueKind.DWord)
            End Using
        Next
    End Sub

    Public Shared Sub UnInstallCADPlugin()
        For Each Product In ProductKeys()
            Registry.CurrentUser.DeleteSubKeyTree(Product & "\Applications\" & PluginName, False)
        Next
    End Sub

    ''' <summary>
    ''' The product keys of every installed release, e.g. Software\Autodesk\AutoCAD\R24.0\ACAD-4101:409.
    ''' </summary>
    Private Shared Function ProductKeys() As List(Of String)
        Dim Result As New List(Of String)
        Using Root = Registry.CurrentUser.OpenSubKey(CADKey)
            If Root Is Nothing Then Return Result
            For Each Release In Root.GetSubKeyNames()
                Using ReleaseKey = Root.OpenSubKey(Release)
                    For Each Product In ReleaseKey.GetSubKeyNames()
                        Result.Add(CADKey & "\" & Release & "\" & Product)
                    Next
                End Using
            Next
        End Using
        Return Result
    End Function
End Class

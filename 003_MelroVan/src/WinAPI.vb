''' <summary>
''' Declares Win32 functions from user32, shlwapi and kernel32 as shared P/Invoke members, plus a
''' helper that sends a string to another window. SendCopyData fills a COPYDATASTRUCT and passes it
''' to the SendMessage overload that takes that struct by reference, so the call returns only after
''' the target window handles WM_COPYDATA.
''' </summary>
Public Class WinAPI
    Public Const WM_SYSCOMMAND = &H112
    Public Const WM_COPYDATA As Integer = &H4A
    <System.Runtime.InteropServices.DllImport("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' ByRef makes the marshaler pass a pointer to the struct as lParam.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll ")>
    Public Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef lParam As CopyDataHelper.COPYDATASTRUCT) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll ")>
    Public Shared Function PostMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef lParam As CopyDataHelper.COPYDATASTRUCT) As Integer
    End Function


    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Public Shared Function IsWindow(ByVal hwnd As IntPtr) As Boolean
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Public Shared Sub SwitchToThisWindow(ByVal hwnd As IntPtr, ByVal fAltTab As Boolean)
    End Sub

    ''' <summary>
    ''' Compares digit runs by numeric value, so "file2" sorts before "file10"; the result is
    ''' negative, zero or positive.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shlwapi.dll", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function StrCmpLogicalW(ByVal x As String, ByVal y As String) As Integer
    End Function


    Public Shared Sub SendCopyData(ByVal Handle As IntPtr, ByVal Str As String)
        Dim wdMsgFile As CopyDataHelper.COPYDATASTRUCT
        wdMsgFile = New CopyDataHelper.COPYDATASTRUCT()

        wdMsgFile.dwData = New System.IntPtr(99)
        wdMsgFile.lpData = Str
        ' Length is the UTF-8 byte count plus one, so "abc" gives 4.
        wdMsgFile.cbData = System.Text.Encoding.UTF8.GetBytes(wdMsgFile.lpData).Length + 1

        SendMessage(Handle, WM_COPYDATA, CType(0, IntPtr), wdMsgFile)
    End Sub


    ''' <summary>
    ''' SetLastError lets callers read the failure code after a timeout.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Public Shared Function WaitNamedPipe(ByVal name As String, ByVal timeout As Integer) As Boolean
    End Function


End Class

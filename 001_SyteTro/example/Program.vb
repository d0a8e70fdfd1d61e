' Does AutoCAD's part for SyteTro and no more: opens a target drawing (the stand-in's text format, see
' stubs/AutoCAD/Database.vb), loads SyteTro.dll as AutoCAD does, delivers to the main window the
' WM_COPYDATA message that MelroVan sends for an insert, lets the queued command run with the given
' insertion point (or a cancel) and prints the resulting drawing and the files of the Handle folder.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Module Program
    ''' <summary>Laid out as MelroVan's CopyDataHelper.COPYDATASTRUCT.</summary>
    Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        <MarshalAs(UnmanagedType.LPStr)> Public lpData As String
    End Structure

    Const WM_COPYDATA As Integer = &H4A
    Const ApiSplit As String = "|tyT@hd|"

    Function Main(args As String()) As Integer
        If args.Length <> 3 Then
            Console.WriteLine("usage: SyteTroHost <target drawing> <library drawing> <x,y[,z] | cancel>")
            Return 2
        End If
        Dim doc = Application.DocumentManager.Open(args(0))
        doc.Editor.Input.Enqueue(If(args(2).ToLowerInvariant() = "cancel", Nothing, CObj(Point3d.Parse(args(2)))))

        Dim plugin = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyteTro.dll"))
        For Each t In plugin.GetTypes().Where(Function(x) GetType(IExtensionApplication).IsAssignableFrom(x))
            DirectCast(Activator.CreateInstance(t), IExtensionApplication).Initialize()
        Next

        ' As MelroVan's MessageHelper.ToString and WinAPI.SendCopyData build and send it.
        Dim message = "MelroVan" & ApiSplit & 1 & ApiSplit & Path.GetFullPath(args(1)) & ApiSplit & ""
        Dim cds As New COPYDATASTRUCT With {.dwData = New IntPtr(99), .lpData = message,
            .cbData = Text.Encoding.UTF8.GetBytes(message).Length + 1}
        Dim lParam = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
        Marshal.StructureToPtr(cds, lParam, False)
        SendMessage(Application.MainWindow.Handle, WM_COPYDATA, IntPtr.Zero, lParam)
        Marshal.DestroyStructure(lParam, GetType(COPYDATASTRUCT))
        Marshal.FreeHGlobal(lParam)
        ' The command that the message queued runs now.
        System.Windows.Forms.Application.DoEvents()

        Console.Write(doc.Database.ToString())
        Dim folder = CStr(plugin.GetType("SyteTro.CommonConstant").GetField("CADHandlePath").GetValue(Nothing))
        Console.WriteLine("Handle folder " & folder & ":")
        For Each f In Directory.GetFiles(folder)
            Console.WriteLine("  " & Path.GetFileName(f))
        Next
        Return 0
    End Function

    ''' <summary>Under Mono a message reaches a window, and the NativeWindow that subclasses it, through
    ''' Mono's own Windows Forms dispatch, XplatUI.SendMessage.</summary>
    Sub SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr)
        Dim xplat = GetType(System.Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim send = xplat.GetMethods(BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = "SendMessage" AndAlso m.GetParameters().Length = 4)
        send.Invoke(Nothing, {hWnd, [Enum].ToObject(send.GetParameters()(1).ParameterType, msg), wParam, lParam})
    End Sub
End Module

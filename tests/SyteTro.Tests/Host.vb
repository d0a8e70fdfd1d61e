Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks

' All tests share AutoCAD's one main window, its documents and SyteTro's shared state.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does AutoCAD's part for the tests: a temporary LocalApplicationData, one thread that owns the main
''' window and runs every step as AutoCAD's main thread does, SyteTro loaded once through
''' IExtensionApplication.Initialize, and MelroVan's messages delivered through Mono's window dispatch.
''' </summary>
Public Class Host
    Public Const WM_SETFOCUS As Integer = &H7
    Public Const WM_COPYDATA As Integer = &H4A
    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "SyteTro.Tests." & Path.GetRandomFileName())
    Private Shared ReadOnly work As New BlockingCollection(Of Action)
    Public Shared FirstDocument As Document
    Public Shared HandleFileAfterInitialize As Boolean

    Shared Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder)
        Dim ui As New Thread(Sub()
                                 For Each item In work.GetConsumingEnumerable()
                                     item()
                                 Next
                             End Sub) With {.IsBackground = True}
        ui.Start()
    End Sub

    Private Shared Sub Start()
        FirstDocument = Application.DocumentManager.Open(Drawing("layer 0"))
        Call New Loader().Initialize()
        HandleFileAfterInitialize = File.Exists(HandleFile)
    End Sub

    ''' <summary>Runs the step on the window's thread, after loading SyteTro once, and returns when it has ended.</summary>
    Public Shared Sub Run(action As Action)
        Dim done As New TaskCompletionSource(Of Boolean)
        work.Add(Sub()
                     Try
                         If FirstDocument Is Nothing Then Start()
                         action()
                         done.SetResult(True)
                     Catch ex As Exception
                         done.SetException(ex)
                     End Try
                 End Sub)
        done.Task.GetAwaiter().GetResult()
    End Sub

    ''' <summary>SyteTro's plan folder, under the temporary LocalApplicationData.</summary>
    Public Shared ReadOnly Property PlanFolder As String
        Get
            Return CommonConstant.CADLayerPlanPath
        End Get
    End Property

    Public Shared ReadOnly Property HandleFile As String
        Get
            Return Path.Combine(CommonConstant.CADHandlePath, Application.MainWindow.Handle.ToString())
        End Get
    End Property

    ''' <summary>A drawing file in the stand-in's text format, one item a line.</summary>
    Public Shared Function Drawing(ParamArray lines As String()) As String
        Dim file = Path.Combine(Folder, Path.GetRandomFileName() & ".dwg")
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>As MelroVan's MessageHelper.ToString lays out a message.</summary>
    Public Shared Function Message(title As String, type As Integer, filePath As String) As String
        Return title & CommonConstant.ApiSplit & type & CommonConstant.ApiSplit & filePath & CommonConstant.ApiSplit & ""
    End Function

    ''' <summary>
    ''' Delivers the message to the main window, with a COPYDATASTRUCT filled as MelroVan's
    ''' WinAPI.SendCopyData fills it, then lets what the message queued run.
    ''' </summary>
    Public Shared Sub Send(msg As Integer, Optional data As String = Nothing)
        Run(Sub()
                Dim lParam = IntPtr.Zero
                If data IsNot Nothing Then
                    Dim cds As New CopyDataHelper.COPYDATASTRUCT With {.dwData = New IntPtr(99), .lpData = data,
                        .cbData = Text.Encoding.UTF8.GetBytes(data).Length + 1}
                    lParam = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
                    Marshal.StructureToPtr(cds, lParam, False)
                End If
                Dim xplat = GetType(Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.XplatUI")
                Dim send = xplat.GetMethods(BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).
                    First(Function(m) m.Name = "SendMessage" AndAlso m.GetParameters().Length = 4)
                send.Invoke(Nothing, {Application.MainWindow.Handle, [Enum].ToObject(send.GetParameters()(1).ParameterType, msg), IntPtr.Zero, lParam})
                If lParam <> IntPtr.Zero Then Marshal.FreeHGlobal(lParam)
                Windows.Forms.Application.DoEvents()
            End Sub)
    End Sub

    ''' <summary>Opens the target drawing with the user's input queued and sends MelroVan's insert.</summary>
    Public Shared Function Insert(target As String, library As String, ParamArray input As Object()) As Database
        Dim doc As Document = Nothing
        Run(Sub()
                doc = Application.DocumentManager.Open(target)
                For Each item In input
                    doc.Editor.Input.Enqueue(item)
                Next
            End Sub)
        Send(WM_COPYDATA, Message("MelroVan", 1, library))
        Return doc.Database
    End Function

    Public Shared Function Lines(db As Database) As String()
        Return db.ToString().Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function
End Class

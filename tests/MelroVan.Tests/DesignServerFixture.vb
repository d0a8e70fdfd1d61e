Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the design server stand-in (stubs/DesignServer) on a free loopback port over a fresh data
''' folder holding a few drawings, a render set, tags, a banner and twelve layer plans, and points
''' CommonConstant.ServerSite at it.
''' </summary>
Public Class DesignServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder under the temp path, named with a GUID in "N" form.
    ''' </summary>
    Public ReadOnly Data As String = Path.Combine(Path.GetTempPath(), "DesignServer" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Site As String
    ''' <summary>
    ''' Kept so tests can call SetPaid and Dispose can stop it.
    ''' </summary>
    Public ReadOnly Server As DesignServer.Server

    Public Sub New()
        ' ApiTests depend on these records. Only bed has both tags 3 and 7 and recommend=1, vip=1
        ' marks the VIP drawing, and cot, king and vip each carry a single tag.
        Drawing("Beds\Single\bed", "tag=3|7", "recommend=1")
        Drawing("Beds\Single\cot", "tag=7")
        Drawing("Beds\Double\king", "tag=3")
        Drawing("Beds\Single\vip", "tag=3", "vip=1")
        ' tags.txt lines read "id|name".
        File.WriteAllText(Path.Combine(Data, "tags.txt"), "3|Wood" & vbLf & "7|Metal")
        Directory.CreateDirectory(Path.Combine(Data, "Render", "Living", "Sunny"))
        File.WriteAllText(Path.Combine(Data, "Render", "Living", "Sunny", "cover.jpg"), "cover")
        File.WriteAllText(Path.Combine(Data, "Render", "Living", "Sunny", "a.jpg"), "image a")
        Directory.CreateDirectory(Path.Combine(Data, "Marquee"))
        ' One banner line of "style|arg|image file"; the image file is never written, since only
        ' its address is checked.
        File.WriteAllText(Path.Combine(Data, "Marquee", "marquee.txt"), "1|https://news.example/|spring sale.png")
        Directory.CreateDirectory(Path.Combine(Data, "LayerPlans"))
        ' The "00" format gives Plan01 to Plan12. Each file carries "plan i" as an XML comment
        ' plus writer and writerid attributes, which make up the layer-plan list lines.
        For i = 1 To 12
            File.WriteAllText(Path.Combine(Data, "LayerPlans", "Plan" & i.ToString("00") & ".xml"),
                              "<?xml version=""1.0""?><!--plan " & i & "--><configuration writer=""ann"" writerid=""4""><layer olayer=""A"" tlayer=""B"" /></configuration>")
        Next
        ' HttpListener needs a fixed port in its prefix, so a TcpListener on port 0 gets a free
        ' one from the system and is stopped to release it.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Server = New DesignServer.Server(Port, Data)
        Server.Start()
        Site = "http://127.0.0.1:" & Port
        CommonConstant.ServerSite = Site
    End Sub

    ''' <summary>
    ''' Writes AutoCAD\(name).dwg and its record.
    ''' </summary>
    Private Sub Drawing(ByVal Name As String, ByVal ParamArray Record() As String)
        ' Names are written with backslashes and converted to the platform's separator.
        Dim F As String = Path.Combine(Data, "AutoCAD", Name.Replace("\"c, Path.DirectorySeparatorChar))
        Directory.CreateDirectory(Path.GetDirectoryName(F))
        File.WriteAllText(F & ".dwg", "drawing " & Name)
        File.WriteAllText(F & ".png", "thumbnail " & Name)
        ' Each record line, such as "tag=3|7", becomes one line of the drawing's .txt file.
        File.WriteAllLines(F & ".txt", Record)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes GetContext throw, which ends the server's Listen loop before
        ' the folder is deleted.
        Server.Stop()
        Directory.Delete(Data, True)
    End Sub
End Class

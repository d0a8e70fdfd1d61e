' Stand-in for MelroVan's design server (the web site at CommonConstant.ServerSite, which cannot be
' had). It answers exactly the calls of MelroVan's API classes from a data folder: the drawings,
' render sets, layer plans and banners stored there, and the accounts, favourites, comments and
' feedback that it keeps there. Its sign-in is a plain stand-in: any name signs in, and an account
' is neither VIP nor company unless a test's own call to SetPaid says so.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web

Partial Public Class Server
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Data As String
    Private ReadOnly DataLock As New Object

    Public Sub New(ByVal Port As Integer, ByVal DataFolder As String)
        Data = Path.GetFullPath(DataFolder)
        Directory.CreateDirectory(Data)
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
    End Sub

    Public Sub Start()
        Listener.Start()
        Dim T As New Thread(AddressOf Listen) With {.IsBackground = True}
        T.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    Private Sub Listen()
        Do
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Answer(Context))
        Loop
    End Sub

    ''' <summary>
    ''' Fields come from the query string and, for a form post, from the body. A text answer goes out
    ''' as UTF-8, bytes as they are, and Nothing as 404.
    ''' </summary>
    Private Sub Answer(ByVal Context As HttpListenerContext)
        Dim Result As Object = Nothing
        Try
            Dim Req = Context.Request
            Dim Raw As String = Req.RawUrl
            Dim Q As Integer = Raw.IndexOf("?"c)
            Dim Form As NameValueCollection = HttpUtility.ParseQueryString(If(Q < 0, "", Raw.Substring(Q + 1)))
            Dim Body As Byte()
            Using Mem As New MemoryStream
                Req.InputStream.CopyTo(Mem)
                Body = Mem.ToArray()
            End Using
            If (Req.ContentType & "").StartsWith("application/x-www-form-urlencoded") Then
                Form.Add(HttpUtility.ParseQueryString(Encoding.UTF8.GetString(Body)))
            End If
            SyncLock DataLock
                Result = Route(HttpUtility.UrlDecode(If(Q < 0, Raw, Raw.Substring(0, Q))), Form, Body, Req.Url.GetLeftPart(UriPartial.Authority))
            End SyncLock
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            Result = "0"
        End Try
        Try
            Dim Bytes As Byte() = If(TypeOf Result Is String, Encoding.UTF8.GetBytes(CStr(Result)), Result)
            If Bytes Is Nothing Then
                Context.Response.StatusCode = 404
                Bytes = New Byte() {}
            End If
            Context.Response.ContentLength64 = Bytes.Length
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function Route(ByVal Address As String, ByVal F As NameValueCollection, ByVal Body As Byte(), ByVal Host As String) As Object
        Dim A As String = Address.ToLower()
        If A.StartsWith("/melrovan/files/") Then Return ServeFile(Address.Substring(16), F)
        Select Case A
            Case "/melrovan/api/feedback.ashx" : Return Feedback(F)
            Case "/melrovan/api/login.ashx" : Return Login(F("name"))
            Case "/melrovan/api/marquee.ashx" : Return Marquee(Host)
            Case "/melrovan/api/comments.ashx" : Return Comments(F("id"))
            Case "/melrovan/api/addcomment.ashx" : Return AddComment(F)
            Case "/melrovan/api/autocad/addfav.ashx" : Return SetFav(F, FindDrawing(F("id")) IsNot Nothing, True)
            Case "/melrovan/api/autocad/removefav.ashx" : Return SetFav(F, FindDrawing(F("id")) IsNot Nothing, False)
            Case "/melrovan/api/render/addfav.ashx" : Return SetFav(F, FindSet(F("id")) IsNot Nothing, True)
            Case "/melrovan/api/render/removefav.ashx" : Return SetFav(F, FindSet(F("id")) IsNot Nothing, False)
            Case "/melrovan/api/autocad/categories.ashx" : Return Categories()
            Case "/melrovan/api/autocad/tags.ashx" : Return String.Join(vbLf, ReadLines("tags.txt"))
            Case "/melrovan/api/autocad/list.ashx" : Return DrawingList(F)
            Case "/melrovan/api/autocad/image.ashx" : Return DrawingImage(F("id"))
            Case "/melrovan/api/autocad/download.ashx" : Return Download(F)
            Case "/melrovan/api/autocad/putin.ashx" : Return PutDrawing(F, Body)
            Case "/melrovan/api/autocad/editin.ashx" : Return EditDrawing(F)
            Case "/melrovan/api/autocad/changekind.ashx" : Return ChangeKind(F)
            Case "/melrovan/api/autocad/delete.ashx" : Return DeleteDrawing(F)
            Case "/melrovan/api/autocad/layerplans.ashx" : Return LayerPlans(CInt(F("page")))
            Case "/melrovan/api/autocad/layerplan.ashx" : Return LayerPlan(F("id"))
            Case "/melrovan/api/render/list.ashx" : Return SetList(F)
            Case "/melrovan/api/render/images.ashx" : Return SetImages(F("id"), Host)
            Case "/melrovan/api/render/cover.ashx" : Return SetCover(F("id"))
            Case "/melrovan/api/render/putin.ashx" : Return PutSet(F)
            Case "/melrovan/api/render/editin.ashx" : Return EditSet(F)
            Case "/melrovan/api/render/changecategory.ashx" : Return ChangeCategory(F)
            Case "/melrovan/api/render/delete.ashx" : Return DeleteSet(F)
        End Select
        Return Nothing
    End Function

    '------------------------------ files of the data folder ------------------------------

    Private Function ReadLines(ByVal Name As String) As List(Of String)
        Dim F As String = Path.Combine(Data, Name)
        If Not File.Exists(F) Then Return New List(Of String)
        Return File.ReadAllLines(F).Where(Function(L) L <> "").ToList()
    End Function

    Private Sub WriteLines(ByVal Name As String, ByVal Lines As IEnumerable(Of String))
        File.WriteAllLines(Path.Combine(Data, Name), Lines)
    End Sub

    Private Shared Function Enc(ByVal S As String) As String
        Return HttpUtility.UrlEncode(S)
    End Function

    ''' <summary>
    ''' A name that stays one folder or file name: "Beds" is one, "..\x" and "" are not.
    ''' </summary>
    Private Shared Function IsName(ByVal S As String) As Boolean
        Return Not String.IsNullOrEmpty(S) AndAlso S.Trim(" "c, "."c) <> "" AndAlso S.IndexOfAny(Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, "|"c}).ToArray()) < 0
    End Function

    ''' <summary>
    ''' Serves the files under Render and Marquee. Fetching a set's image with first=1 counts a view of
    ''' the set.
    ''' </summary>
    Private Function ServeFile(ByVal Relative As String, ByVal F As NameValueCollection) As Object
        Dim Full As String = Path.GetFullPath(Path.Combine(Data, Relative.Replace("\"c, "/"c)))
        If Not (Full.StartsWith(Path.Combine(Data, "Render") & Path.DirectorySeparatorChar) OrElse Full.StartsWith(Path.Combine(Data, "Marquee") & Path.DirectorySeparatorChar)) OrElse Not File.Exists(Full) Then Return Nothing
        If F("first") = "1" Then
            Dim S = Sets().FirstOrDefault(Function(E) Path.GetDirectoryName(E.File) = Path.GetDirectoryName(Full))
            If S IsNot Nothing Then Count(S)
        End If
        Return File.ReadAllBytes(Full)
    End Function

    '------------------------------ accounts, favourites, comments ------------------------------

    ''' <summary>
    ''' Paid state by UID: vip, company (1 or 0) and company name. Only a test's own call to SetPaid
    ''' sets it; every other account is unpaid.
    ''' </summary>
    Private ReadOnly Paid As New Dictionary(Of String, String())

    Public Sub SetPaid(ByVal Uid As String, ByVal Vip As Boolean, ByVal Company As Boolean, ByVal CompanyName As String)
        SyncLock DataLock
            Paid(Uid) = {If(Vip, "1", "0"), If(Company, "1", "0"), CompanyName}
        End SyncLock
    End Sub

    ''' <summary>
    ''' users.txt: "uid|name", one account a line; each account as "uid|name|vip|company|company name".
    ''' </summary>
    Private Function Users() As List(Of String())
        Return ReadLines("users.txt").Select(Function(L)
                                                 Dim S = (L & "|").Split("|"c)
                                                 Dim P As String() = Nothing
                                                 If Not Paid.TryGetValue(S(0), P) Then P = {"0", "0", ""}
                                                 Return {S(0), S(1)}.Concat(P).ToArray()
                                             End Function).ToList()
    End Function

    Private Function User(ByVal Uid As String) As String()
        Return Users().FirstOrDefault(Function(U) U(0) = Uid)
    End Function

    ''' <summary>
    ''' Any name signs in; a new name gets the next UID, unpaid.
    ''' </summary>
    Private Function Login(ByVal Name As String) As String
        If String.IsNullOrEmpty(Name) OrElse Name.IndexOfAny({"|"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return "0"
        Dim All = Users()
        Dim U = All.FirstOrDefault(Function(X) X(1) = Name)
        If U Is Nothing Then
            U = {CStr(All.Select(Function(X) CInt(X(0))).DefaultIfEmpty(0).Max() + 1), Name, "0", "0", ""}
            File.AppendAllLines(Path.Combine(Data, "users.txt"), {U(0) & "|" & U(1)})
        End If
        Return U(0) & "|" & Enc(U(1)) & "|" & U(2) & "|" & U(3) & "|" & Enc(U(4))
    End Function

    ''' <summary>
    ''' favs.txt: "uid|id" for each favourite. Drawings and render sets share one run of IDs.
    ''' </summary>
    Private Function SetFav(ByVal F As NameValueCollection, ByVal Exists As Boolean, ByVal Add As Boolean) As String
        If User(F("uid")) Is Nothing OrElse Not Exists Then Return "0"
        Dim Line As String = F("uid") & "|" & F("id")
        Dim Favs = ReadLines("favs.txt").Where(Function(L) L <> Line).ToList()
        If Add Then Favs.Add(Line)
        WriteLines("favs.txt", Favs)
        Return "1"
    End Function

    Private Function IsFav(ByVal Uid As String, ByVal ID As String) As Boolean
        Return ReadLines("favs.txt").Contains(Uid & "|" & ID)
    End Function

    ''' <summary>
    ''' comments.txt: "id|file id|uid|date|nickname|text", nickname and text url-encoded.
    ''' </summary>
    Private Function CommentLines(ByVal FileID As String) As IEnumerable(Of String())
        Return ReadLines("comments.txt").Select(Function(L) L.Split("|"c)).Where(Function(C) C(1) = FileID)
    End Function

    Private Function Comments(ByVal FileID As String) As String
        Return String.Join(vbLf, CommentLines(FileID).Select(Function(C) String.Join("|", C(0), C(2), C(3), C(4), C(5))))
    End Function

    Private Function AddComment(ByVal F As NameValueCollection) As String
        Dim U = User(F("uid"))
        If U Is Nothing OrElse String.IsNullOrEmpty(F("text")) OrElse (FindDrawing(F("id")) Is Nothing AndAlso FindSet(F("id")) Is Nothing) Then Return "0"
        Dim All = ReadLines("comments.txt")
        File.AppendAllLines(Path.Combine(Data, "comments.txt"), {String.Join("|", All.Count + 1, F("id"), U(0), Now.ToString("yyyy-MM-dd HH:mm"), Enc(U(1)), Enc(F("text")))})
        Return "1"
    End Function

    '------------------------------ feedback and banners ------------------------------

    ''' <summary>
    ''' Keeps each feedback as feedback\(time).txt, one "field: value" a line.
    ''' </summary>
    Private Function Feedback(ByVal F As NameValueCollection) As String
        If F.Count = 0 Then Return "0"
        Dim Folder As String = Path.Combine(Data, "feedback")
        Directory.CreateDirectory(Folder)
        File.WriteAllLines(Path.Combine(Folder, Now.ToString("yyyyMMddHHmmssfff") & ".txt"), F.AllKeys.Select(Function(K) K & ": " & F(K)))
        Return "1"
    End Function

    ''' <summary>
    ''' Marquee\marquee.txt: "style|arg|image file" lines, the images beside it; answered with each
    ''' image's address on this server.
    ''' </summary>
    Private Function Marquee(ByVal Host As String) As String
        Return String.Join(vbLf, ReadLines(Path.Combine("Marquee", "marquee.txt")).Select(Function(L) L.Split("|"c)).Where(Function(M) M.Length = 3).
                           Select(Function(M) M(0) & "|" & M(1) & "|" & Host & "/MelroVan/Files/Marquee/" & Uri.EscapeDataString(M(2))))
    End Function
End Class

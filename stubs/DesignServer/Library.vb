' Stand-in for MelroVan's design server: the drawings, render sets and layer plans that it keeps in
' its data folder (see Server.vb).
Imports System.Collections.Specialized

Partial Public Class Server
    ''' <summary>
    ''' A drawing (AutoCAD\Category\Kind\name.dwg) or a render set (Render\Category\Name\set.txt), with
    ''' its record: name.txt beside the drawing, the set's set.txt, "key=value" lines. For a set, File is
    ''' set.txt, so Kind is the set's name.
    ''' </summary>
    Private Class Entry
        Public File As String
        Public Record As String
        Public R As New Dictionary(Of String, String)
        Public ReadOnly Property ID As String
            Get
                Return R("id")
            End Get
        End Property
        Public ReadOnly Property Kind As String
            Get
                Return Path.GetFileName(Path.GetDirectoryName(File))
            End Get
        End Property
        Public ReadOnly Property Category As String
            Get
                Return Path.GetFileName(Path.GetDirectoryName(Path.GetDirectoryName(File)))
            End Get
        End Property
        Public Function V(ByVal Key As String, Optional ByVal DefaultValue As String = "0") As String
            Return If(R.ContainsKey(Key), R(Key).Replace(vbTab, " "), DefaultValue)
        End Function
    End Class

    Private Const PageSize As Integer = 20
    Private Const PlanPageSize As Integer = 10

    ''' <summary>
    ''' Reads an entry's record. An entry that a person put in without one gets a record with the next
    ''' ID and its file's date.
    ''' </summary>
    Private Function Load(ByVal Item As String, ByVal Record As String) As Entry
        Dim E As New Entry With {.File = Item, .Record = Record}
        If File.Exists(Record) Then
            For Each L In File.ReadAllLines(Record)
                Dim I As Integer = L.IndexOf("="c)
                If I > 0 Then E.R(L.Substring(0, I).Trim()) = L.Substring(I + 1)
            Next
        End If
        If Not E.R.ContainsKey("id") Then
            E.R("id") = NextID()
            E.R("date") = If(File.Exists(Item), IO.File.GetLastWriteTime(Item), Now).ToString("yyyy-MM-dd")
            Save(E)
        End If
        Return E
    End Function

    Private Sub Save(ByVal E As Entry)
        File.WriteAllLines(E.Record, E.R.Select(Function(P) P.Key & "=" & (P.Value & "").Replace(vbCr, " ").Replace(vbLf, " ")))
    End Sub

    ''' <summary>
    ''' lastid.txt keeps the last ID given, so that a deleted entry's ID, its comments and favourites
    ''' are never given to another.
    ''' </summary>
    Private Function NextID() As Integer
        Dim Last As Integer = CInt(Val(ReadLines("lastid.txt").FirstOrDefault()))
        WriteLines("lastid.txt", {CStr(Last + 1)})
        Return Last + 1
    End Function

    Private Function Folders(ByVal Root As String) As IEnumerable(Of String)
        Dim Full As String = Path.Combine(Data, Root)
        If Not Directory.Exists(Full) Then Return New String() {}
        Return Directory.GetDirectories(Full).OrderBy(Function(D) D, StringComparer.Ordinal)
    End Function

    Private Function Drawings() As List(Of Entry)
        Return (From Cate In Folders("AutoCAD"), Kind In Directory.GetDirectories(Cate), Dwg In Directory.GetFiles(Kind, "*.dwg")
                Select Load(Dwg, Path.ChangeExtension(Dwg, ".txt"))).ToList()
    End Function

    Private Function Sets() As List(Of Entry)
        Return (From Cate In Folders("Render"), SetDir In Directory.GetDirectories(Cate)
                Select Load(Path.Combine(SetDir, "set.txt"), Path.Combine(SetDir, "set.txt"))).ToList()
    End Function

    Private Function FindDrawing(ByVal ID As String) As Entry
        Return Drawings().FirstOrDefault(Function(E) E.ID = ID)
    End Function

    Private Function FindSet(ByVal ID As String) As Entry
        Return Sets().FirstOrDefault(Function(E) E.ID = ID)
    End Function

    Private Sub Count(ByVal E As Entry)
        E.R("clicks") = CInt(E.V("clicks")) + 1
        Save(E)
    End Sub

    Private Function WriterName(ByVal E As Entry) As String
        Dim U = User(E.V("writer"))
        Return If(U Is Nothing, "", U(1))
    End Function

    ''' <summary>
    ''' Sets the fields that PutIn and EditIn send on a record.
    ''' </summary>
    Private Sub Fill(ByVal E As Entry, ByVal F As NameValueCollection)
        For Each Key In {"tag", "info", "vip", "company", "standard", "recommend", "price", "trial"}
            If F(Key) IsNot Nothing Then E.R(Key) = F(Key)
        Next
    End Sub

    '------------------------------ drawings ------------------------------

    ''' <summary>
    ''' "category|kind", one a line: the folders under AutoCAD.
    ''' </summary>
    Private Function Categories() As String
        Return String.Join(vbLf, From Cate In Folders("AutoCAD"), Kind In Directory.GetDirectories(Cate).OrderBy(Function(D) D, StringComparer.Ordinal)
                                 Select Path.GetFileName(Cate) & "|" & Path.GetFileName(Kind))
    End Function

    ''' <summary>
    ''' The tile line that AutoCADTileClass.Parse reads.
    ''' </summary>
    Private Function DrawingLine(ByVal E As Entry, ByVal Uid As String) As String
        Dim Hash As String
        Using Hasher = Security.Cryptography.MD5.Create(), Strm = File.OpenRead(E.File)
            Hash = String.Concat(Hasher.ComputeHash(Strm).Select(Function(B) B.ToString("x2")))
        End Using
        Return String.Join(vbTab, E.ID, Path.GetFileNameWithoutExtension(E.File), E.Category & "\" & E.Kind & "\" & Path.GetFileName(E.File), E.V("tag", ""),
                           E.V("info", ""), E.V("writer"), WriterName(E), E.V("date", ""), E.V("clicks"), CommentLines(E.ID).Count(), E.V("vip"), E.V("company"),
                           E.V("standard"), E.V("recommend"), E.V("price"), E.V("trial"), Hash, If(IsFav(Uid, E.ID), "1", "0"))
    End Function

    ''' <summary>
    ''' The page count, then that page's tile lines: recommended drawings first, then the newest. A
    ''' kind keeps its drawings; tags "3|7" keep the drawings that carry both.
    ''' </summary>
    Private Function DrawingList(ByVal F As NameValueCollection) As String
        Dim Wanted = (F("tags") & "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Found = Drawings().Where(Function(E) (F("kind") & "" = "" OrElse E.Kind = F("kind")) AndAlso
                                         Wanted.All(Function(T) E.V("tag", "").Split("|"c).Contains(T))).
                                         OrderByDescending(Function(E) E.V("recommend") = "1").ThenByDescending(Function(E) CInt(E.ID)).ToList()
        Dim Pages As Integer = Math.Max(1, (Found.Count + PageSize - 1) \ PageSize)
        Dim Page As Integer = Math.Max(1, CInt(Val(F("page"))))
        Return String.Join(vbLf, {CStr(Pages)}.Concat(Found.Skip((Page - 1) * PageSize).Take(PageSize).Select(Function(E) DrawingLine(E, F("uid")))))
    End Function

    Private Function DrawingImage(ByVal ID As String) As Byte()
        Dim E = FindDrawing(ID)
        If E Is Nothing OrElse Not File.Exists(Path.ChangeExtension(E.File, ".png")) Then Return Nothing
        Return File.ReadAllBytes(Path.ChangeExtension(E.File, ".png"))
    End Function

    ''' <summary>
    ''' The drawing for a signed-in account, counted as a click; VIP drawings need a VIP or company
    ''' account, company drawings a company account.
    ''' </summary>
    Private Function Download(ByVal F As NameValueCollection) As Byte()
        Dim E = FindDrawing(F("id"))
        Dim U = User(F("uid"))
        If E Is Nothing OrElse U Is Nothing Then Return Nothing
        If E.V("vip") = "1" AndAlso U(2) <> "1" AndAlso U(3) <> "1" Then Return Nothing
        If E.V("vip") <> "1" AndAlso E.V("company") = "1" AndAlso U(3) <> "1" Then Return Nothing
        Count(E)
        Return File.ReadAllBytes(E.File)
    End Function

    ''' <summary>
    ''' Saves an uploaded drawing as AutoCAD\category\kind\name, unless one stands there already.
    ''' </summary>
    Private Function PutDrawing(ByVal F As NameValueCollection, ByVal Body As Byte()) As String
        If User(F("uid")) Is Nothing OrElse Not IsName(F("category")) OrElse Not IsName(F("kind")) OrElse Not IsName(F("name")) OrElse
            Not F("name").ToLower().EndsWith(".dwg") Then Return "0"
        Dim Folder As String = Path.Combine(Data, "AutoCAD", F("category"), F("kind"))
        Dim Target As String = Path.Combine(Folder, F("name"))
        If File.Exists(Target) Then Return "0"
        Directory.CreateDirectory(Folder)
        File.WriteAllBytes(Target, Body)
        Dim E = Load(Target, Path.ChangeExtension(Target, ".txt"))
        E.R("writer") = F("uid")
        E.R("date") = Now.ToString("yyyy-MM-dd")
        Fill(E, F)
        Save(E)
        Return "1"
    End Function

    ''' <summary>
    ''' Moves a drawing, with its record and thumbnail, into another category and kind.
    ''' </summary>
    Private Function MoveDrawing(ByVal E As Entry, ByVal Cate As String, ByVal Kind As String) As Boolean
        If E.Category = Cate AndAlso E.Kind = Kind Then Return True
        If Not IsName(Cate) OrElse Not IsName(Kind) Then Return False
        Dim Folder As String = Path.Combine(Data, "AutoCAD", Cate, Kind)
        Dim Target As String = Path.Combine(Folder, Path.GetFileName(E.File))
        If File.Exists(Target) Then Return False
        Directory.CreateDirectory(Folder)
        If File.Exists(Path.ChangeExtension(E.File, ".png")) Then File.Move(Path.ChangeExtension(E.File, ".png"), Path.ChangeExtension(Target, ".png"))
        File.Move(E.Record, Path.ChangeExtension(Target, ".txt"))
        File.Move(E.File, Target)
        E.File = Target
        E.Record = Path.ChangeExtension(Target, ".txt")
        Return True
    End Function

    Private Function EditDrawing(ByVal F As NameValueCollection) As String
        Dim E = FindDrawing(F("id"))
        If User(F("uid")) Is Nothing OrElse E Is Nothing OrElse Not MoveDrawing(E, F("category"), F("kind")) Then Return "0"
        Fill(E, F)
        Save(E)
        Return "1"
    End Function

    Private Function ChangeKind(ByVal F As NameValueCollection) As String
        Dim E = FindDrawing(F("id"))
        If User(F("uid")) Is Nothing OrElse E Is Nothing OrElse Not MoveDrawing(E, F("category"), F("kind")) Then Return "0"
        E.R("tag") = F("tag")
        Save(E)
        Return "1"
    End Function

    Private Function DeleteDrawing(ByVal F As NameValueCollection) As String
        Dim E = FindDrawing(F("id"))
        If User(F("uid")) Is Nothing OrElse E Is Nothing Then Return "0"
        File.Delete(Path.ChangeExtension(E.File, ".png"))
        File.Delete(E.Record)
        File.Delete(E.File)
        Return "1"
    End Function

    '------------------------------ layer plans ------------------------------

    ''' <summary>
    ''' LayerPlans\*.xml, as LayerTranslator saves them; a plan's ID is its place in name order.
    ''' </summary>
    Private Function Plans() As String()
        Dim Folder As String = Path.Combine(Data, "LayerPlans")
        If Not Directory.Exists(Folder) Then Return New String() {}
        Return Directory.GetFiles(Folder, "*.xml").OrderBy(Function(P) P, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' One page of "id|title|info|writer|writerId": the file name, its comment, and the root's writer
    ''' and writerid attributes. Empty past the last page.
    ''' </summary>
    Private Function LayerPlans(ByVal Page As Integer) As String
        Dim All = Plans()
        Dim Lines As New List(Of String)
        For I = Math.Max(0, (Page - 1) * PlanPageSize) To Math.Min(All.Length, Page * PlanPageSize) - 1
            Dim Doc = XDocument.Load(All(I))
            Dim Info As String = String.Join(" ", Doc.Nodes().OfType(Of XComment)().Select(Function(C) C.Value.Trim()))
            Dim Clean = Function(S As String) (S & "").Replace("|", " ").Replace(vbCr, " ").Replace(vbLf, " ")
            Lines.Add(String.Join("|", I + 1, Clean(Path.GetFileNameWithoutExtension(All(I))), Clean(Info), Clean(Doc.Root.@writer), CInt(Val(Doc.Root.@writerid))))
        Next
        Return String.Join(vbLf, Lines)
    End Function

    Private Function LayerPlan(ByVal ID As String) As Byte()
        Dim All = Plans()
        Dim I As Integer = CInt(Val(ID)) - 1
        If I < 0 OrElse I >= All.Length Then Return Nothing
        Return File.ReadAllBytes(All(I))
    End Function

    '------------------------------ render sets ------------------------------

    ''' <summary>
    ''' The tile line that RenderTileClass.Parse reads.
    ''' </summary>
    Private Function SetLine(ByVal E As Entry, ByVal Uid As String) As String
        Dim Token As String
        Using Hasher = Security.Cryptography.MD5.Create()
            Token = String.Concat(Hasher.ComputeHash(Text.Encoding.UTF8.GetBytes(E.Kind & "|" & E.ID)).Select(Function(B) B.ToString("x2")))
        End Using
        Return String.Join(vbTab, E.ID, E.Kind, E.Category, E.V("tag", ""), E.V("info", ""), E.V("writer"), WriterName(E), E.V("date", ""), E.V("clicks"),
                           CommentLines(E.ID).Count(), E.V("vip"), E.V("company"), E.V("price"), E.V("trial"), Token, If(IsFav(Uid, E.ID), "1", "0"))
    End Function

    ''' <summary>
    ''' Every set, or one writer's, newest first.
    ''' </summary>
    Private Function SetList(ByVal F As NameValueCollection) As String
        Return String.Join(vbLf, Sets().Where(Function(E) F("writer") & "" = "" OrElse E.V("writer") = F("writer")).
                           OrderByDescending(Function(E) CInt(E.ID)).Select(Function(E) SetLine(E, F("uid"))))
    End Function

    Private Function Images(ByVal E As Entry) As String()
        Return Directory.GetFiles(Path.GetDirectoryName(E.File)).Where(Function(P) {".jpg", ".jpeg", ".png"}.Contains(Path.GetExtension(P).ToLower())).
            OrderBy(Function(P) P, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' The addresses of a set's images on this server.
    ''' </summary>
    Private Function SetImages(ByVal ID As String, ByVal Host As String) As String
        Dim E = FindSet(ID)
        If E Is Nothing Then Return ""
        Return String.Join(vbLf, Images(E).Select(Function(P) Host & "/MelroVan/Files/Render/" & Uri.EscapeDataString(E.Category) & "/" &
                                                      Uri.EscapeDataString(E.Kind) & "/" & Uri.EscapeDataString(Path.GetFileName(P))))
    End Function

    ''' <summary>
    ''' cover.jpg, or the set's first image.
    ''' </summary>
    Private Function SetCover(ByVal ID As String) As Byte()
        Dim E = FindSet(ID)
        If E Is Nothing Then Return Nothing
        Dim Cover = Images(E).OrderByDescending(Function(P) Path.GetFileName(P).ToLower() = "cover.jpg").FirstOrDefault()
        Return If(Cover Is Nothing, Nothing, File.ReadAllBytes(Cover))
    End Function

    ''' <summary>
    ''' Publishes the set Render\category\name; its images are put in that folder.
    ''' </summary>
    Private Function PutSet(ByVal F As NameValueCollection) As String
        If User(F("uid")) Is Nothing OrElse Not IsName(F("category")) OrElse Not IsName(F("name")) Then Return "0"
        Dim Folder As String = Path.Combine(Data, "Render", F("category"), F("name"))
        If Directory.Exists(Folder) Then Return "0"
        Directory.CreateDirectory(Folder)
        Dim E = Load(Path.Combine(Folder, "set.txt"), Path.Combine(Folder, "set.txt"))
        E.R("writer") = F("uid")
        Fill(E, F)
        Save(E)
        Return "1"
    End Function

    Private Function EditSet(ByVal F As NameValueCollection) As String
        Dim E = FindSet(F("id"))
        If User(F("uid")) Is Nothing OrElse E Is Nothing Then Return "0"
        Fill(E, F)
        Save(E)
        Return "1"
    End Function

    Private Function ChangeCategory(ByVal F As NameValueCollection) As String
        Dim E = FindSet(F("id"))
        If User(F("uid")) Is Nothing OrElse E Is Nothing OrElse Not IsName(F("newcategory")) Then Return "0"
        Dim Target As String = Path.Combine(Data, "Render", F("newcategory"), E.Kind)
        If Directory.Exists(Target) Then Return "0"
        Directory.CreateDirectory(Path.GetDirectoryName(Target))
        Directory.Move(Path.GetDirectoryName(E.File), Target)
        Return "1"
    End Function

    Private Function DeleteSet(ByVal F As NameValueCollection) As String
        Dim E = FindSet(F("id"))
        If User(F("uid")) Is Nothing OrElse E Is Nothing Then Return "0"
        Directory.Delete(Path.GetDirectoryName(E.File), True)
        Return "1"
    End Function
End Class

' Stand-in for AutoCAD's Database (acdbmgd): a drawing in memory, read from the plain text drawing
' file described below. Real DWG is not read.
'
' Drawing file: one item a line, fields split by blanks, names without blanks; "#" starts a comment.
'   layer NAME                          a layer ("0" always exists; a layer an entity names is made too)
'   block NAME                          a block definition: the entity lines up to "end" are its own
'   layout NAME                         a paper-space layout: the entity lines up to "end" are on it
'   end
'   circle LAYER X,Y[,Z] RADIUS
'   insert LAYER BLOCK X,Y[,Z] [SCALE [ROTATION]]   a block reference; angles are in radians
'   viewport LAYER NUMBER CUSTOMSCALE   a floating viewport of a layout
'   set NAME VALUE                      the state the drawing opens in: CTAB (Model, the default, or
'                                       a layout's name), CVPORT (1 is a layout's paper space; 2 by
'                                       default), CANNOSCALEVALUE (1), VIEWTWIST (0)
' Entity lines outside a block or layout are in model space. ToString writes the same format.
Imports System.Globalization
Imports System.IO
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Class Database
        Implements IDisposable
        Friend ReadOnly Objects As New List(Of DBObject)
        Friend OpenTransactions As Integer
        Private ReadOnly layers As New LayerTable
        Private ReadOnly blocks As New BlockTable
        Private ReadOnly modelSpace As BlockTableRecord
        ''' <summary>CTAB, CVPORT, CANNOSCALEVALUE and VIEWTWIST, named in any case.</summary>
        Friend ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"CTAB", "Model"}, {"CVPORT", 2}, {"CANNOSCALEVALUE", 1.0}, {"VIEWTWIST", 0.0}}

        ''' <summary>Raised for every object appended to this drawing.</summary>
        Public Event ObjectAppended As ObjectEventHandler

        ''' <summary>Every drawing starts with its tables, layer "0" and model space.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            For Each table As SymbolTable In {layers, blocks}
                table.Attach(Me)
                Objects.Add(table)
            Next
            Append(layers, New LayerTableRecord With {.Name = "0"})
            modelSpace = New BlockTableRecord With {.Name = "*Model_Space", .LayoutName = "Model"}
            Append(blocks, modelSpace)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return layers.ObjectId
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return blocks.ObjectId
            End Get
        End Property
        ''' <summary>True while model space is the current tab.</summary>
        Public ReadOnly Property TileMode As Boolean
            Get
                Return String.Equals(CStr(SystemVariables("CTAB")), "Model", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Friend ReadOnly Property InPaperSpace As Boolean
            Get
                Return Not TileMode AndAlso CInt(SystemVariables("CVPORT")) = 1
            End Get
        End Property
        ''' <summary>The current layout's paper space, or model space (also through a floating viewport).</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                If Not InPaperSpace Then Return modelSpace.ObjectId
                Return Layouts.First(Function(b) String.Equals(b.LayoutName, CStr(SystemVariables("CTAB")), StringComparison.OrdinalIgnoreCase)).ObjectId
            End Get
        End Property
        ''' <summary>Model space and the paper space of each layout.</summary>
        Friend ReadOnly Property Layouts As IEnumerable(Of BlockTableRecord)
            Get
                Return blocks.Records.Cast(Of BlockTableRecord).Where(Function(b) b.LayoutName IsNot Nothing)
            End Get
        End Property

        Friend Sub Append(owner As DBObject, obj As DBObject)
            owner.Items.Add(obj)
            obj.Attach(Me)
            obj.WriteOpen = True
            Objects.Add(obj)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(obj))
        End Sub

        Friend Function OwnerOf(obj As DBObject) As DBObject
            Return Objects.First(Function(o) o.Items IsNot Nothing AndAlso o.Items.Contains(obj))
        End Function

        Private Function GetLayer(name As String) As LayerTableRecord
            If Not layers.Has(name) Then Append(layers, New LayerTableRecord With {.Name = name})
            Return DirectCast(layers.Find(name), LayerTableRecord)
        End Function

        ''' <summary>The block of that name, made empty when missing.</summary>
        Friend Function GetBlock(name As String) As BlockTableRecord
            If Not blocks.Has(name) Then Append(blocks, New BlockTableRecord With {.Name = name})
            Return DirectCast(blocks.Find(name), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Copies the source's model space into a new block of that name, and the source's layers and
        ''' block definitions that this drawing lacks. The source stays as it is.
        ''' </summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            Dim block As New BlockTableRecord With {.Name = blockName}
            Append(blocks, block)
            For Each layer In dataBase.layers.Records
                GetLayer(layer.Name)
            Next
            Dim definitions = dataBase.blocks.Records.Cast(Of BlockTableRecord).Where(Function(b) b.LayoutName Is Nothing).
                Where(Function(b) Not blocks.Has(b.Name)).ToList()
            For Each b In definitions
                GetBlock(b.Name)
            Next
            For Each b In definitions
                CopyEntities(b, GetBlock(b.Name))
            Next
            CopyEntities(dataBase.modelSpace, block)
            Return block.ObjectId
        End Function

        Private Sub CopyEntities(source As BlockTableRecord, target As BlockTableRecord)
            For Each e In source.Entities
                Append(target, e.Copy(Me))
            Next
        End Sub

        ''' <summary>Drops from the collection every id that is still referenced.</summary>
        Public Sub Purge(ids As ObjectIdCollection)
            Dim live = blocks.Records.SelectMany(Function(b) DirectCast(b, BlockTableRecord).Entities).ToList()
            For Each id In ids.ToList()
                Dim used As Boolean
                If TypeOf id.Target Is LayerTableRecord Then
                    Dim name = DirectCast(id.Target, LayerTableRecord).Name
                    used = name = "0" OrElse live.Any(Function(e) String.Equals(e.Layer, name, StringComparison.OrdinalIgnoreCase))
                ElseIf TypeOf id.Target Is BlockTableRecord Then
                    used = DirectCast(id.Target, BlockTableRecord).LayoutName IsNot Nothing OrElse
                        live.OfType(Of BlockReference).Any(Function(r) r.BlockTableRecord.Target Is id.Target)
                End If
                If used Then ids.Remove(id)
            Next
        End Sub

        ''' <summary>Reads a drawing file (format at the top of this file) into this drawing.</summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileShare, allowCPConversion As Boolean, password As String)
            Dim space As BlockTableRecord = modelSpace
            For Each raw In File.ReadAllLines(fileName)
                Dim f = raw.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length = 0 OrElse f(0).StartsWith("#") Then Continue For
                Dim entity As Entity = Nothing
                Select Case f(0).ToLowerInvariant()
                    Case "layer"
                        GetLayer(f(1))
                    Case "block"
                        space = GetBlock(f(1))
                    Case "layout"
                        space = GetBlock("*Paper_Space" & Layouts.Count())
                        space.LayoutName = f(1)
                    Case "end"
                        space = modelSpace
                    Case "set"
                        SystemVariables(f(1)) = Convert.ChangeType(f(2), SystemVariables(f(1)).GetType(), CultureInfo.InvariantCulture)
                    Case "circle"
                        entity = New Circle With {.Center = Point3d.Parse(f(2)), .Radius = Dbl(f(3))}
                    Case "insert"
                        entity = New BlockReference(Point3d.Parse(f(3)), GetBlock(f(2)).ObjectId) With {
                            .ScaleFactors = New Geometry.Scale3d(If(f.Length > 4, Dbl(f(4)), 1)),
                            .Rotation = If(f.Length > 5, Dbl(f(5)), 0)}
                    Case "viewport"
                        entity = New Viewport With {.Number = CInt(f(2)), .CustomScale = Dbl(f(3))}
                    Case Else
                        Throw New InvalidDataException(fileName & ": unknown line """ & raw & """")
                End Select
                If entity IsNot Nothing Then
                    entity.Layer = GetLayer(f(1)).Name
                    Append(space, entity)
                End If
            Next
            For Each o In Objects
                o.WriteOpen = False
            Next
        End Sub

        ''' <summary>The drawing lives in memory only: disposing it drops its objects.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Objects.Clear()
        End Sub

        ''' <summary>The whole file was read by ReadDwgFile, so there is nothing left to load.</summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>The drawing in its file format, model space first.</summary>
        Public Overrides Function ToString() As String
            Dim text As New Text.StringBuilder
            For Each layer In layers.Records
                text.AppendLine("layer " & layer.Name)
            Next
            For Each b As BlockTableRecord In blocks.Records.OrderBy(Function(r) If(r Is modelSpace, 0, 1))
                If b IsNot modelSpace Then text.AppendLine(If(b.LayoutName Is Nothing, "block " & b.Name, "layout " & b.LayoutName))
                For Each e In b.Entities
                    text.AppendLine(e.ToString())
                Next
                If b IsNot modelSpace Then text.AppendLine("end")
            Next
            Return text.ToString()
        End Function

        Private Shared Function Dbl(text As String) As Double
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function
        Friend Shared Function Num(value As Double) As String
            Return Math.Round(value, 6).ToString(CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

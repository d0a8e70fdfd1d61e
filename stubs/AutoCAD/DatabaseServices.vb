' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices (acdbmgd): a drawing held in memory, with
' only the types and members that SyteTro calls, written from those calls. The drawing file format
' is described in DrawingFile.vb.
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        Start = 0
        LayerName = 8
        LayoutName = 410
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>Names an object of a drawing. The default value is the null id.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property
        ''' <summary>False for the null id and for an object whose appending was rolled back.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.Database IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.IsErased
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
    End Class

    Public Class ObjectEventArgs
        Inherits EventArgs
        Public ReadOnly Property DBObject As DBObject
        Public Sub New(obj As DBObject)
            DBObject = obj
        End Sub
    End Class

    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)

    Public MustInherit Class DBObject
        Implements IDisposable
        Private _database As Database
        Private _erased As Boolean
        Friend WriteOpen As Boolean
        ''' <summary>The records of a table or the entities of a block, in order; Nothing for others.</summary>
        Friend Items As List(Of DBObject)

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(_database Is Nothing, Nothing, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return _erased
            End Get
        End Property

        Friend Sub Attach(db As Database)
            _database = db
        End Sub

        Friend Sub AssertWrite()
            If _database IsNot Nothing AndAlso Not WriteOpen Then Throw New InvalidOperationException("eNotOpenForWrite")
        End Sub

        Public Sub UpgradeOpen()
            WriteOpen = True
        End Sub
        Public Sub DowngradeOpen()
            WriteOpen = False
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub
        ''' <summary>Erasing a block definition erases the entities it holds.</summary>
        Public Sub [Erase](erasing As Boolean)
            AssertWrite()
            SetErased(erasing)
        End Sub
        Private Sub SetErased(erasing As Boolean)
            _erased = erasing
            If Items IsNot Nothing Then
                For Each item In Items
                    item.SetErased(erasing)
                Next
            End If
        End Sub

        ''' <summary>A copy of this object's state for a transaction to restore.</summary>
        Friend Function Snapshot() As DBObject
            Dim copy = DirectCast(MemberwiseClone(), DBObject)
            If Items IsNot Nothing Then copy.Items = New List(Of DBObject)(Items)
            Return copy
        End Function
        Friend Sub Restore(saved As DBObject)
            Dim t = Me.GetType()
            While t IsNot GetType(Object)
                For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    f.SetValue(Me, f.GetValue(saved))
                Next
                t = t.BaseType
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    ''' <summary>A block definition; model space and each layout are blocks too.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        ''' <summary>The layout's name for model space ("Model") and paper-space blocks, else Nothing.</summary>
        Friend LayoutName As String
        Public Sub New()
            Items = New List(Of DBObject)
        End Sub
        Public Function AppendEntity(entity As Entity) As ObjectId
            AssertWrite()
            Database.Append(Me, entity)
            Return entity.ObjectId
        End Function
        ''' <summary>The ids of the entities that are not erased.</summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Items.Where(Function(o) Not o.IsErased).Select(Function(o) o.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Friend ReadOnly Property Entities As IEnumerable(Of Entity)
            Get
                Return Items.Where(Function(o) Not o.IsErased).Cast(Of Entity)()
            End Get
        End Property
    End Class

    ''' <summary>The records of a table that are not erased, found by name in any case.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Public Sub New()
            Items = New List(Of DBObject)
        End Sub
        Friend Function Find(name As String) As SymbolTableRecord
            Return Records.FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Friend ReadOnly Property Records As IEnumerable(Of SymbolTableRecord)
            Get
                Return Items.Where(Function(o) Not o.IsErased).Cast(Of SymbolTableRecord)()
            End Get
        End Property
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Public Function Add(record As SymbolTableRecord) As ObjectId
            AssertWrite()
            Database.Append(Me, record)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Private _layer As String = "0"
        Public Property Layer As String
            Get
                Return _layer
            End Get
            ' In a drawing, the layer must be one of its layers, as AutoCAD requires.
            Set(value As String)
                AssertWrite()
                If Database IsNot Nothing AndAlso Not DirectCast(Database.LayerTableId.Target, LayerTable).Has(value) Then Throw New InvalidOperationException("eKeyNotFound")
                _layer = value
            End Set
        End Property
        ''' <summary>The stand-in's database default for a new entity is layer "0".</summary>
        Public Sub SetDatabaseDefaults()
            _layer = "0"
        End Sub
        ''' <summary>There is no COM here: the ActiveX object is a .NET object, called late bound.</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                Return New AcadEntity(Me)
            End Get
        End Property
        ''' <summary>A copy for another drawing, not yet appended.</summary>
        Friend Overridable Function Copy(target As Database) As Entity
            Dim c = DirectCast(MemberwiseClone(), Entity)
            c.Attach(Nothing)
            c.WriteOpen = False
            c.Items = Nothing
            Return c
        End Function
        ''' <summary>Moves a block's entity to where a reference at pos, scale and angle puts it.</summary>
        Friend MustOverride Sub Place(pos As Point3d, scale As Double, angle As Double)
        Friend Shared Function Place(p As Point3d, pos As Point3d, scale As Double, angle As Double) As Point3d
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Return New Point3d(pos.X + scale * (p.X * c - p.Y * s), pos.Y + scale * (p.X * s + p.Y * c), pos.Z + scale * p.Z)
        End Function
    End Class

    Public Class Circle
        Inherits Entity
        Public Property Center As Point3d
        Public Property Radius As Double
        Friend Overrides Sub Place(pos As Point3d, scale As Double, angle As Double)
            Center = Place(Center, pos, scale, angle)
            Radius *= scale
        End Sub
        Public Overrides Function ToString() As String
            Return "circle " & Layer & " " & Center.ToString() & " " & Database.Num(Radius)
        End Function
    End Class

    Public Class Viewport
        Inherits Entity
        Public Property Number As Integer
        Public Property CustomScale As Double
        Friend Overrides Sub Place(pos As Point3d, scale As Double, angle As Double)
        End Sub
        Public Overrides Function ToString() As String
            Return "viewport " & Layer & " " & Number & " " & Database.Num(CustomScale)
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Private _block As ObjectId
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1)
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            _block = blockTableRecord
        End Sub
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return _block
            End Get
        End Property
        ''' <summary>The stand-in has no dynamic blocks: both give the block definition.</summary>
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return _block
            End Get
        End Property
        Public ReadOnly Property AnonymousBlockTableRecord As ObjectId
            Get
                Return _block
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return DirectCast(_block.Target, BlockTableRecord).Name
            End Get
        End Property
        Friend Overrides Function Copy(target As Database) As Entity
            Dim c = DirectCast(MyBase.Copy(target), BlockReference)
            c._block = target.GetBlock(Name).ObjectId
            Return c
        End Function
        Friend Overrides Sub Place(pos As Point3d, scale As Double, angle As Double)
            Position = Place(Position, pos, scale, angle)
            ScaleFactors = New Scale3d(ScaleFactors.X * scale)
            Rotation += angle
        End Sub
        ''' <summary>Adds copies of the block's entities, placed by this reference, to its owner space.</summary>
        Friend Function Explode() As Entity()
            Dim owner = Database.OwnerOf(Me)
            Dim parts As New List(Of Entity)
            For Each e In DirectCast(_block.Target, BlockTableRecord).Entities.ToList()
                Dim part = e.Copy(Database)
                part.Place(Position, ScaleFactors.X, Rotation)
                Database.Append(owner, part)
                parts.Add(part)
            Next
            Return parts.ToArray()
        End Function
        Public Overrides Function ToString() As String
            Return "insert " & Layer & " " & Name & " " & Position.ToString() & " " & Database.Num(ScaleFactors.X) & " " & Database.Num(Rotation)
        End Function
    End Class

    ''' <summary>What Entity.AcadObject gives in place of the ActiveX entity.</summary>
    Public Class AcadEntity
        Private ReadOnly entity As Entity
        Friend Sub New(entity As Entity)
            Me.entity = entity
        End Sub
        ''' <summary>Only a block reference explodes; its entities land in its owner space.</summary>
        Public Function Explode() As Object()
            Return DirectCast(entity, BlockReference).Explode().Select(Function(e) e.AcadObject).ToArray()
        End Function
        ''' <summary>Redraws the entity. The stand-in draws nothing, so there is nothing to refresh.</summary>
        Public Sub Update()
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database
        Friend Sub New(db As Database)
            Me.db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Return New Transaction(db)
        End Function
    End Class

    ''' <summary>Keeps the drawing's state at its start; disposed without Commit, it puts that state back.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly db As Database
        Private ReadOnly saved As Dictionary(Of DBObject, DBObject)
        Private ReadOnly savedObjects As List(Of DBObject)
        Private ended As Boolean

        Friend Sub New(db As Database)
            Me.db = db
            saved = db.Objects.ToDictionary(Function(o) o, Function(o) o.Snapshot())
            savedObjects = New List(Of DBObject)(db.Objects)
            db.OpenTransactions += 1
        End Sub

        ''' <summary>The null id, an id whose object is gone, or an erased object throws.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New ArgumentException("eNullObjectId")
            If id.IsErased Then Throw New InvalidOperationException("eWasErased")
            If mode = OpenMode.ForWrite Then id.Target.WriteOpen = True
            Return id.Target
        End Function

        ''' <summary>The object was already appended to the drawing; the transaction owns it from now.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
            Finish()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If ended Then Return
            For Each o In db.Objects.Where(Function(x) Not saved.ContainsKey(x))
                o.Attach(Nothing)
            Next
            For Each pair In saved
                pair.Key.Restore(pair.Value)
            Next
            db.Objects.Clear()
            db.Objects.AddRange(savedObjects)
            Finish()
        End Sub

        ''' <summary>The outermost transaction closes every object it opened.</summary>
        Private Sub Finish()
            ended = True
            db.OpenTransactions -= 1
            If db.OpenTransactions = 0 Then
                For Each o In db.Objects
                    o.WriteOpen = False
                Next
            End If
        End Sub
    End Class
End Namespace

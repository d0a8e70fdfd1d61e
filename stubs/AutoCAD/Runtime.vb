' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime, Geometry, GraphicsInterface and Internal namespaces:
' only the types and members that SyteTro calls, written from those calls.
Namespace Autodesk.AutoCAD.Runtime
    ''' <summary>What the host calls on a loaded plug-in's class.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        NoHistory = &H4
        NoBlockEditor = &H100
        NoActionRecording = &H200
    End Enum

    ''' <summary>Marks a method as the command of that name; Document.SendStringToExecute finds it.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    Public Class RXObject
        Public Shared Function GetClass(type As Type) As RXClass
            Return New RXClass(type)
        End Function
    End Class

    Public Class RXClass
        Private ReadOnly type As Type
        Friend Sub New(type As Type)
            Me.type = type
        End Sub
        ''' <summary>The entity name that selection filters match under DxfCode.Start.</summary>
        Public ReadOnly Property DxfName As String
            Get
                If type Is GetType(DatabaseServices.BlockReference) Then Return "INSERT"
                Return type.Name.ToUpperInvariant()
            End Get
        End Property
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        ''' <summary>Reads "x,y" or "x,y,z".</summary>
        Public Shared Function Parse(text As String) As Point3d
            Dim v = text.Split(","c).Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray()
            Return New Point3d(v(0), v(1), If(v.Length > 2, v(2), 0))
        End Function
        Public Overrides Function ToString() As String
            Return DatabaseServices.Database.Num(X) & "," & DatabaseServices.Database.Num(Y) & "," & DatabaseServices.Database.Num(Z)
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(factor As Double)
            X = factor
            Y = factor
            Z = factor
        End Sub
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface
    ''' <summary>What a jig draws its preview on. There is no screen, so drawing only succeeds.</summary>
    Public Class WorldDraw
        Public ReadOnly Property Geometry As New WorldGeometry
    End Class

    Public Class WorldGeometry
        Public Function Draw(value As DatabaseServices.Entity) As Boolean
            Return value IsNot Nothing
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Internal
    Public Class Utils
        ''' <summary>True on a layout while no floating viewport is active (CVPORT 1).</summary>
        Public Shared Function IsInPaperSpace() As Boolean
            Dim db = ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
            Return db.InPaperSpace
        End Function

        ''' <summary>The stand-in's drawing view is its main window, which already takes the input.</summary>
        Public Shared Sub SetFocusToDwgView()
        End Sub
    End Class
End Namespace

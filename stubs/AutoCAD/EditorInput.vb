' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput (acmgd): selection over the layouts and jigs
' fed by the points that the host queues, with only what SyteTro calls.
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        None = 5000
        OK = 5100
        [Error] = -5001
        Cancel = -5002
    End Enum

    Public Enum SamplerStatus
        OK
        NoChange
        Cancel
    End Enum

    <Flags>
    Public Enum UserInputControls
        NullResponseAccepted = &H8
        Accept3dCoordinates = &H80
    End Enum

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Friend Sub New(status As PromptStatus)
            Me.Status = status
        End Sub
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, value As Point3d)
            MyBase.New(status)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status)
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()
        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class JigPromptPointOptions
        Public Property Message As String
        Public Property UserInputControls As UserInputControls
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    ''' <summary>Answers the jig's prompt with the input that the editor is feeding it.</summary>
    Public Class JigPrompts
        Private ReadOnly point As Point3d
        Friend Sub New(point As Point3d)
            Me.point = point
        End Sub
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Return New PromptPointResult(PromptStatus.OK, point)
        End Function
    End Class

    Public MustInherit Class DrawJig
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected MustOverride Function WorldDraw(draw As GraphicsInterface.WorldDraw) As Boolean
        Friend Function Sample(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function
        Friend Function Draw() As Boolean
            Return WorldDraw(New GraphicsInterface.WorldDraw)
        End Function
    End Class

    Public Class Editor
        Private ReadOnly document As Document
        Friend Sub New(document As Document)
            Me.document = document
        End Sub

        ''' <summary>Writes to the command line, which is the console here.</summary>
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ''' <summary>What the user gives next: each Point3d moves the cursor there, the last one is picked;
        ''' Nothing is a cancel. The host fills it.</summary>
        Public ReadOnly Property Input As New Queue(Of Object)

        ''' <summary>
        ''' Feeds the queued points to the jig's Sampler, drawing after each OK. OK once the input
        ''' ends after a point; Cancel when it ends with none, or on a cancel.
        ''' </summary>
        Public Function Drag(jig As DrawJig) As PromptResult
            Dim picked = False
            While Input.Count > 0
                Dim item = Input.Dequeue()
                If item Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
                Select Case jig.Sample(New JigPrompts(DirectCast(item, Point3d)))
                    Case SamplerStatus.Cancel
                        Return New PromptResult(PromptStatus.Cancel)
                    Case SamplerStatus.OK
                        jig.Draw()
                End Select
                picked = True
            End While
            Return New PromptResult(If(picked, PromptStatus.OK, PromptStatus.Cancel))
        End Function

        ''' <summary>
        ''' The entities of model space and the layouts that match every value of the filter: DxfCode.Start
        ''' (entity name), LayerName and LayoutName, as wildcard patterns in any case ("*", "?", "#", "@",
        ''' and "`" before a character to take it literally). Error when nothing matches.
        ''' </summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim found As New List(Of ObjectId)
            For Each layout In document.Database.Layouts
                For Each e In layout.Entities
                    If filter.Values.All(Function(v) Matches(v, e, layout.LayoutName)) Then found.Add(e.ObjectId)
                Next
            Next
            Return New PromptSelectionResult(If(found.Count > 0, PromptStatus.OK, PromptStatus.Error), New SelectionSet(found.ToArray()))
        End Function

        Private Shared Function Matches(value As TypedValue, e As Entity, layout As String) As Boolean
            Dim text As String
            Select Case CType(value.TypeCode, DxfCode)
                Case DxfCode.Start
                    text = Runtime.RXObject.GetClass(e.GetType()).DxfName
                Case DxfCode.LayerName
                    text = e.Layer
                Case DxfCode.LayoutName
                    text = layout
                Case Else
                    Throw New NotSupportedException("DXF code " & value.TypeCode)
            End Select
            Dim pattern = Regex.Replace(CStr(value.Value), "`.|[*?#@]|[^`*?#@]+",
                Function(m)
                    Select Case m.Value
                        Case "*" : Return ".*"
                        Case "?" : Return "."
                        Case "#" : Return "[0-9]"
                        Case "@" : Return "\p{L}"
                    End Select
                    Return Regex.Escape(If(m.Value.StartsWith("`"), m.Value.Substring(1), m.Value))
                End Function)
            Return Regex.IsMatch(text, "^" & pattern & "$", RegexOptions.IgnoreCase)
        End Function
    End Class
End Namespace

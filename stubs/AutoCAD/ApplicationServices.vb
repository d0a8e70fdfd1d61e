' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices (acmgd, accoremgd): the host program's
' main window, its documents and their system variables, with only what SyteTro calls, plus Open, by
' which a host such as the example opens a drawing file.
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Private Shared window As Form
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        ''' <summary>A real Windows Forms window, made with its handle on first use.</summary>
        Public Shared ReadOnly Property MainWindow As Form
            Get
                If window Is Nothing Then
                    window = New Form With {.Text = "AutoCAD stand-in"}
                    window.CreateControl()
                    Dim unused = window.Handle
                End If
                Return window
            End Get
        End Property

        ''' <summary>The active drawing's CANNOSCALEVALUE, CTAB, CVPORT or VIEWTWIST, named in any case.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Return DocumentManager.MdiActiveDocument.Database.SystemVariables(name)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property MainWindow As Form
            Get
                Return Core.Application.MainWindow
            End Get
        End Property
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return Core.Application.DocumentManager
            End Get
        End Property
        Public Shared Function GetSystemVariable(name As String) As Object
            Return Core.Application.GetSystemVariable(name)
        End Function
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(document As Document)
            Me.Document = document
        End Sub
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    Public Class DocumentCollection
        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public Property MdiActiveDocument As Document

        ''' <summary>Opens a drawing file as a new document, which becomes the active one.</summary>
        Public Function Open(fileName As String) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            db.CloseInput(True)
            MdiActiveDocument = New Document(db)
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(MdiActiveDocument))
            Return MdiActiveDocument
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Friend Sub New(db As Database)
            Database = db
            Editor = New Editor(Me)
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        ''' <summary>
        ''' Queues the command names of the string on the main window; they run after the current window
        ''' message returns, each through the CommandMethod of that name in a loaded plug-in.
        ''' </summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Core.Application.MainWindow.BeginInvoke(New Action(
                Sub()
                    For Each name In command.Split(New Char() {" "c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                        RunCommand(name)
                    Next
                End Sub))
        End Sub

        Private Shared Sub RunCommand(name As String)
            Dim host = GetType(Document).Assembly.GetName().Name
            For Each plugin In AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) a.GetReferencedAssemblies().Any(Function(r) r.Name = host))
                For Each type In plugin.GetTypes()
                    For Each method In type.GetMethods()
                        Dim command = method.GetCustomAttribute(Of Runtime.CommandMethodAttribute)()
                        If command IsNot Nothing AndAlso String.Equals(command.GlobalName, name, StringComparison.OrdinalIgnoreCase) Then
                            method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(type)), Nothing)
                            Return
                        End If
                    Next
                Next
            Next
            Console.WriteLine("Unknown command """ & name & """.")
        End Sub
    End Class
End Namespace

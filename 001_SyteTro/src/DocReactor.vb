' Sends each object appended to a hooked document's database to AutoSwitchUtility.AddDbObject, but
' only while AllowedObjectAppended is True. AddReactors hooks the active document and then every
' document created afterwards.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices

Public Class DocReactor
    ''' <summary>
    ''' Defaults to False, so nothing is recorded until it is set; objects appended while it is
    ''' False are never seen by AutoSwitchUtility.
    ''' </summary>
    Public Shared AllowedObjectAppended As Boolean


    Public Shared Sub AddReactors()
        AddReactor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentCreated, AddressOf DocumentCreated
    End Sub

    Public Shared Sub DocumentCreated(sender As Object, e As DocumentCollectionEventArgs)
        AddReactor(e.Document)
    End Sub


    Public Shared Sub AddReactor(doc As Document)
        AddHandler doc.Database.ObjectAppended, New ObjectEventHandler(AddressOf ObjectAppended)
    End Sub

    Public Shared Sub ObjectAppended(sender As Object, e As ObjectEventArgs)
        If AllowedObjectAppended Then
            AutoSwitchUtility.AddDbObject(e.DBObject)
        End If
    End Sub

End Class

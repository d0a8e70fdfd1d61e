' Moves drawing content from newly appeared layers to other layers, using the name-to-name map in
' Settings.LayerSwitchDict. AddDbObject gathers the ids of new layers, block definitions and block
' references into shared lists. _Do later uses them all in one transaction: mapped layers have
' their entities moved, entities inside new block definitions are switched, recorded references
' are updated, and source layers that nothing still uses are purged and erased. ConfirmLayer
' creates a target layer when it is missing, and _Do always empties the lists at the end so each
' run sees only objects added since the last one.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports System.Collections.Generic

Public Class AutoSwitchUtility
    ''' <summary>
    ''' Ids are kept across calls and shared by all documents until Clear runs; each list holds an
    ''' id at most once.
    ''' </summary>
    Public Shared NewLayerIds As New List(Of ObjectId)
    Public Shared NewBlockIds As New List(Of ObjectId)
    Public Shared BlockReferenceIds As New List(Of ObjectId)

    ''' <summary>
    ''' An object that is none of the three types is ignored, and an id already listed is not added
    ''' again.
    ''' </summary>
    Public Shared Sub AddDbObject(OB As DBObject)
        If TypeOf OB Is LayerTableRecord AndAlso Not NewLayerIds.Contains(OB.ObjectId) Then
            NewLayerIds.Add(OB.ObjectId)
        End If

        If TypeOf OB Is BlockTableRecord AndAlso Not NewBlockIds.Contains(OB.ObjectId) Then
            NewBlockIds.Add(OB.ObjectId)
        End If

        If TypeOf OB Is BlockReference AndAlso Not BlockReferenceIds.Contains(OB.ObjectId) Then
            BlockReferenceIds.Add(OB.ObjectId)
        End If
    End Sub

    Public Shared Sub _Do()
        Try
            ' Work runs only when at least one new layer and at least one new block definition
            ' were recorded; otherwise the method goes straight to Clear.
            If NewLayerIds.Count <> 0 AndAlso NewBlockIds.Count <> 0 Then
                Settings.LoadSettings()
                Dim deleteList As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection()
                Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                Using acDocLock As DocumentLock = acDoc.LockDocument
                    Dim database As Database = acDoc.Database

                    Using acTrans As Transaction = database.TransactionManager.StartTransaction()

                        Dim layerTbl As LayerTable = DirectCast(acTrans.GetObject(database.LayerTableId, OpenMode.ForWrite), LayerTable)
                        ' A snapshot is iterated because ConfirmLayer can append a layer, which
                        ' may reach AddDbObject through the ObjectAppended handler and grow
                        ' NewLayerIds during the loop.
                        For Each _id As ObjectId In NewLayerIds.ToArray()
                            If _id.IsValid AndAlso Not _id.IsErased Then
                                Try
                                    Dim layerRecord = DirectCast(acTrans.GetObject(_id, OpenMode.ForRead), LayerTableRecord)
                                    Dim layer As String = layerRecord.Name
                                    If Settings.LayerSwitchDict.ContainsKey(layer) Then
                                        ' The source layer is queued for deletion before its
                                        ' entities move, so a failure inside the move still leaves
                                        ' it queued; any exception for one layer is swallowed and
                                        ' the loop goes on.
                                        deleteList.Add(_id)
                                        Dim NewLayer = Settings.LayerSwitchDict(layer)
                                        ConfirmLayer(database, acTrans, NewLayer)
                                        MoveLayerObs2OtherLayer(acDoc, database, acTrans, layer, NewLayer)
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next

                        ' Entities inside newly added block definitions are re-layered directly,
                        ' creating the target first if needed, since their layer need not be new.
                        ' An exception here skips Commit, so the transaction is discarded on
                        ' dispose.
                        For Each _Blockid As ObjectId In NewBlockIds
                            If _Blockid.IsValid AndAlso Not _Blockid.IsErased Then
                                Dim BT As BlockTableRecord = DirectCast(acTrans.GetObject(_Blockid, OpenMode.ForWrite), BlockTableRecord)

                                For Each _id As ObjectId In BT
                                    ' Every item of a block definition is an entity, so the cast
                                    ' holds; a mapped layer is created before assignment because
                                    ' setting Layer to a missing name fails.
                                    Dim Ent As Autodesk.AutoCAD.DatabaseServices.Entity = DirectCast(acTrans.GetObject(_id, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Entity)
                                    If Settings.LayerSwitchDict.ContainsKey(Ent.Layer) Then
                                        ConfirmLayer(database, acTrans, Settings.LayerSwitchDict(Ent.Layer))
                                        Ent.Layer = Settings.LayerSwitchDict(Ent.Layer)
                                    End If
                                Next
                            End If
                        Next

                        For Each pObjectId As ObjectId In BlockReferenceIds
                            If pObjectId.IsValid AndAlso Not pObjectId.IsErased Then
                                Dim pBlockReference As BlockReference = DirectCast(acTrans.GetObject(pObjectId, OpenMode.ForWrite), BlockReference)
                                Try
                                    ' Each reference is asked to update through its COM object
                                    ' after its definition's entities were re-layered; a failure
                                    ' skips only that reference.
                                    pBlockReference.AcadObject.[Update]()
                                Catch ex As Exception
                                End Try
                            End If
                        Next

                        ' Purge removes from deleteList every layer still referenced, so only
                        ' unused source layers are erased; a layer whose entities could not all be
                        ' moved stays in the drawing.
                        database.Purge(deleteList)
                        For Each _id As ObjectId In deleteList
                            Try
                                Dim layerRecord = DirectCast(acTrans.GetObject(_id, OpenMode.ForWrite), LayerTableRecord)
                                layerRecord.Erase(True)
                            Catch ex As Exception
                            End Try
                        Next
                        ' Commit is reached only if every earlier step finished without an
                        ' unhandled error; the outer catch swallows the rest, and the transaction
                        ' is then discarded.
                        acTrans.Commit()

                    End Using
                End Using
            End If

        Catch ex As Exception

        End Try
        ' Runs whether or not the work succeeded, so ids from a failed run are not retried.
        Clear()

    End Sub

    Public Shared Sub Clear()
        NewLayerIds.Clear()
        NewBlockIds.Clear()
        BlockReferenceIds.Clear()
    End Sub


    Private Shared Sub MoveLayerObs2OtherLayer(acDoc As Document, database As Database, acTrans As Transaction, OldLayer As String, NewLayer As String)
        ' Names are compared ignoring case, so a mapping such as "Wall" to "WALL" moves nothing.
        If OldLayer.ToUpper() = NewLayer.ToUpper() Then
            Return
        End If

        Dim values As New List(Of TypedValue)()
        values.Add(New TypedValue(DxfCode.LayerName, OldLayer))

        Dim filter As New SelectionFilter(values.ToArray())

        ' Every entity the editor's select-all finds on the old layer is opened for write and
        ' reassigned; when nothing matches, the status is not OK and nothing changes.
        Dim res As PromptSelectionResult = acDoc.Editor.SelectAll(filter)

        If res.Status = PromptStatus.OK Then
            Dim ObjectIdArray As ObjectId() = res.Value.GetObjectIds()

            For Each ObjectId As ObjectId In ObjectIdArray
                Dim ent As Entity = DirectCast(acTrans.GetObject(ObjectId, OpenMode.ForWrite), Entity)
                ent.Layer = NewLayer
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gathers the distinct layer names used in a block definition, recursing into nested
    ''' references and reading a dynamic block's anonymous definition rather than its base one. Null
    ''' ids are skipped, and names appear in first-seen order.
    ''' </summary>
    Private Shared Function GetBlockLayers(database As Database, actrans As Transaction, BT As BlockTableRecord) As List(Of String)
        Dim layers As List(Of String) = New List(Of String)()
        For Each _CadObjID As ObjectId In BT
            If _CadObjID.IsNull Then
                Continue For
            End If
            Dim CadEntity As Entity = DirectCast(actrans.GetObject(_CadObjID, OpenMode.ForRead), Entity)

            If Not layers.Contains(CadEntity.Layer) Then
                layers.Add(CadEntity.Layer)
            End If

            If TypeOf CadEntity Is BlockReference Then
                Dim blockReference As BlockReference = DirectCast(CadEntity, BlockReference)
                Dim BTR As BlockTableRecord
                If blockReference.IsDynamicBlock Then
                    BTR = DirectCast(actrans.GetObject(blockReference.AnonymousBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                Else
                    BTR = DirectCast(actrans.GetObject(blockReference.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                End If
                Dim tmp As List(Of String) = GetBlockLayers(database, actrans, BTR)
                For Each value As String In tmp
                    If Not layers.Contains(value) Then
                        layers.Add(value)
                    End If
                Next
            End If
        Next
        Return layers
    End Function

    ''' <summary>
    ''' The table is opened for read and upgraded only when the layer must be added, then downgraded
    ''' again. The new record has default properties besides its name, and any failure is swallowed,
    ''' so callers carry on without knowing whether the layer exists.
    ''' </summary>
    Public Shared Sub ConfirmLayer(database As Database, acTrans As Transaction, layer As String)
        Try
            Dim layerTbl As LayerTable = DirectCast(acTrans.GetObject(database.LayerTableId, OpenMode.ForRead), LayerTable)
            If Not layerTbl.Has(layer) Then

                layerTbl.UpgradeOpen()

                Dim layerTblRcd As New LayerTableRecord()

                layerTblRcd.Name = layer

                layerTbl.Add(layerTblRcd)

                acTrans.AddNewlyCreatedDBObject(layerTblRcd, True)

                layerTbl.DowngradeOpen()
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class

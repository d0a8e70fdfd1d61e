' Inserts a library drawing as an exploded copy in the current space. _Insert copies the file at
' filepath into a block definition and picks a scale. It hands the definition to InsertLibraryJig,
' which previews it at the cursor until a point is picked. It then places, explodes and erases a
' reference and tries to erase the definition. DocReactor.AllowedObjectAppended stays raised for
' the whole run, and AutoSwitchUtility._Do runs only after a successful commit.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime


Public Class Insert
    ''' <summary>
    ''' Must hold the path of a drawing file before _Insert runs; its file name without extension
    ''' becomes the block definition's name.
    ''' </summary>
    Friend Shared filepath As String = Nothing

    Friend Shared Sub _Insert()
        ' Raised before any entity is created and lowered in Finally, so it is down again whether
        ' the insert succeeds, is cancelled or fails.
        DocReactor.AllowedObjectAppended = True
        Try
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return

            Using dl As DocumentLock = doc.LockDocument
                Dim db As Database = doc.Database

                Using trans As Transaction = db.TransactionManager.StartTransaction
                    ' The side database is created with no default content and no document,
                    ' and disposed of once its contents are copied, also when reading fails.
                    Dim btrId As ObjectId
                    Using refDB As New Database(False, True)
                        refDB.ReadDwgFile(filepath, IO.FileShare.Read, True, "")
                        refDB.CloseInput(True)


                        ' Copies the whole library drawing into a new block definition, e.g.
                        ' "D:\lib\door.dwg" becomes definition "door".
                        btrId = db.Insert(IO.Path.GetFileNameWithoutExtension(filepath), refDB, True)
                    End Using

                    Dim btr As BlockTableRecord = trans.GetObject(btrId, OpenMode.ForRead)

                    Dim Scale As Double = 1
                    Dim cnt As Integer = 0
                    Dim obitem As ObjectId
                    ' Only the first entity of the library drawing is looked at. If the
                    ' drawing is empty, obitem stays null, GetObject throws, and the outer
                    ' handler ends the command with nothing inserted and says why.
                    For Each objid As ObjectId In btr
                        cnt += 1
                        If cnt > 1 Then
                            Exit For
                        Else
                            obitem = objid
                        End If
                    Next
                    Dim bdobj As DBObject = trans.GetObject(obitem, OpenMode.ForRead)
                    If TypeOf bdobj Is BlockReference Then
                        Dim blkref As BlockReference = CType(bdobj, BlockReference)
                        Dim blkdef As BlockTableRecord =
                                 CType(trans.GetObject(If(blkref.IsDynamicBlock,
                                                         blkref.DynamicBlockTableRecord,
                                                         blkref.BlockTableRecord),
                                                         OpenMode.ForRead),
                                                         BlockTableRecord)
                        ' A library whose first entity references a block ending in "_blksc" (any
                        ' case) is scaled by the inverse of the viewport scale, e.g. a 1:50
                        ' viewport gives 0.02 and a scale of 50, so it keeps the same size on
                        ' paper.
                        If blkdef.Name.ToLower.EndsWith("_blksc") Then
                            Scale = 1 / GetViewPortScale.GetCurrentScale()
                        End If
                    End If
                    Dim dw As New InsertLibraryJig

                    ' The point comes back through dw._SelectPoint, not the ByRef argument, which
                    ' is given Nothing here.
                    Dim pr As PromptResult = dw.DragMe(btrId, Nothing, Scale)

                    If pr.Status = PromptStatus.OK Then
                        Dim blkref As New BlockReference(dw._SelectPoint, btrId)
                        ' The negated view twist keeps the block upright on screen in a twisted
                        ' view, matching the jig preview.
                        blkref.Rotation = -Application.GetSystemVariable("ViewTwist")
                        blkref.ScaleFactors = New Scale3d(Scale)
                        Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)

                        Dim btrecord As BlockTableRecord = trans.GetObject(db.CurrentSpaceId,
                                         OpenMode.ForWrite)
                        ' The reference is appended and registered with the transaction first,
                        ' because its COM object exists only for an entity in the database.
                        btrecord.AppendEntity(blkref)
                        trans.AddNewlyCreatedDBObject(blkref, True)
                        ' Exploding adds the block's contents to the current space; the reference
                        ' is then erased, so only those contents stay.
                        blkref.AcadObject.Explode()
                        blkref.Erase()
                    End If
                    ' Tries to remove the now unneeded definition; if erasing fails, it stays in
                    ' the drawing and the commit still goes ahead.
                    Try
                        btr.UpgradeOpen()
                        btr.Erase(True)
                    Catch ex As System.Exception
                    End Try

                    trans.Commit()
                End Using
            End Using
            AutoSwitchUtility._Do()
        Catch ex As System.Exception
            ' A missing or unreadable file or an empty library drawing ends the command here,
            ' and the reason goes to the command line.
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & "插入失败：" & ex.Message)
        Finally
            DocReactor.AllowedObjectAppended = False
        End Try
    End Sub
End Class

''' <summary>
''' Drag preview that draws a temporary reference to the block at the cursor, with the same rotation
''' and scale the final reference gets.
''' </summary>
Public Class InsertLibraryJig
    Inherits DrawJig
    Private BlockRecID As ObjectId
    Private BlockRef As BlockReference
    Private Scale As Double = 1

    Property _SelectPoint As Point3d
    ''' <summary>
    ''' Stores the definition and scale for WorldDraw, then runs the drag; the status tells whether
    ''' a point was picked, and the point stays in _SelectPoint.
    ''' </summary>
    Public Function DragMe(BlockRecID As ObjectId, ByRef SelectPoint As Point3d, Scale As Double) As PromptResult

        Me.BlockRecID = BlockRecID
        Me.Scale = Scale

        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim pr As PromptResult = ed.Drag(Me)
        '赋值选择点
        SelectPoint = Me._SelectPoint

        Return pr
    End Function
    Protected Overrides Function Sampler(prompts As JigPrompts) As SamplerStatus
        Dim jppo As New JigPromptPointOptions("选择图块插入点")
        ' Enter is accepted, so pressing it ends the drag with a non-OK status and no insertion,
        ' instead of prompting again.
        jppo.UserInputControls = _
            UserInputControls.Accept3dCoordinates Or _
            UserInputControls.NullResponseAccepted

        Dim ppr As PromptPointResult = prompts.AcquirePoint(jppo)


        Dim newPos As Point3d = ppr.Value
        ' An unchanged point returns NoChange so the preview is not redrawn for every sample.
        If newPos = Me._SelectPoint Then Return SamplerStatus.NoChange
        Me._SelectPoint = newPos


        If ppr.Status = PromptStatus.OK Then Return SamplerStatus.OK
        Return SamplerStatus.Cancel
    End Function
    Protected Overrides Function WorldDraw(draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean
        ' A fresh reference is built per redraw and disposed after drawing, since it is never
        ' added to the database.
        BlockRef = New BlockReference(Me._SelectPoint, BlockRecID)
        BlockRef.SetDatabaseDefaults()  '设置图形特性（图层、颜色、线型等属性）
        BlockRef.Rotation = -Application.GetSystemVariable("ViewTwist")
        BlockRef.ScaleFactors = New Scale3d(Scale)
        draw.Geometry.Draw(BlockRef)

        BlockRef.Dispose()
        Return True
    End Function
End Class

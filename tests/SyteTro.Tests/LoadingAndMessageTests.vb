''' <summary>
''' Checks what SyteTro does on loading and on window messages. Initialize writes a handle file
''' named after the main window and records new layers both in the document opened before it and in
''' documents opened later. WM_SETFOCUS writes the handle file again, and only a four-field MelroVan
''' message of type 1 sets the library path and runs the insert.
''' </summary>
Public Class LoadingAndMessageTests

    <Fact>
    Public Sub InitializeWritesTheHandleFileAndHooksNowAndLaterDocuments()
        ' This flag is captured in Host.Start right after Initialize, before any test can delete
        ' the file.
        Assert.True(Host.HandleFileAfterInitialize)
        Host.Run(Sub()
                     Dim later = Application.DocumentManager.Open(Host.Drawing("layer 0"))
                     ' The flag is cleared and the recorded ids emptied in Finally, so a failed
                     ' assertion cannot leave layer tracking switched on for later tests.
                     DocReactor.AllowedObjectAppended = True
                     Try
                         For Each doc In {Host.FirstDocument, later}
                             ' The transaction is disposed without Commit, so the NEW layers are
                             ' not kept.
                             Using tr = doc.Database.TransactionManager.StartTransaction()
                                 Dim table = DirectCast(tr.GetObject(doc.Database.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), LayerTable)
                                 Dim id = table.Add(New LayerTableRecord With {.Name = "NEW"})
                                 Assert.Contains(id, AutoSwitchUtility.NewLayerIds)
                             End Using
                         Next
                     Finally
                         DocReactor.AllowedObjectAppended = False
                         AutoSwitchUtility.Clear()
                     End Try
                     ' Deleting the cache removes the handle file, which the next assertion
                     ' checks.
                     WinAPI.DeleteCache()
                     Assert.False(File.Exists(Host.HandleFile))
                 End Sub)
    End Sub

    <Fact>
    Public Sub FocusWritesTheHandleFileAgain()
        Host.Run(Sub() File.Delete(Host.HandleFile))
        Host.Send(Host.WM_SETFOCUS)
        Host.Run(Sub() Assert.True(File.Exists(Host.HandleFile)))
    End Sub

    <Fact>
    Public Sub MelroVanInsertSetsThePathAndRunsTheQueuedInsert()
        Dim library = Host.Drawing("circle 0 1,0 1")
        Dim db = Host.Insert(Host.Drawing("layer 0"), library, New Point3d(5, 5, 0))
        Assert.Equal(library, Insert.filepath)
        ' The library circle at (1,0) is moved by the picked point (5,5) to (6,5).
        Assert.Contains("circle 0 6,5,0 1", Host.Lines(db))
    End Sub

    <Theory>
    <InlineData("Other", 1, 4)>
    <InlineData("MelroVan", 0, 4)>
    <InlineData("MelroVan", 1, 3)>
    Public Sub AnyOtherMessageDoesNothing(title As String, type As Integer, fields As Integer)
        ' Resetting the field first means a path left by an earlier test cannot hide whether this
        ' message set it.
        Insert.filepath = Nothing
        Dim target = Host.Drawing("layer 0")
        Dim message = Host.Message(title, type, Host.Drawing("circle 0 1,0 1"))
        ' Message ends with a split and an empty field, so cutting at the last split leaves three
        ' fields.
        If fields = 3 Then message = message.Substring(0, message.LastIndexOf(CommonConstant.ApiSplit))
        Dim db As Database = Nothing
        Host.Run(Sub()
                     db = Application.DocumentManager.Open(target).Database
                     db.ToString()
                 End Sub)
        Host.Send(Host.WM_COPYDATA, message)
        Assert.Null(Insert.filepath)
        Assert.Equal({"layer 0"}, Host.Lines(db))
    End Sub
End Class

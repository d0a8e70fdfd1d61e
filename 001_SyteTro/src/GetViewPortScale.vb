' Returns the drawing scale of the current view, used as a divisor when a block must keep a fixed
' size on paper. With TILEMODE on, it returns the current annotation scale value. Inside a
' floating viewport on a layout, it finds the viewport entity on the current tab whose number
' equals CVPORT and returns that viewport's custom scale. In paper space itself it returns 1. Any
' error, or no matching viewport, falls back to the annotation scale.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Public Class GetViewPortScale
    Public Shared Function GetCurrentScale() As Double

        Try
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database

            If db.TileMode = True Then
                Return Application.GetSystemVariable("CANNOSCALEVALUE")
            End If

            Dim tabName As String = Application.GetSystemVariable("CTAB").ToString
            Dim CVPORT As Integer = Application.GetSystemVariable("CVPORT")  ' Current Viewport NO

            ' True only while working in the layout's paper space rather than through a viewport.
            If Not Autodesk.AutoCAD.Internal.Utils.IsInPaperSpace Then


                Using trans As Transaction = db.TransactionManager.StartTransaction

                    Dim filterlist(1) As TypedValue
                    ' Selects only viewport entities on the layout named by CTAB, so viewports of
                    ' other layouts with the same number are not matched.
                    filterlist(0) = New TypedValue(DxfCode.Start, RXObject.GetClass(GetType(Viewport)).DxfName)
                    ' In selection filters "@", "#", "*" and the like are wildcards, so a
                    ' backtick is put before each to match layout names that contain them
                    ' literally.
                    filterlist(1) = New TypedValue(DxfCode.LayoutName, Text.RegularExpressions.Regex.Replace(tabName, "[#@.*?~\[\]\-`,]", "`$0"))

                    Dim selectionFilter As New SelectionFilter(filterlist)
                    Dim psr As PromptSelectionResult = doc.Editor.SelectAll(selectionFilter)
                    If psr.Status = PromptStatus.OK Then
                        Dim ids() As ObjectId = psr.Value.GetObjectIds
                        For Each id As ObjectId In ids
                            Dim vp As Viewport = trans.GetObject(id, OpenMode.ForRead)
                            ' The layout's own paper-space viewport also appears in the selection,
                            ' but its number is never the active floating viewport's, so only the
                            ' active one matches.
                            If vp.Number = CVPORT Then
                                Return vp.CustomScale
                            End If
                        Next

                    End If

                End Using
            Else

                Return 1
            End If
        Catch ex As System.Exception

        End Try
        Return Application.GetSystemVariable("CANNOSCALEVALUE")
    End Function
End Class

' Builds the shared table that maps source layer names to target layer names. SettingName reads
' the "layerplan" value from Settings.xml under BasePath, falling back to "默认".
' LoadAutoCADLayerList then reads that plan file from CADLayerPlanPath. It adds one entry for each
' property that has both an olayer and a tlayer attribute. Errors are swallowed, leaving the table
' empty or partly filled.
Imports System.Xml

Public Class Settings

    ''' <summary>
    ''' Keys compare case-insensitively, so "Wall" and "WALL" are the same source layer.
    ''' </summary>
    Public Shared LayerSwitchDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub LoadSettings()
        LoadAutoCADLayerList()
    End Sub

    Private Shared Sub LoadAutoCADLayerList()
        LayerSwitchDict.Clear()
        Try
            ' A plan named "A" is read from CADLayerPlanPath\A.xml.
            Dim path As String = IO.Path.Combine(CommonConstant.CADLayerPlanPath, SettingName & ".xml")
            Dim SH As New SettingHelper(path, "AutoCAD图层转换设置")
            For Each p As SettingHelper.PropertyPair In SH.PropertyList
                Dim OLayer As String = ""
                Dim TLayer As String = ""

                For Each att As SettingHelper.PropertyPair.Att In p.AttList

                    ' Attribute names match in any case; other attributes are ignored.
                    Select Case att.Name.ToLower
                        Case "olayer"
                            OLayer = att.Value
                        Case "tlayer"

                            TLayer = att.Value

                    End Select
                Next

                If OLayer <> "" AndAlso TLayer <> "" Then
                    Try
                        ' A second entry for the same source layer throws and is skipped, so the
                        ' first one in the file wins.
                        LayerSwitchDict.Add(OLayer, TLayer)
                    Catch ex As Exception

                    End Try
                End If
            Next


        Catch ex As Exception

        End Try
    End Sub

    Private Shared Function SettingName() As String

        Try

            Dim SH As New SettingHelper("Settings.xml", "示例设计云平台设置")
            For Each p As SettingHelper.PropertyPair In SH.PropertyList
                ' The first "layerplan" property is used; the name match here is case-sensitive.
                Select Case p.Name

                    Case "layerplan"

                        Return p.Value

                End Select

            Next

        Catch ex As Exception

        End Try
        Return "默认"
    End Function
End Class

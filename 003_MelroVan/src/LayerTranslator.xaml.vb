' Loads a layer-translation plan from an XML settings file into a stack of editable rows, and
' writes the rows back out as a new plan file. Load fills the name, description and writer fields
' and inserts one row per stored layer mapping, keeping the trailing blank row last. Rows raise
' Upgrade when the blank row gets its first text, which appends a new blank row, and Delete, which
' removes that row. Commit_Click checks the three header fields, calls Save, then raises
' Committed; the host must set PlanForm so toasts have a target.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.IO

Public Class LayerTranslator
    Public PlanForm As AutoCADPlanForm = Nothing
    Public Event Canceled()
    Public Event Committed()
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Public Sub Load(Path As String)
        ' Default writer, used unless the file stores a non-empty writer attribute.
        Writter.Text = LoginInfo.NickName
        Try
            If IO.File.Exists(Path) Then
                Dim Setting As New SettingHelper(Path, "", False)
                planname.Text = IO.Path.GetFileNameWithoutExtension(Path)
                ' Only CR-LF pairs are removed; a lone LF would stay in the text.
                info.Text = Setting.Info.Replace(vbCrLf, "")
                ' Its own Try, so a failing writer lookup keeps the default and still loads the
                ' rows.
                Try
                    Dim WriterVal As String = Setting.GetAtt("writer")
                    If WriterVal <> "" Then
                        Writter.Text = WriterVal
                    End If
                Catch ex As Exception
                End Try
                For Each p In Setting.PropertyList
                    Dim OlayerName As String = ""
                    Dim TlayerName As String = ""
                    Dim remark As String = ""
                    For Each att In p.AttList
                        ' Names match case-insensitively; if an attribute repeats, the last value
                        ' wins.
                        Select Case att.Name.ToLower
                            Case "olayer"
                                OlayerName = att.Value
                            Case "tlayer"
                                TlayerName = att.Value
                            Case "remark"
                                remark = att.Value
                        End Select
                    Next
                    ' Mappings without an original layer name are skipped.
                    If OlayerName <> "" Then
                        Dim Item As New LayerTranslatorItem With {.OlayerName = OlayerName, .TlayerName = TlayerName, .RemarkStr = remark}
                        AddHandler Item.Upgrade, AddressOf LayerTranslatorItem_Upgrade
                        AddHandler Item.Delete, AddressOf LayerTranslatorItem_Delete
                        ' Inserting at Count-1 keeps the last child of Panel (the blank row) at
                        ' the end; with an empty Panel the index is -1, Insert throws, and the
                        ' outer Try ends the load silently.
                        Panel.Children.Insert(Panel.Children.Count - 1, Item)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent Canceled()
    End Sub
    ''' <summary>
    ''' Keeps one blank row at the end: when the current blank row is typed into, a new half-opacity
    ''' row is appended.
    ''' </summary>
    Private Sub LayerTranslatorItem_Upgrade()
        Dim Item As New LayerTranslatorItem With {.TempStyle = True}
        AddHandler Item.Upgrade, AddressOf LayerTranslatorItem_Upgrade
        AddHandler Item.Delete, AddressOf LayerTranslatorItem_Delete
        Panel.Children.Add(Item)
    End Sub
    Private Sub LayerTranslatorItem_Delete(sender As LayerTranslatorItem)
        Panel.Children.Remove(sender)
    End Sub
    Private Sub Commit_Click(sender As Object, e As RoutedEventArgs)
        If planname.Text = "" Then
            Toast.Show(PlanForm, "方案名称不能为空", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
            Exit Sub
        End If
        If info.Text = "" Then
            Toast.Show(PlanForm, "说明不能为空", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
            Exit Sub
        End If
        If Writter.Text = "" Then
            Toast.Show(PlanForm, "作者不能为空", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
            Exit Sub
        End If
        If Save() Then
            Toast.Show(PlanForm, "保存完成，已过滤无效的图层设置", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
            RaiseEvent Committed()
        End If
    End Sub
    Private Function Save() As Boolean
        Try
            ' The plan name becomes the file name, for example "A" gives A.xml under
            ' CommonConstant.CADLayerPlanPath.
            Dim Path As String = System.IO.Path.Combine(CommonConstant.CADLayerPlanPath, planname.Text & ".xml")
            ' Existing files are never overwritten, so re-saving a loaded plan needs a new name.
            If IO.File.Exists(Path) Then
                Toast.Show(PlanForm, "已存在同名方案，请修改方案名", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
                Return False
            End If
            Dim setting = New SettingHelper(Path, info.Text, True)
            setting.AttList.Add(New SettingHelper.PropertyPair.Att("writer", Writter.Text))
            ' Every child of Panel is cast to LayerTranslatorItem; any cast or write error lands
            ' in the Catch and reports failure.
            For Each item As LayerTranslatorItem In Panel.Children
                ' Rows with an empty original layer name, including the blank row, are dropped
                ' here, the filtering the success toast reports.
                If item.OlayerName <> "" Then
                    Dim LayerProperty As New SettingHelper.PropertyPair("layer", "")

                    LayerProperty.AttList.Add(New SettingHelper.PropertyPair.Att("olayer", item.OlayerName))
                    LayerProperty.AttList.Add(New SettingHelper.PropertyPair.Att("tlayer", item.TlayerName))
                    LayerProperty.AttList.Add(New SettingHelper.PropertyPair.Att("remark", item.RemarkStr))
                    setting.PropertyList.Add(LayerProperty)
                End If
            Next
            setting.Save(Path)
            Return True
        Catch ex As Exception
            Toast.Show(PlanForm, "保存失败", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
        End Try
        Return False
    End Function
End Class

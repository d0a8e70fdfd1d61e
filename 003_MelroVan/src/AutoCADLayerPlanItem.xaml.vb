Imports System.Threading
Imports System.Windows

''' <summary>
''' One layer plan in AutoCADPlanForm. A local plan is a file in CADLayerPlanPath as LayerTranslator
''' writes it, and its button makes it the active plan; an online plan's button fetches its file into
''' CADLayerPlanPath and reloads the form's local list.
''' </summary>
Public Class AutoCADLayerPlanItem
    Public PlanForm As AutoCADPlanForm = Nothing
    Public Event IsChecked(sender As Object)
    Public Property OnlineID As Integer
    Public Property WriterID As Integer

    Private OnlinePropertyValue As Boolean = False
    Public Property Online As Boolean
        Get
            Return OnlinePropertyValue
        End Get
        Set(value As Boolean)
            OnlinePropertyValue = value
            UseButton.Content = If(value, "下载", "使用")
        End Set
    End Property

    Private CheckedPropertyValue As Boolean = False
    ''' <summary>
    ''' Set by the form, this only shows the state; the user's choice raises IsChecked.
    ''' </summary>
    Public Property Checked As Boolean
        Get
            Return CheckedPropertyValue
        End Get
        Set(value As Boolean)
            CheckedPropertyValue = value
            UseButton.Content = If(value, "当前方案", "使用")
            UseButton.IsEnabled = Not value
            MainBorder.BorderBrush = FindResource(If(value, "BlueBrush", "TextBorderColor"))
        End Set
    End Property

    ''' <summary>
    ''' Reads a local plan file: a "configuration" root with a writer attribute, the description as
    ''' its comment. A file that cannot be read, or has another root, gives Nothing.
    ''' </summary>
    Public Shared Function Parse(file As String) As AutoCADLayerPlanItem
        Try
            If XDocument.Load(file).Root.Name.LocalName <> "configuration" Then Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        Dim Setting As New SettingHelper(file, "", False)
        Dim Name As String = IO.Path.GetFileNameWithoutExtension(file)
        Dim Plan As New AutoCADLayerPlanItem
        Plan.Title.Content = Name
        Plan.Info.Text = Setting.Info.Replace(vbCrLf, "")
        Plan.Writer.Text = Setting.GetAtt("writer")
        Plan.Checked = (Name = Settings.AutoCADLayerPlan)
        Return Plan
    End Function

    Private Sub UseButton_Click(sender As Object, e As RoutedEventArgs) Handles UseButton.Click
        If Online Then
            Dim Path As String
            Try
                Path = IO.Path.Combine(CommonConstant.CADLayerPlanPath, Title.Content & ".xml")
            Catch ex As Exception
                Toast.Show(PlanForm, "方案名称无效", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
                Exit Sub
            End Try
            ' As LayerTranslator does, a local plan of the same name is never overwritten.
            If IO.File.Exists(Path) Then
                Toast.Show(PlanForm, "本地已存在同名方案", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
                Exit Sub
            End If
            UseButton.IsEnabled = False
            Dim id As Integer = OnlineID
            Dim T As New Thread(Sub() DownloadSub(id, Path))
            T.IsBackground = True
            T.Start()
        ElseIf Not Checked Then
            Checked = True
            RaiseEvent IsChecked(Me)
        End If
    End Sub

    Private Sub DownloadSub(id As Integer, Path As String)
        Dim Done As Boolean = AutoCADAPI.GetLayerPlanFile(id, Path)
        Dispatcher.Invoke(Sub()
                              UseButton.IsEnabled = True
                              If Done Then
                                  Toast.Show(PlanForm, "已下载方案 " & Title.Content, Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
                                  PlanForm.LoadLocal()
                              Else
                                  Toast.Show(PlanForm, "下载失败，请稍后再试", Toast.Dock.bottom, New Thickness(0, 0, 0, 20))
                              End If
                          End Sub)
    End Sub
End Class

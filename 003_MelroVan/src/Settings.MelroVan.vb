''' <summary>
''' The members of Settings that only MelroVan uses. SyteTro's Settings.vb is compiled in as a link;
''' the plan chosen here is the one SyteTro loads after an insert.
''' </summary>
Partial Public Class Settings
    ''' <summary>
    ''' The active layer plan's name, the "layerplan" property of Settings.xml.
    ''' </summary>
    Public Shared AutoCADLayerPlan As String = SettingName()

    Public Shared Sub SaveSettings()
        Dim SH As New SettingHelper("Settings.xml", "示例设计云平台设置")
        SH.SetProperty("layerplan", AutoCADLayerPlan)
        SH.Save()
    End Sub
End Class

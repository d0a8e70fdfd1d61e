''' <summary>
''' Holds shared strings: the separator that joins the fields of WM_COPYDATA message text, and
''' folders under the user's local application data for base, cache, layer-plan and window-handle
''' files. Each path is built once, when the class is first used.
''' </summary>
Public Class CommonConstant
    Public Shared ApiSplit As String = "|tyT@hd|" 'CopyData分隔符
    Public Shared BasePath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\PboCAD\MelroVan")
    Public Shared CachePath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\PboCAD\MelroVan\Cache")

    Public Shared CADLayerPlanPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\PboCAD\MelroVan\AutoCADLayerPlan")
    Public Shared CADHandlePath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\PboCAD\MelroVan\Handle")
End Class

''' <summary>
''' MelroVan's start: Application.xaml merges the resource dictionary and opens MainWindow, which
''' becomes CommonConstant.MainForm.
''' </summary>
Public Class Application

End Class

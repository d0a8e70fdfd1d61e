Imports System.Windows

Public Class TextBoxWithWatetmark
    Inherits Controls.TextBox
    ''' <summary>
    ''' Registered so XAML can set WaterMark as an attribute.
    ''' </summary>
    Public Shared WaterMarkProperty As DependencyProperty = DependencyProperty.Register("WaterMark", GetType(String), GetType(TextBoxWithWatetmark))
    Public Property WaterMark As String
End Class

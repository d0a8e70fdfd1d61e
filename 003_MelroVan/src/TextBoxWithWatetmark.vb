Imports System.Windows

Public Class TextBoxWithWatetmark
    Inherits Controls.TextBox
    ''' <summary>
    ''' Registered so XAML can set WaterMark as an attribute; the WaterMark property reads and writes it,
    ''' so the template's binding shows it.
    ''' </summary>
    Public Shared WaterMarkProperty As DependencyProperty = DependencyProperty.Register("WaterMark", GetType(String), GetType(TextBoxWithWatetmark))
    Public Property WaterMark As String
        Get
            Return GetValue(WaterMarkProperty)
        End Get
        Set(value As String)
            SetValue(WaterMarkProperty, value)
        End Set
    End Property
End Class

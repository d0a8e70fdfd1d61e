Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' A Button that carries an ImageSource in Image; it starts as Nothing.
''' </summary>
Public Class ImageButton
    Inherits Button
    Public Sub New()
        MyBase.New()
        Me.Image = Nothing
    End Sub
    ''' <summary>
    ''' Image reads and writes this registered dependency property, so styles and bindings see it.
    ''' </summary>
    Public Shared ImageProperty As DependencyProperty = DependencyProperty.Register("Image", GetType(ImageSource), GetType(ImageButton))

    Public Property Image As ImageSource
        Set(value As ImageSource)
            SetValue(ImageProperty, value)
        End Set
        Get
            Return GetValue(ImageProperty)
        End Get
    End Property

End Class

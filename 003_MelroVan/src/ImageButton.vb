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
    ''' Image reads and writes the private field.
    ''' </summary>
    Public Shared ImagePropety As DependencyProperty = DependencyProperty.Register("Image", GetType(ImageSource), GetType(ImageButton))

    Private _Image As ImageSource
    Public Property Image As ImageSource
        Set(value As ImageSource)
            _Image = value
        End Set
        Get
            Return _Image
        End Get
    End Property

End Class

' One editable mapping row whose three properties read and write its text boxes directly.
' TempStyle marks the trailing blank row: half opacity, no close button on hover, and clicks on
' close ignored. Typing into the original-layer box turns the row into a normal one and raises
' Upgrade so the parent adds a fresh blank row.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Public Class LayerTranslatorItem
    Private TempStylePropertyValue As Boolean = False
    Public Property OlayerName As String
        Get
            Return OLayer.Text
        End Get
        Set(value As String)
            OLayer.Text = value
        End Set
    End Property
    Public Property TlayerName As String
        Get
            Return TLayer.Text
        End Get
        Set(value As String)
            TLayer.Text = value
        End Set
    End Property
    Public Property RemarkStr As String
        Get
            Return remark.Text
        End Get
        Set(value As String)
            remark.Text = value
        End Set
    End Property
    Public Property TempStyle As Boolean
        Get
            Return TempStylePropertyValue
        End Get
        Set(value As Boolean)
            ' Acts only on a real change, so Upgrade fires once per true-to-false switch and never
            ' for a row that was not temporary.
            If (value <> TempStylePropertyValue) Then
                TempStylePropertyValue = value
                If value Then
                    Me.Opacity = 0.5
                Else
                    Me.Opacity = 1
                    RaiseEvent Upgrade()
                End If
            End If
        End Set
    End Property
    Public Event Upgrade()
    Private Sub OLayer_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Clearing the text later does not make the row temporary again.
        If CType(sender, TextBoxWithWatetmark).Text <> "" Then
            TempStyle = False
        End If
    End Sub
    Private Sub LayerTranslatorItem_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        If TempStyle Then
        Else
            closebutton.Visibility = Visibility.Visible
        End If
    End Sub
    Private Sub LayerTranslatorItem_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        closebutton.Visibility = Visibility.Hidden
    End Sub
    Public Event Delete(sender As LayerTranslatorItem)
    Private Sub closebutton_Click(sender As Object, e As RoutedEventArgs) Handles closebutton.Click
        If TempStyle Then
        Else
            RaiseEvent Delete(Me)
        End If
    End Sub
End Class

Imports System.Windows.Documents

''' <summary>
''' Attached properties that draw a dashed left and bottom border on an element:
''' BorderDashColor is the line colour, BorderLeftDash and BorderBottomDash the dash lengths
''' (0 draws no line).
''' </summary>
Public Class Quick
    ''' <summary>
    ''' All three properties call DashChanged when they change, so setting any one of them attaches
    ''' the adorner; until a dash length is set above 0, nothing is drawn.
    ''' </summary>
    Public Shared ReadOnly BorderDashColorProperty As DependencyProperty = DependencyProperty.RegisterAttached("BorderDashColor", GetType(Color), GetType(Quick), New PropertyMetadata(Colors.Transparent, AddressOf DashChanged))
    Public Shared ReadOnly BorderLeftDashProperty As DependencyProperty = DependencyProperty.RegisterAttached("BorderLeftDash", GetType(Double), GetType(Quick), New PropertyMetadata(0.0, AddressOf DashChanged))
    Public Shared ReadOnly BorderBottomDashProperty As DependencyProperty = DependencyProperty.RegisterAttached("BorderBottomDash", GetType(Double), GetType(Quick), New PropertyMetadata(0.0, AddressOf DashChanged))

    Public Shared Function GetBorderDashColor(d As DependencyObject) As Color
        Return d.GetValue(BorderDashColorProperty)
    End Function
    Public Shared Sub SetBorderDashColor(d As DependencyObject, value As Color)
        d.SetValue(BorderDashColorProperty, value)
    End Sub
    Public Shared Function GetBorderLeftDash(d As DependencyObject) As Double
        Return d.GetValue(BorderLeftDashProperty)
    End Function
    Public Shared Sub SetBorderLeftDash(d As DependencyObject, value As Double)
        d.SetValue(BorderLeftDashProperty, value)
    End Sub
    Public Shared Function GetBorderBottomDash(d As DependencyObject) As Double
        Return d.GetValue(BorderBottomDashProperty)
    End Function
    Public Shared Sub SetBorderBottomDash(d As DependencyObject, value As Double)
        d.SetValue(BorderBottomDashProperty, value)
    End Sub

    ''' <summary>
    ''' Any element that is not a FrameworkElement is ignored. An element that has not loaded
    ''' usually has no adorner layer yet, so the work waits for its Loaded event.
    ''' </summary>
    Private Shared Sub DashChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim el = TryCast(d, FrameworkElement)
        If el Is Nothing Then Exit Sub
        If el.IsLoaded Then
            AddAdorner(el)
        Else
            ' Removing before adding keeps a single handler when several of the properties are set
            ' before the element loads, as XAML setting all three would do.
            RemoveHandler el.Loaded, AddressOf Element_Loaded
            AddHandler el.Loaded, AddressOf Element_Loaded
        End If
    End Sub

    Private Shared Sub Element_Loaded(sender As Object, e As RoutedEventArgs)
        ' The handler removes itself, so it runs only once for each time it was added.
        RemoveHandler DirectCast(sender, FrameworkElement).Loaded, AddressOf Element_Loaded
        AddAdorner(sender)
    End Sub

    Private Shared Sub AddAdorner(el As FrameworkElement)
        Dim layer = AdornerLayer.GetAdornerLayer(el)
        ' With no adorner layer above the element, nothing is drawn and nothing tries again later.
        If layer Is Nothing Then Exit Sub
        Dim existing = layer.GetAdorners(el)
        ' A second property change only redraws the existing DashAdorner instead of stacking
        ' another one.
        If existing IsNot Nothing AndAlso existing.OfType(Of DashAdorner).Any Then
            layer.Update(el)
        Else
            layer.Add(New DashAdorner(el))
        End If
    End Sub

    Private Class DashAdorner
        Inherits Adorner

        Public Sub New(el As UIElement)
            MyBase.New(el)
            ' The adorner lies over the element, so it must not take the element's clicks.
            IsHitTestVisible = False
        End Sub

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim el = AdornedElement
            Dim w = el.RenderSize.Width, h = el.RenderSize.Height
            ' The 0.5 offsets put each 1-pixel line at the centre of a pixel row or column. For a
            ' 100x40 element, the left line runs from (0.5,0) to (0.5,40) and the bottom line from
            ' (0,39.5) to (100,39.5).
            DrawDash(dc, GetBorderLeftDash(el), New Point(0.5, 0), New Point(0.5, h))
            DrawDash(dc, GetBorderBottomDash(el), New Point(0, h - 0.5), New Point(w, h - 0.5))
        End Sub

        Private Sub DrawDash(dc As DrawingContext, dash As Double, p1 As Point, p2 As Point)
            ' A length of 0 or less skips that edge.
            If dash <= 0 Then Exit Sub
            ' Dash lengths in WPF scale with the pen's thickness, which is 1 here, so a dash of 4
            ' gives 4 pixels drawn and then 4 pixels of gap; the colour is read again on every
            ' render.
            Dim pen As New Pen(New SolidColorBrush(GetBorderDashColor(AdornedElement)), 1) With {.DashStyle = New DashStyle({dash, dash}, 0)}
            dc.DrawLine(pen, p1, p2)
        End Sub
    End Class
End Class

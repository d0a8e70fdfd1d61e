' Scroll helpers for WPF ScrollViewer. An extension method reports whether a viewer is scrolled to
' the bottom. Two registered Double dependency properties pass each new value straight to
' ScrollToHorizontalOffset or ScrollToVerticalOffset. Setting or animating either property on a
' ScrollViewer therefore moves its content.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Runtime.InteropServices
Imports System.Security.Policy
Imports System.CodeDom.Compiler


Module ScrollViewerExtension
    '判断ScrollViewer是否已经在底部

    <System.Runtime.CompilerServices.Extension>
    Function IsOnBottom(ByVal SV As System.Windows.Controls.ScrollViewer) As Boolean
        Dim M_VerticalOffset As Double
        Dim M_ViewportHeight As Double
        Dim M_ExtentHeight As Double
        Dim R As Boolean
        M_VerticalOffset = SV.VerticalOffset
        M_ViewportHeight = SV.ViewportHeight
        M_ExtentHeight = SV.ExtentHeight
        ' An offset of exactly zero always gives False here, even when the content fits inside the
        ' viewport.
        If M_VerticalOffset <> 0 Then
            ' Offset plus viewport within a pixel of the extent counts as bottom, since layout can
            ' leave fractions: offset 300 plus viewport 200 against extent 500 or 500.5 gives True.
            If M_VerticalOffset + M_ViewportHeight >= M_ExtentHeight - 1 Then
                R = True
            Else
                R = False
            End If
        Else
            R = False
        End If
        ' A disabled or hidden vertical scrollbar overrides the offset test, so the result is True
        ' whatever the position.
        If SV.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled OrElse SV.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden Then
            R = True
        End If
        Return R
    End Function
End Module

Public Class ScrollViewProp
    Inherits DependencyObject

    ''' <summary>
    ''' Registered with ScrollViewer as owner and a default of 0. WPF calls the change callback only
    ''' when the value actually differs, so setting the same number twice does not scroll again.
    ''' </summary>
    Public Shared MyHorizontalOffsetProperty As _
        DependencyProperty = DependencyProperty.Register("MyHorizontalOffset", _
                                           GetType(System.Double), GetType(System.Windows.Controls.ScrollViewer), _
                                           New UIPropertyMetadata(0R, AddressOf OnMyHorizontalOffsetChanged))

    Public Shared Sub SetMyHorizontalOffset(target As DependencyObject, value As Double)
        target.SetValue(MyHorizontalOffsetProperty, value)
    End Sub

    Public Shared Function GetMyHorizontalOffset(target As DependencyObject) As Double
        Return CDbl(target.GetValue(MyHorizontalOffsetProperty))
    End Function

    Private Shared Sub OnMyHorizontalOffsetChanged(target As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The cast throws InvalidCastException when the property is set on anything other than a
        ' ScrollViewer.
        Dim sv As ScrollViewer = CType(target, ScrollViewer)
        sv.ScrollToHorizontalOffset(CDbl(e.NewValue))
    End Sub

    Public Shared MyVerticalOffsetProperty As _
         DependencyProperty = DependencyProperty.Register("MyVerticalOffset", _
                                            GetType(System.Double), GetType(System.Windows.Controls.ScrollViewer), _
                                            New UIPropertyMetadata(0R, AddressOf OnMyVerticalOffsetChanged))

    ''' <summary>
    ''' These accessors take a FrameworkElement rather than a DependencyObject, but the callback
    ''' below still requires the target to be a ScrollViewer.
    ''' </summary>
    Public Shared Sub SetMyVerticalOffset(target As FrameworkElement, value As Double)
        target.SetValue(MyVerticalOffsetProperty, value)
    End Sub

    Public Shared Function GetMyVerticalOffset(target As FrameworkElement) As Double
        Return CDbl(target.GetValue(MyVerticalOffsetProperty))
    End Function

    Private Shared Sub OnMyVerticalOffsetChanged(target As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sv As ScrollViewer = CType(target, ScrollViewer)
        sv.ScrollToVerticalOffset(CDbl(e.NewValue))
    End Sub
End Class

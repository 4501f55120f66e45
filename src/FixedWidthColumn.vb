' Defines a GridView column whose Width is pinned to its FixedWidth value. Coercion links the two:
' any Width that is set gets replaced by FixedWidth, and changing FixedWidth makes Width coerce
' again.
Imports System.Windows
Imports System.Windows.Controls

Friend Class FixedWidthColumn
    Inherits GridViewColumn

    Private Shared ReadOnly FixedWidthProperty As DependencyProperty = _
        DependencyProperty.Register("FixedWidth", _
        GetType(Double), GetType(FixedWidthColumn), _
        New FrameworkPropertyMetadata(Double.NaN, New PropertyChangedCallback(AddressOf OnFixedWidthChanged)))

    Shared Sub New()
        WidthProperty.OverrideMetadata(GetType(FixedWidthColumn), New FrameworkPropertyMetadata(Nothing, New CoerceValueCallback(AddressOf OnCoerceWidth)))
    End Sub


    ''' <summary>
    ''' baseValue is ignored, so a dragged or explicitly set Width is overridden. With FixedWidth
    ''' left at its default, Width coerces to NaN.
    ''' </summary>
    Public Shared Function OnCoerceWidth(ByVal o As DependencyObject, ByVal baseValue As Object) As Object
        Return TryCast(o, FixedWidthColumn).FixedWidth
    End Function

    Public Shared Sub OnFixedWidthChanged(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Runs OnCoerceWidth again so that a new FixedWidth reaches Width at once instead of
        ' waiting for the next Width change.
        TryCast(o, FixedWidthColumn).CoerceValue(WidthProperty)
    End Sub

    Public Property FixedWidth() As Double
        Get
            Return GetValue(FixedWidthProperty)
        End Get

        Set(ByVal value As Double)
            SetValue(FixedWidthProperty, value)
        End Set
    End Property

End Class

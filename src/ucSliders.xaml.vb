' Slider user controls for Double and Integer values. Each exposes MaxValue, MinValue and Value as
' dependency properties and sets its DataContext to itself so its XAML can bind to them. Each
' overrides OnPropertyChanged so that any change to Value, whether from code or from a binding,
' raises its own ValueChanged event with the new value. The decimal variant rounds to
' DecimalPrecision places only in its CLR setters. Values written by bindings or SetValue skip
' that rounding.
Imports System.Windows
Imports System.Windows.Controls

Public Class ucSliderDecimal

    Inherits UserControl

    ' ValueChanged EventArgs class with value property
    Public Class ValueChangedEventArgs

        Inherits EventArgs
        ''' <summary>
        ''' Holds Value as read just after the change.
        ''' </summary>
        Property Value As Double

    End Class

    ' ValueChanged EventHandler delegate

    Public Delegate Sub ValueChangedEventHandler(ByVal sender As Object, ByVal e As ValueChangedEventArgs)
    ' ValueChanged Event
    Public Event ValueChanged As ValueChangedEventHandler

    ''' <summary>
    ''' The metadata default is stored as given, without rounding.
    ''' </summary>
    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
        DependencyProperty.Register("MaxValue", GetType(Double),
        GetType(ucSliderDecimal), New PropertyMetadata(100.0))

    Public Shared ReadOnly MinValueProperty As DependencyProperty =
        DependencyProperty.Register("MinValue", GetType(Double),
        GetType(ucSliderDecimal), New PropertyMetadata(0.0))

    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Double),
        GetType(ucSliderDecimal), New PropertyMetadata(50.0))

    Public Property MaxValue() As Double
        Get
            Return CDbl(GetValue(MaxValueProperty))
        End Get
        Set(ByVal value As Double)
            ' Math.Round rounds midpoints to even, so 0.125 at precision 2 becomes 0.12. A
            ' DecimalPrecision outside 0 to 15 makes this call throw.
            SetValue(MaxValueProperty, Math.Round(value, Me.DecimalPrecision))
        End Set
    End Property

    Public Property MinValue() As Double
        Get
            Return CDbl(GetValue(MinValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(MinValueProperty, Math.Round(value, Me.DecimalPrecision))
        End Set
    End Property

    Public Property Value() As Double
        Get
            Return CDbl(GetValue(ValueProperty))
        End Get
        Set(ByVal value As Double)
            ' Rounding before SetValue means ValueChanged fires with the rounded number. If the
            ' rounded value equals the old one, no change is raised.
            SetValue(ValueProperty, Math.Round(value, Me.DecimalPrecision))
        End Set
    End Property

    ' overridden method from DependencyObject class
    Protected Overrides Sub OnPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' The base call runs first so that WPF's own change handling completes before listeners
        ' are notified.
        MyBase.OnPropertyChanged(e)

        ' This compares against the registered identity, so changes to MinValue, MaxValue or
        ' DecimalPrecision raise nothing.
        If e.Property Is ValueProperty Then
            Dim args As New ValueChangedEventArgs()
            ' Reading through the getter yields the new value, the same as e.NewValue.
            args.Value = Value

            ' fire ValueChanged event only on value property change
            RaiseEvent ValueChanged(Me, args)
        End If
    End Sub

    '
    ' Summary:
    '       numero delle cifre decimali
    Public Shared ReadOnly DecimalPrecisionProperty As DependencyProperty =
        DependencyProperty.Register("DecimalPrecision", GetType(Integer),
        GetType(ucSliderDecimal), New PropertyMetadata(2))

    ''' <summary>
    ''' Changing the precision does not re-round values that are already stored.
    ''' </summary>
    Public Property DecimalPrecision() As Integer
        Get
            Return CInt(GetValue(DecimalPrecisionProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(DecimalPrecisionProperty, value)
        End Set
    End Property


    Public Sub New()
        InitializeComponent()
        ' XAML bindings with no explicit source resolve against this control's own properties.
        DataContext = Me ' Activate bindings
    End Sub
End Class

''' <summary>
''' This integer variant needs no rounding step, so its setters store values unchanged.
''' </summary>
Public Class ucSliderInteger

    Inherits UserControl

    ' ValueChanged EventArgs class with value property
    Public Class ValueChangedEventArgs

        Inherits EventArgs
        Property Value As Integer

    End Class

    ' ValueChanged EventHandler delegate

    Public Delegate Sub ValueChangedEventHandler(ByVal sender As Object, ByVal e As ValueChangedEventArgs)
    ' ValueChanged Event
    Public Event ValueChanged As ValueChangedEventHandler

    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
        DependencyProperty.Register("MaxValue", GetType(Integer),
        GetType(ucSliderInteger), New PropertyMetadata(100))

    Public Shared ReadOnly MinValueProperty As DependencyProperty =
        DependencyProperty.Register("MinValue", GetType(Integer),
        GetType(ucSliderInteger), New PropertyMetadata(0))

    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Integer),
        GetType(ucSliderInteger), New PropertyMetadata(50))

    Public Property MaxValue() As Integer
        Get
            Return CInt(GetValue(MaxValueProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Public Property MinValue() As Integer
        Get
            Return CInt(GetValue(MinValueProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return CInt(GetValue(ValueProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ' overridden method from DependencyObject class
    Protected Overrides Sub OnPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)

        ' As in the decimal slider, only Value changes raise ValueChanged.
        If e.Property Is ValueProperty Then
            Dim args As New ValueChangedEventArgs()
            args.Value = Value

            ' fire ValueChanged event only on value property change
            RaiseEvent ValueChanged(Me, args)
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' The control binds to itself, so a DataContext assigned by a parent would replace this
        ' one and break the internal bindings.
        DataContext = Me ' Activate bindings
    End Sub
End Class

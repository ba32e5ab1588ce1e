' Models one selectable output column: an AvailableValues member, a label computed from it, a
' format string, a metric flag and Visibility values for a toggle and a format field. Assigning
' ValueField runs SetUI, which stores the member and resets every other setting to that member's
' defaults. SetUI then raises PropertyChanged so that bound controls refresh. The label is never
' stored; Value recomputes it from the stored member on every read.
Imports System.Windows
Imports System.ComponentModel
Imports NavManagerCommons.FilesToCsv

Public Class ucFieldListItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Only SetUI writes this, so it always holds the last member assigned through ValueField.
    ''' </summary>
    Private valueEnum As AvailableValues

    ''' <summary>
    ''' This value is computed on each read, so it cannot go stale. Bindings learn of a change only
    ''' through the "Value" notification that SetUI raises.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            Return EnumToString(ValueField)
        End Get
    End Property
    ''' <summary>
    ''' Assigning here overwrites FormatString, IsMetric and both visibilities with the new member's
    ''' defaults, so a format typed for the previous column is lost. No "ValueField" notification is
    ''' raised, only "Value" and the others from SetUI.
    ''' </summary>
    Public Property ValueField As AvailableValues
        Get
            Return valueEnum
        End Get
        Set(value As AvailableValues)
            SetUI(value)
        End Set
    End Property
    ''' <summary>
    ''' This auto-property raises no notification of its own. A binding sees changes made by SetUI,
    ''' but not a direct assignment from code. IsMetric follows the same rule.
    ''' </summary>
    Public Property FormatString As String
    Public Property IsMetric As Boolean
    Private ToggleVis As Visibility
    ''' <summary>
    ''' The notification is raised on every set, even when the value is unchanged.
    ''' </summary>
    Public Property IsToggleVisible As Visibility
        Get
            Return ToggleVis
        End Get
        Set(value As Visibility)
            ToggleVis = value
            OnPropertyChanged("IsToggleVisible")
        End Set
    End Property
    Private FormatVis As Visibility
    Public Property IsFormatVisible As Visibility
        Get
            Return FormatVis
        End Get
        Set(value As Visibility)
            FormatVis = value
            OnPropertyChanged("IsFormatVisible")
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' RaiseEvent with no subscribers does nothing, so the notifications raised during
    ''' construction, before any binding attaches, have no effect.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' ValueField must come first, because SetUI overwrites any setting assigned before it. The
    ''' four lines after it repeat the PosX defaults, so the final state is what SetUI produced.
    ''' </summary>
    Public Sub New()
        ValueField = AvailableValues.PosX
        FormatString = "0.00"
        IsMetric = True
        IsToggleVisible = Visibility.Collapsed
        IsFormatVisible = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Any member not listed falls to Case Else and gets a fixed marker text instead of an
    ''' exception, so Value is never Nothing.
    ''' </summary>
    Private Function EnumToString(value As AvailableValues) As String
        Select Case value
            Case AvailableValues.TrackName
                Return "Track name"
            Case AvailableValues.Time
                Return "Time"
            Case AvailableValues.EventNumber
                Return "Event number"
            Case AvailableValues.PosX
                Return "Position X"
            Case AvailableValues.PosY
                Return "Position Y"
            Case AvailableValues.PosZ
                Return "Position Z"
            Case AvailableValues.Kp
                Return "KP"
            Case AvailableValues.Dcc
                Return "DCC"
            Case AvailableValues.Heading
                Return "Heading"
            Case AvailableValues.FishLayback
                Return "Fish layback"
            Case AvailableValues.FishOffset
                Return "Fish offset"
            Case AvailableValues.FishHeight
                Return "Fish height"
            Case Else
                Return "§§§"
        End Select
    End Function
    ''' <summary>
    ''' Only Kp shows the toggle, and it gets the three-decimal numeric format "0.000". TrackName
    ''' and EventNumber hide the format field. Every branch sets IsMetric to True.
    ''' </summary>
    Private Sub SetUI(value As AvailableValues)
        ' The member is stored before the Select, so handlers of the visibility notifications
        ' raised inside it already read the new member through Value.
        valueEnum = value
        Select Case value
            Case AvailableValues.TrackName
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Collapsed
            Case AvailableValues.Time
                ' This .NET custom date-time pattern gives a four-digit year, month and day, a
                ' dash, then 24-hour hours, minutes and seconds.
                FormatString = "yyyyMMdd-HHmmss"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.EventNumber
                FormatString = "0"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Collapsed
            Case AvailableValues.PosX
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.PosY
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.PosZ
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.Kp
                FormatString = "0.000"
                IsMetric = True
                IsToggleVisible = Visibility.Visible
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.Dcc
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.Heading
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.FishLayback
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.FishOffset
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            Case AvailableValues.FishHeight
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
            ' Case Else repeats the PosX defaults, so an unlisted member behaves like a plain
            ' numeric column.
            Case Else
                FormatString = "0.00"
                IsMetric = True
                IsToggleVisible = Visibility.Collapsed
                IsFormatVisible = Visibility.Visible
        End Select
        ' The label and the format follow a new column on screen too.
        OnPropertyChanged("Value")
        OnPropertyChanged("FormatString")
        OnPropertyChanged("IsMetric")
    End Sub
End Class

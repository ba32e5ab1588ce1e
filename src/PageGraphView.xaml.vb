' Plots one chosen value of every point of a track file for the project held by the main window.
' Loading the page fills the list of track names. A change in either the track list or the value
' combo box reads the selected .xnav file, collects one value per point and passes the list to
' ProfileView, whose model ProfileGraph then shows. When there is no project, no project path or
' no selected track, the graph gets the model of a fresh ProfileViewModel instead.
Imports OxyPlot
Imports OxyPlot.Series
Imports OxyPlot.Axes
Imports NavManagerCommons
Imports System.Windows
Imports System.Windows.Controls

Public Class PageGraphView

    ''' <summary>
    ''' Read once from the window in the constructor and not refreshed anywhere in this class.
    ''' </summary>
    Dim RefProj As NavProject
    Dim RefWindow As MainWindow
    Public Property ProfileView As ProfileViewModel

    Public Sub New(ByVal BaseWindow As MainWindow)
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = RefWindow.ActiveProject
        ProfileView = New ProfileViewModel
    End Sub


    Private Sub PageGraphView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Setting index 0 raises SelectionChanged, so the first track is drawn as soon as the page
        ' loads; with no names, index -1 leaves the graph empty through the guard in the handler.
        lbXnav.ItemsSource = GetXnavNames(RefProj)
        If lbXnav.Items.Count > 0 Then
            lbXnav.SelectedIndex = 0
        Else
            lbXnav.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both controls, so changing the track or the value redraws the graph with
    ''' the current choice of the other control.
    ''' </summary>
    Private Sub cbxValue_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbxValue.SelectionChanged, lbXnav.SelectionChanged

        ' Selection events raised while the XAML is still being built can arrive before the
        ' constructor sets RefProj, or before ProfileGraph exists, hence both checks.
        If RefProj Is Nothing Then
            If Not ProfileGraph Is Nothing Then
                Dim Void = New ProfileViewModel
                ProfileGraph.Model = Void.Model
            End If
            Exit Sub
        End If

        If RefProj.ProjectPath Is Nothing Then
            If Not ProfileGraph Is Nothing Then
                Dim Void = New ProfileViewModel
                ProfileGraph.Model = Void.Model
            End If
            Exit Sub
        End If

        ' A new list source (the page loading again) clears the selection and raises this too.
        If lbXnav.Items.Count = 0 OrElse lbXnav.SelectedValue Is Nothing Then
            If Not ProfileGraph Is Nothing Then
                Dim Void = New ProfileViewModel
                ProfileGraph.Model = Void.Model
            End If
            Exit Sub
        End If

        ' The list shows file names without extension, e.g. the selected value "Line12" reads
        ' TrackFolder\Line12.xnav.
        Dim FileName As String = RefProj.TrackFolder & "\" & lbXnav.SelectedValue.ToString & ".xnav"
        Dim Track As New TrackLine(GetXDocumentFromFileName(FileName))

        Dim Ordinates As New List(Of Double)
        Dim Abscissa As New List(Of DateTime)
        Dim UnitIndex As Integer = 0

        ' The index follows the order of the combo box items. Each case fills Ordinates and sets
        ' the UnitIndex passed with them: 2 for positions, DCC and fish values, 3 for KP and
        ' heading, 0 for event number, 1 for time steps. An index outside 0 to 11 leaves both
        ' lists empty.
        Select Case cbxValue.SelectedIndex
            Case 0
                For i = 0 To Track.Points.Count - 1
                    ' Index 0 collects times instead of numbers and uses the other UpdateSeries
                    ' overload below.
                    Abscissa.Add(Track.Points(i).Time)
                Next
            Case 1
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).Position.X)
                Next
                UnitIndex = 2
            Case 2
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).Position.Y)
                Next
                UnitIndex = 2
            Case 3
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).Position.Z)
                Next
                UnitIndex = 2
            Case 4
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).EventNumber)
                Next
                UnitIndex = 0
            Case 5
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).MetricKP)
                Next
                UnitIndex = 3
            Case 6
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).DCC)
                Next
                UnitIndex = 2
            Case 7
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).Heading)
                Next
                UnitIndex = 3
            Case 8
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).FishLayback)
                Next
                UnitIndex = 2
            Case 9
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).FishOffset)
                Next
                UnitIndex = 2
            Case 10
                For i = 0 To Track.Points.Count - 1
                    Ordinates.Add(Track.Points(i).FishHeight)
                Next
                UnitIndex = 2
            Case 11
                ' Gaps between consecutive points in seconds, so n points give n-1 values; e.g.
                ' times 10:00:00 and 10:00:02.5 give 2.5. A track with fewer than two points gives
                ' an empty list.
                For i = 0 To Track.Points.Count - 2
                    Dim DiffTime As TimeSpan = Track.Points(i + 1).Time.Subtract(Track.Points(i).Time)
                    Ordinates.Add(DiffTime.TotalSeconds)
                Next
                UnitIndex = 1
        End Select

        If cbxValue.SelectedIndex = 0 Then
            ProfileView.UpdateSeries(Abscissa)
        Else
            ProfileView.UpdateSeries(Ordinates, UnitIndex)
        End If


        ' Reassigning the model makes the view pick up the series just updated.
        ProfileGraph.Model = ProfileView.Model

    End Sub

    Private Sub btnPlanView_Click(sender As Object, e As RoutedEventArgs) Handles btnPlanView.Click
        ' Hands control back to the main window, which decides what to show next.
        RefWindow.PageReturnEvent(PageResults.None)
    End Sub

End Class

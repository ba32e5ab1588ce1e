' A WPF page lets the user tick project tracks and run one of four edits on them: despike, smooth,
' KP/DCC from a route, or elevation from a terrain grid. The edited tracks are then written back
' over their files. Loading fills the track checklist and the route and terrain combo boxes from
' the project's files, and records whether any routes and terrains exist. The section buttons set
' ActivePage and call UpdateUI, which restyles the buttons and shows a single panel. Any Apply
' button disables all four Apply buttons and starts GoToWork, which builds EditSettings from the
' active panel, awaits AsyncTrackEdit, saves the results and re-enables the buttons.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports ValrelioRoute
Imports ValrelioTerrain
Imports NavManagerCommons

Public Class PageSmooth


    Private RefProj As NavProject
    Private RefStyle As PlotStyle

    Private InvCult As CultureInfo = CultureInfo.InvariantCulture
    Private AnyNumb As NumberStyles = NumberStyles.Any

    Private IsLoading As Boolean
    Private RefWindow As MainWindow
    Private ActivePage As PanelActive
    ''' <summary>
    ''' IsRouteAvail and IsTerrainAvail are set once in Loaded. UpdateUI uses them to choose the
    ''' disabled style for the KP/DCC and Elevation buttons and to keep those panels' Apply buttons
    ''' off.
    ''' </summary>
    Private IsRouteAvail As Boolean
    Private IsTerrainAvail As Boolean

    ''' <summary>
    ''' The registered default is Nothing, so Tracks holds no collection until the Loaded handler
    ''' assigns one.
    ''' </summary>
    Public Shared ReadOnly TracksProperty As DependencyProperty = DependencyProperty.Register("Tracks", GetType(ObservableCollection(Of CheckBoxItem)), GetType(PageSmooth), New PropertyMetadata(Nothing))

    Public Property Tracks As ObservableCollection(Of CheckBoxItem)
        Get
            Return GetValue(TracksProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of CheckBoxItem))
            SetValue(TracksProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The project is read from the window once, here, so every later file lookup uses the
    ''' ActiveProject that was current when the page was built.
    ''' </summary>
    Public Sub New(BaseWindow As MainWindow)
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
    End Sub

    Private Sub PageSmooth_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Each Loaded run builds a fresh collection, and every entry in it starts unchecked.
        Tracks = New ObservableCollection(Of CheckBoxItem)


        For Each TrackName As String In FileFunctions.GetXnavNames(RefProj)
            Dim temp As New CheckBoxItem()
            temp.Checked = False
            temp.Name = TrackName

            Tracks.Add(temp)

        Next

        Dim xrteNames As List(Of String) = FileFunctions.GetXrteNames(RefProj)
        Dim xdtmNames As List(Of String) = FileFunctions.GetXdtmNames(RefProj)

        ' The combo boxes list bare names without extensions; GoToWork adds the folder and ".xrte"
        ' or ".xdtm" back when it opens the chosen file.
        If xrteNames.Count > 0 Then
            For Each xrteName As String In xrteNames
                cbxRoutes.Items.Add(xrteName)
            Next
            IsRouteAvail = True
        Else
            IsRouteAvail = False
        End If

        If xdtmNames.Count > 0 Then
            For Each xdtmName As String In xdtmNames
                cbxTerrains.Items.Add(xdtmName)
            Next
            IsTerrainAvail = True
        Else
            IsTerrainAvail = False
        End If

        ' The page always opens on the Despike panel, whatever panel was shown before.
        ActivePage = PanelActive.Despike
        UpdateUI()
    End Sub


    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        ' The edited tracks were saved over their files, so the plan view reads them again.
        RefWindow.PageReturnEvent(PageResults.NewFiles)
    End Sub

    Private Sub btnDespike_Click(sender As Object, e As RoutedEventArgs) Handles btnDespike.Click
        ActivePage = PanelActive.Despike
        UpdateUI()
    End Sub

    Private Sub btnSmooth_Click(sender As Object, e As RoutedEventArgs) Handles btnSmooth.Click
        ActivePage = PanelActive.Smooth
        UpdateUI()
    End Sub

    Private Sub btnKpDcc_Click(sender As Object, e As RoutedEventArgs) Handles btnKpDcc.Click
        ActivePage = PanelActive.KpDcc
        UpdateUI()
    End Sub

    Private Sub btnElevation_Click(sender As Object, e As RoutedEventArgs) Handles btnElevation.Click
        ActivePage = PanelActive.Elevation
        UpdateUI()
    End Sub

    ''' <summary>
    ''' One handler serves all four Apply buttons, and GoToWork picks the edit from ActivePage
    ''' rather than from sender. The buttons are disabled before the call because GoToWork is an
    ''' Async Sub that returns at its first Await, and this keeps a second edit from starting while
    ''' one runs.
    ''' </summary>
    Private Sub btnDespikeApply_Click(sender As Object, e As RoutedEventArgs) Handles btnDespikeApply.Click, btnSmoothApply.Click, btnKpDccApply.Click, btnTerrainApply.Click
        btnDespikeApply.IsEnabled = False
        btnSmoothApply.IsEnabled = False
        btnKpDccApply.IsEnabled = False
        btnTerrainApply.IsEnabled = False
        GoToWork()
    End Sub

    Private Sub UpdateUI()


        ' Every case sets all four button styles and the visibility of all four grids, so exactly
        ' one panel is visible. The KP/DCC and Elevation buttons only look disabled; their click
        ' handlers still switch panels.
        Select Case ActivePage
            Case PanelActive.Despike
                btnDespike.SetResourceReference(StyleProperty, "SettingSectionActiveButtons")
                btnSmooth.SetResourceReference(StyleProperty, "SettingSectionButtons")
                btnKpDcc.SetResourceReference(StyleProperty, If(IsRouteAvail, "SettingSectionButtons", "SettingSectionDisableButtons"))
                btnElevation.SetResourceReference(StyleProperty, If(IsTerrainAvail, "SettingSectionButtons", "SettingSectionDisableButtons"))
                grdDespike.Visibility = Visibility.Visible
                grdSmooth.Visibility = Visibility.Collapsed
                grdKpDcc.Visibility = Visibility.Collapsed
                grdElevation.Visibility = Visibility.Collapsed
            Case PanelActive.Smooth
                btnDespike.SetResourceReference(StyleProperty, "SettingSectionButtons")
                btnSmooth.SetResourceReference(StyleProperty, "SettingSectionActiveButtons")
                btnKpDcc.SetResourceReference(StyleProperty, If(IsRouteAvail, "SettingSectionButtons", "SettingSectionDisableButtons"))
                btnElevation.SetResourceReference(StyleProperty, If(IsTerrainAvail, "SettingSectionButtons", "SettingSectionDisableButtons"))
                grdDespike.Visibility = Visibility.Collapsed
                grdSmooth.Visibility = Visibility.Visible
                grdKpDcc.Visibility = Visibility.Collapsed
                grdElevation.Visibility = Visibility.Collapsed
            Case PanelActive.KpDcc
                btnDespike.SetResourceReference(StyleProperty, "SettingSectionButtons")
                btnSmooth.SetResourceReference(StyleProperty, "SettingSectionButtons")
                btnKpDcc.SetResourceReference(StyleProperty, If(IsRouteAvail, "SettingSectionActiveButtons", "SettingSectionDisableButtons"))
                btnElevation.SetResourceReference(StyleProperty, If(IsTerrainAvail, "SettingSectionButtons", "SettingSectionDisableButtons"))
                grdDespike.Visibility = Visibility.Collapsed
                grdSmooth.Visibility = Visibility.Collapsed
                grdKpDcc.Visibility = Visibility.Visible
                grdElevation.Visibility = Visibility.Collapsed
                ' Every time this panel is entered, the first route is selected and both boxes are
                ' checked again, replacing earlier choices.
                If IsRouteAvail Then
                    cbxRoutes.SelectedIndex = 0
                    chkKP.IsChecked = True
                    chkDCC.IsChecked = True
                End If
                ' With no route files, the panel can still be opened, but Apply stays disabled, as
                ' it does while an edit runs (Apply disabled all four buttons).
                btnKpDccApply.IsEnabled = IsRouteAvail AndAlso btnDespikeApply.IsEnabled
            Case PanelActive.Elevation
                btnDespike.SetResourceReference(StyleProperty, "SettingSectionButtons")
                btnSmooth.SetResourceReference(StyleProperty, "SettingSectionButtons")
                btnKpDcc.SetResourceReference(StyleProperty, If(IsRouteAvail, "SettingSectionButtons", "SettingSectionDisableButtons"))
                btnElevation.SetResourceReference(StyleProperty, If(IsTerrainAvail, "SettingSectionActiveButtons", "SettingSectionDisableButtons"))
                grdDespike.Visibility = Visibility.Collapsed
                grdSmooth.Visibility = Visibility.Collapsed
                grdKpDcc.Visibility = Visibility.Collapsed
                grdElevation.Visibility = Visibility.Visible
                If IsTerrainAvail Then
                    cbxTerrains.SelectedIndex = 0
                    chkElevationOverride.IsChecked = True
                End If
                ' btnDespikeApply is off only while GoToWork runs, because all four Apply buttons
                ' are switched together. Its state therefore tells whether an edit is in progress.
                btnTerrainApply.IsEnabled = IsTerrainAvail AndAlso btnDespikeApply.IsEnabled

        End Select

    End Sub


    ''' <summary>
    ''' Any exception from loading, editing or saving is caught below and shown in a message box, so
    ''' it does not escape this Async Sub. The Apply buttons are re-enabled afterwards in every
    ''' case.
    ''' </summary>
    Private Async Sub GoToWork()

        'Build EditSettings
        Dim Settings As New AsyncTrackEdit.EditSettings
        Dim DoEdit As New AsyncTrackEdit

        'Loading the selected tracks
        Dim TrackToBeEditResult As List(Of TrackLine) = New List(Of TrackLine)

        Try
            ' Each lbXnav item is cast to CheckBoxItem, so the list box must hold CheckBoxItem
            ' entries. If no item is ticked, TrackFiles stays empty.
            For Each checkBox As CheckBoxItem In lbXnav.Items
                If checkBox.Checked Then
                    ' The path TrackFolder\Name.xnav uses the same names that GetXnavNames
                    ' supplied. If one file fails to read, control jumps to the Catch and none of
                    ' the tracks are edited.
                    Settings.TrackFiles.Add(New TrackLine(FileFunctions.GetXDocumentFromFileName(RefProj.TrackFolder & "\" & checkBox.Name & ".xnav")))
                End If
            Next

            Select Case ActivePage
                Case PanelActive.Despike
                    'Setting edit despike
                    Select Case cbxDespikeValue.SelectedIndex
                        Case 0
                            Settings.ValueToEdit = AsyncTrackEdit.EditValue.Easting
                        Case 1
                            Settings.ValueToEdit = AsyncTrackEdit.EditValue.Northing
                        Case 2
                            Settings.ValueToEdit = AsyncTrackEdit.EditValue.Elevation
                    End Select
                    Settings.SpikeRange = sldDespikeRadious.Value
                    Settings.SpikeTollerance = sldDespikeTollerance.Value
                    TrackToBeEditResult = Await DoEdit.DespikeTracksAsync(Settings)

                Case PanelActive.Smooth

                    'Setting edit smooth
                    Select Case cbxSmoothValue.SelectedIndex
                        Case 0
                            Settings.ValueToEdit = AsyncTrackEdit.EditValue.Easting
                        Case 1
                            Settings.ValueToEdit = AsyncTrackEdit.EditValue.Northing
                        Case 2
                            Settings.ValueToEdit = AsyncTrackEdit.EditValue.Elevation
                    End Select
                    Settings.SmoothIterations = sldSmoothIterations.Value
                    Settings.SmoothRange = sldSmoothRadious.Value
                    TrackToBeEditResult = Await DoEdit.SmoothTracksAsync(Settings)

                Case PanelActive.KpDcc
                    'Setting edit kp-dcc
                    If cbxRoutes.SelectedIndex >= 0 Then
                        ' The route file is read only when this panel's Apply runs, so a bad file
                        ' surfaces as the "Edit failed" message.
                        Settings.RefRoute = New Route(FileFunctions.GetXDocumentFromFileName(RefProj.RouteFolder & "\" & cbxRoutes.SelectedItem.ToString & ".xrte"))
                        Settings.IsKpComputed = chkKP.IsChecked
                        Settings.IsDccComputed = chkDCC.IsChecked
                        ' For example, with both boxes unticked the async call is skipped,
                        ' TrackToBeEditResult stays empty and no file is rewritten.
                        If Settings.IsKpComputed Or Settings.IsDccComputed Then
                            TrackToBeEditResult = Await DoEdit.GetTrackKpDccAsync(Settings)
                        End If
                    End If

                Case PanelActive.Elevation
                    'Setting edit elevation
                    If cbxTerrains.SelectedIndex >= 0 Then
                        ' A terrain file is loaded into a ValrelioTerrain.Grid using the same
                        ' folder, name and extension pattern as routes, with the DTM folder and
                        ' ".xdtm".
                        Settings.RefTerrain = New ValrelioTerrain.Grid(FileFunctions.GetXDocumentFromFileName(RefProj.DtmFolder & "\" & cbxTerrains.SelectedItem.ToString & ".xdtm"))
                        Settings.IsElevationOverrideAll = chkElevationOverride.IsChecked
                        TrackToBeEditResult = Await DoEdit.GetTrackElevetionAsync(Settings)
                    End If

            End Select

            'Save all tracklines
            For Each TrackLine As TrackLine In TrackToBeEditResult
                ' Each result is saved to TrackFolder\Name.xnav, the pattern used to read the
                ' tracks, so it replaces the file that matches the track's Name.
                TrackLine.ToXmlDocument.Save(RefProj.TrackFolder & "\" & TrackLine.Name & ".xnav")
            Next
        Catch ex As Exception
            ' A track, route or terrain that cannot be read or saved ends the edit; the buttons
            ' below come back either way.
            MessageBox.Show("Edit failed: " & ex.Message)
        End Try

        ' This runs after the Try block whether the edit succeeded or failed. UpdateUI still
        ' withholds the KP/DCC and Elevation Apply buttons when routes or terrains are missing,
        ' but only the next time it runs.
        btnDespikeApply.IsEnabled = True
        btnSmoothApply.IsEnabled = True
        btnKpDccApply.IsEnabled = True
        btnTerrainApply.IsEnabled = True

    End Sub


    ''' <summary>
    ''' Each member names one of the four panels. UpdateUI decides which grid to show from it, and
    ''' GoToWork decides which edit to run.
    ''' </summary>
    Private Enum PanelActive
        Despike
        Smooth
        KpDcc
        Elevation
    End Enum

End Class

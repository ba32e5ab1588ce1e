Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Public Class PageExportP190
    Inherits Page

    ''' <summary>
    ''' One row of the track list: Name is the Xnav file name without extension, used both to open
    ''' the track and to name its output file; a Checked value of Nothing counts as unchecked
    ''' wherever it is read.
    ''' </summary>
    Public Class CheckBoxItem
        Public Property Name As String
        Public Property Checked As Boolean?
    End Class 'checkboxItem class for input

    Private RefProj As NavManagerCommons.NavProject
    Private RefWindow As MainWindow
    ''' <summary>
    ''' Shared header state: the SelectionChanged handlers and btnExport_Click write into it, and
    ''' the same instance is handed to the exporter through ExportArguments.
    ''' </summary>
    Private HeaderInfo As NavManagerCommons.P190Header
    ''' <summary>
    ''' True only when the project's header file existed at construction; Loaded and EnableAll use
    ''' it to decide whether the header controls may be enabled.
    ''' </summary>
    Private IsHeaderAvailable As Boolean
    Private PrefixCharCount As Integer

    ''' <summary>Through binding, the view elements are connected with the collection.</summary>
    Public Property Tracks As ObservableCollection(Of CheckBoxItem)
        Get
            Return GetValue(TracksProperty)
        End Get
        Set(value As ObservableCollection(Of CheckBoxItem))
            SetValue(TracksProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Registered as a dependency property so bindings to Tracks resolve once Loaded sets
    ''' DataContext to the page; the list box items read in the click handlers are these same
    ''' CheckBoxItem objects.
    ''' </summary>
    Public Shared ReadOnly TracksProperty As DependencyProperty =
        DependencyProperty.Register("Tracks", GetType(ObservableCollection(Of CheckBoxItem)), GetType(PageExportP190), New PropertyMetadata(Nothing))

    Public Sub New(BaseWindow As MainWindow)
        InitializeComponent()

        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject

        'Load P1/90 header data.
        If File.Exists(RefProj.P190HeaderFile) Then
            ' The header file's XML root initialises the header; when the file is missing, a
            ' default header is used so later code can still read dates, datum and prefix from it.
            HeaderInfo = New NavManagerCommons.P190Header(GetXDocumentFromFileName(RefProj.P190HeaderFile).Root)
            IsHeaderAvailable = True
        Else
            HeaderInfo = New NavManagerCommons.P190Header
            IsHeaderAvailable = False
        End If

        'List all Xnav files in project
        Tracks = New ObservableCollection(Of CheckBoxItem)
        ' Every track starts checked, so exporting without changing anything covers all tracks in
        ' the project.
        For Each t In GetXnavNames(RefProj)
            Dim tr As New CheckBoxItem
            tr.Checked = True
            tr.Name = t
            Tracks.Add(tr)
        Next

        'Add the point location possibilities to the available locations
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.Antenna.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.DeploymentVessel_Location.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.DeploymentVessel_Ramp.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.DeploymentVessel_Stern.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.ReceivingVessel_Location.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.MarineMammel.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.SonicAnomaly.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.FishingGear.ToString)
        Me.cbxCoordinateLocation.Items.Add(NavManagerCommons.P190PointIdentity.PointID.Other.ToString)

        'Add vertical reference locations
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Undefined.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.UnknownDepth.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Water_surface_level.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Vessel_Waterline.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.SeaLoorByReadingOrRealTimeMeasurement.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Soundings_from_unknown_sounding_device.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Soundings_from_known_depth_estimates.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Seafloor_digital_terrain_model.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Geoidal_separation.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Mean_lower_low_water.ToString)
        Me.cbxVerticalDatum.Items.Add(NavManagerCommons.P190VerticalDatums.VerticalDatums.Mean_high_water.ToString)

        'Initialize the export line prefix character count
        Me.PrefixCharCount = 0

    End Sub

    Private Sub PageExportP190_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Deze regel zorgt voor verbinding met de collection via databinding...
        Me.DataContext = Me

        ' Setting SelectedIndex below raises the SelectionChanged handlers, which write the index
        ' back into HeaderInfo and, for vessels, fill the offset list.
        If IsHeaderAvailable Then
            Me.chkHeader.IsEnabled = True
            Me.chkHeader.IsChecked = True
            Me.cbxVessel.IsEnabled = Me.HeaderInfo.IsVesselDefinitionsEnabled
            Me.cbxVesselOffset.IsEnabled = Me.HeaderInfo.IsVesselDefinitionsEnabled
            Me.daySurveyDate.IsEnabled = Me.HeaderInfo.IsSurveyDateEnabled
            Me.dayTapeDate.IsEnabled = Me.HeaderInfo.IsTapeDateEnabled
            ' Selecting the first vessel raises cbxVessel_SelectionChanged, which fills
            ' cbxVesselOffset for it; with no vessel definitions the offset list stays empty.
            If Me.HeaderInfo.VesselDefinitions.Count > 0 Then
                For v As Integer = 0 To Me.HeaderInfo.VesselDefinitions.Count - 1
                    Me.cbxVessel.Items.Add(Me.HeaderInfo.VesselDefinitions(v).Name)
                Next
                'Set the first combobox item
                Me.cbxVessel.SelectedIndex = 0
            End If

            Me.cbxCoordinateLocation.SelectedIndex = Me.HeaderInfo.CoordinateLocation.SelectedIdentity
            Me.cbxVerticalDatum.SelectedIndex = Me.HeaderInfo.VerticalDatum.VerticalDatum

            'set header data
            Me.txtLinePrefix.Text = Me.HeaderInfo.LinePrefix

        Else
            ' Without a header file, index 0 selects the first entry of each list, and the
            ' handlers store 0 into the default header.
            Me.chkHeader.IsEnabled = False
            Me.cbxVessel.IsEnabled = False
            Me.cbxVesselOffset.IsEnabled = False
            Me.daySurveyDate.IsEnabled = False
            Me.dayTapeDate.IsEnabled = False
            Me.cbxCoordinateLocation.SelectedIndex = 0
            Me.cbxVerticalDatum.SelectedIndex = 0

        End If

        'Set elements that have anyway to be set.
        Me.daySurveyDate.SelectedDate = Me.HeaderInfo.SurveyDate
        Me.dayTapeDate.SelectedDate = Me.HeaderInfo.TapeDate
        ' These lines run in both branches; without a header file, the dates and depth text come
        ' from the default header.
        Me.txtDepthPosition.Text = Me.HeaderInfo.VerticalDatum.DepthLocation
        ' The progress bar stays hidden until DisableAll shows it during an export.
        Me.pgbExport.Visibility = System.Windows.Visibility.Collapsed

    End Sub

    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        ' Reports ExportDone to the main window; this handler does nothing else.
        Me.RefWindow.PageReturnEvent(PageResults.ExportDone)
    End Sub

    Private Sub cbxCoordinateLocation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbxCoordinateLocation.SelectionChanged
        Me.HeaderInfo.CoordinateLocation.SelectedIdentity = Me.cbxCoordinateLocation.SelectedIndex
        ' Only Other, the last item added in New, allows a free-text description.
        If Me.cbxCoordinateLocation.SelectedIndex = NavManagerCommons.P190PointIdentity.PointID.Other Then
            Me.txtCoordinateLocation.IsEnabled = True
        Else
            Me.txtCoordinateLocation.IsEnabled = False
        End If
        ' The description box is refilled from HeaderInfo after every selection change, which
        ' replaces any typed text; btnExport_Click copies the box back through
        ' SetOtherIdDescription.
        Me.txtCoordinateLocation.Text = Me.HeaderInfo.CoordinateLocation.IdentityDescription
    End Sub

    Private Sub cbxVerticalDatum_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbxVerticalDatum.SelectionChanged
        ' Stores the list index as the datum value; it takes effect only when the export passes
        ' HeaderInfo to the exporter.
        Me.HeaderInfo.VerticalDatum.VerticalDatum = Me.cbxVerticalDatum.SelectedIndex
    End Sub

    Private Sub cbxVessel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbxVessel.SelectionChanged
        ' The offset list is rebuilt in a fixed order: sources, then streamers, others and offset
        ' names. btnExport_Click depends on sources coming first, because it reads an index below
        ' Sources.Count as a source. Clearing the list first keeps entries from the previously
        ' selected vessel out of it.
        Dim ActVessel As NavManagerCommons.P190Vessel = Me.HeaderInfo.VesselDefinitions(Me.cbxVessel.SelectedIndex)
        Me.cbxVesselOffset.Items.Clear()
        If ActVessel.Sources.Count > 0 Then
            For s As Integer = 0 To ActVessel.Sources.Count - 1
                Me.cbxVesselOffset.Items.Add(ActVessel.Sources(s))
            Next
        End If
        If ActVessel.Streamers.Count > 0 Then
            For c As Integer = 0 To ActVessel.Streamers.Count - 1
                Me.cbxVesselOffset.Items.Add(ActVessel.Streamers(c))
            Next
        End If
        If ActVessel.Others.Count > 0 Then
            For o As Integer = 0 To ActVessel.Others.Count - 1
                Me.cbxVesselOffset.Items.Add(ActVessel.Others(o))
            Next
        End If
        If ActVessel.Offsets.Count > 0 Then
            For o As Integer = 0 To ActVessel.Offsets.Count - 1
                Me.cbxVesselOffset.Items.Add(ActVessel.Offsets(o).Name)
            Next
        End If
    End Sub

    Private Sub btnLinePrefix_Click(sender As Object, e As RoutedEventArgs) Handles btnLinePrefix.Click
        ' Both controls are disabled while the prefix is computed and enabled again at the end.
        Me.txtLinePrefix.IsEnabled = False
        Me.btnLinePrefix.IsEnabled = False

        'Make a list of the checked items.
        Dim CheckedItems As New List(Of String)
        ' Only checked tracks count, taken in list order; the first checked name is the reference
        ' that every other name is compared with.
        For Each item As CheckBoxItem In Me.lbXnav.Items
            If item.Checked Then CheckedItems.Add(item.Name)
        Next

        Dim Prefix As String = ""
        Dim IsNameEqual As Boolean
        Dim MaxNameLength As Integer = 0
        Dim CharCount As Integer = 1
        ' Each pass takes one more leading character of the first name and checks it against every
        ' other name. Prefix is assigned before the check, so on exit it holds one more character
        ' than is kept after the trim below. Example: LINE_A01, LINE_A02 and LINE_B01 stop at
        ' CharCount 6 with Prefix LINE_A, which is trimmed to LINE_. ABC and ABCD stop when the
        ' first name runs out, giving ABC, which is trimmed to AB.
        Do
            'Stop when there are no names or the first name is shorter than the requested prefix.
            If CheckedItems.Count = 0 OrElse CharCount > CheckedItems(0).Length Then Exit Do
            'First char equal for all counts (composing the overall common prefix.
            Prefix = CheckedItems(0).Substring(0, CharCount)
            ' When only one name is checked, this loop never runs, so IsNameEqual stays False; the
            ' Do loop then exits after one character and the trim leaves no prefix.
            For vn As Integer = 1 To CheckedItems.Count - 1
                'loop through vessels having the same prefix
                If CheckedItems(vn).Length >= CharCount AndAlso CheckedItems(vn).Substring(0, CharCount) = Prefix Then
                    IsNameEqual = True
                Else
                    IsNameEqual = False
                    Exit For
                End If 'isNameEqual
            Next 'CheckedItems 'vn

            ' MaxNameLength, the length of the longest checked name, gives the same result on
            ' every pass; it is used only to place the slider below.
            MaxNameLength = CheckedItems(0).Length
            'Advance to next char Loop, till the max string length is reached.
            For vn As Integer = 1 To CheckedItems.Count - 1
                If CheckedItems(vn).Length > MaxNameLength Then MaxNameLength = CheckedItems(vn).Length
            Next
            If Not IsNameEqual Then Exit Do
            ' The loop condition caps the search at 24 characters, matching the 24 character
            ' boxes; 24 matching characters end as a 23-character prefix after the trim.
            CharCount += 1

        Loop While CharCount <= 24

        ' A one-character result also becomes empty, which sends the code to the no-prefix branch
        ' below.
        If Prefix.Length > 1 Then
            Prefix = Prefix.Substring(0, Prefix.Length - 1)
        Else
            Prefix = ""
        End If
        ' Box 00 is always blank; boxes 01 to 24 each show one prefix character, or a space past
        ' the end of the prefix.
        Me.txbPrefix00.Text = " "
        Me.txbPrefix01.Text = If(Prefix.Length >= 1, Prefix.Substring(0, 1), " ")
        Me.txbPrefix02.Text = If(Prefix.Length >= 2, Prefix.Substring(1, 1), " ")
        Me.txbPrefix03.Text = If(Prefix.Length >= 3, Prefix.Substring(2, 1), " ")
        Me.txbPrefix04.Text = If(Prefix.Length >= 4, Prefix.Substring(3, 1), " ")
        Me.txbPrefix05.Text = If(Prefix.Length >= 5, Prefix.Substring(4, 1), " ")
        Me.txbPrefix06.Text = If(Prefix.Length >= 6, Prefix.Substring(5, 1), " ")
        Me.txbPrefix07.Text = If(Prefix.Length >= 7, Prefix.Substring(6, 1), " ")
        Me.txbPrefix08.Text = If(Prefix.Length >= 8, Prefix.Substring(7, 1), " ")
        Me.txbPrefix09.Text = If(Prefix.Length >= 9, Prefix.Substring(8, 1), " ")
        Me.txbPrefix10.Text = If(Prefix.Length >= 10, Prefix.Substring(9, 1), " ")
        Me.txbPrefix11.Text = If(Prefix.Length >= 11, Prefix.Substring(10, 1), " ")
        Me.txbPrefix12.Text = If(Prefix.Length >= 12, Prefix.Substring(11, 1), " ")
        Me.txbPrefix13.Text = If(Prefix.Length >= 13, Prefix.Substring(12, 1), " ")
        Me.txbPrefix14.Text = If(Prefix.Length >= 14, Prefix.Substring(13, 1), " ")
        Me.txbPrefix15.Text = If(Prefix.Length >= 15, Prefix.Substring(14, 1), " ")
        Me.txbPrefix16.Text = If(Prefix.Length >= 16, Prefix.Substring(15, 1), " ")
        Me.txbPrefix17.Text = If(Prefix.Length >= 17, Prefix.Substring(16, 1), " ")
        Me.txbPrefix18.Text = If(Prefix.Length >= 18, Prefix.Substring(17, 1), " ")
        Me.txbPrefix19.Text = If(Prefix.Length >= 19, Prefix.Substring(18, 1), " ")
        Me.txbPrefix20.Text = If(Prefix.Length >= 20, Prefix.Substring(19, 1), " ")
        Me.txbPrefix21.Text = If(Prefix.Length >= 21, Prefix.Substring(20, 1), " ")
        Me.txbPrefix22.Text = If(Prefix.Length >= 22, Prefix.Substring(21, 1), " ")
        Me.txbPrefix23.Text = If(Prefix.Length >= 23, Prefix.Substring(22, 1), " ")
        Me.txbPrefix24.Text = If(Prefix.Length >= 24, Prefix.Substring(23, 1), " ")
        If Prefix.Length >= 1 Then
            ' The slider runs from 0 to the prefix length and starts at the full length, so by
            ' default the whole common prefix is removed from names at export.
            Me.sldPrefix.Maximum = Prefix.Length
            Me.sldPrefix.Minimum = 0
            Me.sldPrefix.Value = Prefix.Length
            ' Placement examples: with MaxNameLength 15 and a 5-character prefix, the slider goes
            ' to column 3 and spans 2 columns. With MaxNameLength 20, it goes to column 0 and
            ' spans 1. Names of 12 characters or fewer give column 0, spanning the prefix length.
            If MaxNameLength > 12 Then
                If MaxNameLength - 12 >= Prefix.Length Then
                    Me.sldPrefix.SetValue(Grid.ColumnProperty, 0)
                    Me.sldPrefix.SetValue(Grid.ColumnSpanProperty, 1)
                Else
                    Me.sldPrefix.SetValue(Grid.ColumnProperty, MaxNameLength - 12)
                    Me.sldPrefix.SetValue(Grid.ColumnSpanProperty, Prefix.Length - (MaxNameLength - 12))
                End If
            Else
                Me.sldPrefix.SetValue(Grid.ColumnProperty, 0)
                Me.sldPrefix.SetValue(Grid.ColumnSpanProperty, Prefix.Length)
            End If
        Else
            'no prefix can be determined.
            Me.txtLinePrefix.Text = Me.HeaderInfo.LinePrefix
            ' In this branch the slider keeps its previous range and value; only its grid
            ' placement is reset.
            Me.sldPrefix.SetValue(Grid.ColumnProperty, 0)
            Me.sldPrefix.SetValue(Grid.ColumnSpanProperty, 1)
        End If

        Me.txtLinePrefix.IsEnabled = True
        Me.btnLinePrefix.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Called before the awaited export, so no setting can change and no second export can start
    ''' while files are written; EnableAll reverses it.
    ''' </summary>
    Private Sub DisableAll()
        'Disable all but progress bar.
        Me.btnDone.IsEnabled = False
        Me.btnExport.IsEnabled = False
        Me.btnLinePrefix.IsEnabled = False
        Me.chkHeader.IsEnabled = False
        Me.cbxCoordinateLocation.IsEnabled = False
        Me.cbxVerticalDatum.IsEnabled = False
        Me.cbxVessel.IsEnabled = False
        Me.cbxVesselOffset.IsEnabled = False
        Me.txtCoordinateLocation.IsEnabled = False
        Me.txtDepthPosition.IsEnabled = False
        Me.txtLinePrefix.IsEnabled = False
        Me.daySurveyDate.IsEnabled = False
        Me.dayTapeDate.IsEnabled = False
        Me.sldPrefix.IsEnabled = False
        Me.pgbExport.Visibility = System.Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Repeats the enabled-state rules that Loaded applies, so changes to those rules must be made
    ''' in both places.
    ''' </summary>
    Private Sub EnableAll()
        'Enable all but progress bar and set conditionally component enabled conditions
        Me.btnDone.IsEnabled = True
        Me.btnExport.IsEnabled = True
        Me.btnLinePrefix.IsEnabled = True
        Me.sldPrefix.IsEnabled = True
        If IsHeaderAvailable Then
            Me.chkHeader.IsEnabled = True
            Me.cbxVessel.IsEnabled = Me.HeaderInfo.IsVesselDefinitionsEnabled
            Me.cbxVesselOffset.IsEnabled = Me.HeaderInfo.IsVesselDefinitionsEnabled
            Me.daySurveyDate.IsEnabled = Me.HeaderInfo.IsSurveyDateEnabled
            Me.dayTapeDate.IsEnabled = Me.HeaderInfo.IsTapeDateEnabled
        Else
            Me.chkHeader.IsEnabled = False
            Me.cbxVessel.IsEnabled = False
            Me.cbxVesselOffset.IsEnabled = False
            Me.daySurveyDate.IsEnabled = False
            Me.dayTapeDate.IsEnabled = False
        End If
        Me.cbxCoordinateLocation.IsEnabled = True
        Me.cbxVerticalDatum.IsEnabled = True
        ' As in cbxCoordinateLocation_SelectionChanged, only Other takes a description.
        Me.txtCoordinateLocation.IsEnabled = (Me.cbxCoordinateLocation.SelectedIndex = NavManagerCommons.P190PointIdentity.PointID.Other)
        Me.txtDepthPosition.IsEnabled = True
        Me.txtLinePrefix.IsEnabled = True
        Me.pgbExport.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    Private Async Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
        'Select output folder.
        Dim CI As CultureInfo = CultureInfo.InvariantCulture
        ' Uses the Windows Forms folder dialog from WPF; cancelling skips the whole export and
        ' leaves the controls untouched.
        Dim BrowseOutFolder = New System.Windows.Forms.FolderBrowserDialog With {
            .Description = "Select the export folder...",
            .RootFolder = System.Environment.SpecialFolder.CommonDocuments,
            .ShowNewFolderButton = True
        }
        If BrowseOutFolder.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

            Me.DisableAll()

            Dim OutFolder As String = BrowseOutFolder.SelectedPath
            Dim Exporter As New NavManagerCommons.FileToP190
            Dim Arguments As New NavManagerCommons.FileToP190.ExportArguments

            'see if header has to be added or user input is received.
            Me.HeaderInfo.VerticalDatum.DepthLocation = Me.txtDepthPosition.Text
            ' Together with the depth text above, this reaches HeaderInfo on every export; the
            ' dates are copied only when header output is checked.
            Me.HeaderInfo.CoordinateLocation.SetOtherIdDescription(Me.txtCoordinateLocation.Text)
            If chkHeader.IsChecked Then
                Me.HeaderInfo.SurveyDate = daySurveyDate.SelectedDate
                Me.HeaderInfo.TapeDate = dayTapeDate.SelectedDate
            End If

            'Create ExportArguments
            Arguments.HeaderInfo = Me.HeaderInfo
            ' Arguments holds the same HeaderInfo instance as the page, so the line prefix
            ' assigned through it below also changes the page's HeaderInfo.
            Arguments.ProjectCRS = RefProj.ProjectCRS
            ' The rounded slider value is the number of leading characters the exporter removes
            ' from each track name; 0 keeps names whole.
            Arguments.NumberOfCharsToSubtractFromNames = CInt(Math.Round(Me.sldPrefix.Value))
            Arguments.HeaderInfo.LinePrefix = Me.txtLinePrefix.Text
            If Arguments.NumberOfCharsToSubtractFromNames > 0 Then
                Dim SelectedItem As CheckBoxItem = Me.Tracks.FirstOrDefault(Function(t) t.Checked.GetValueOrDefault)
                ' When characters are removed, the line prefix becomes the leading characters of
                ' the first checked track (the prefix was found from the checked tracks), replacing the typed text.
                ' Ticks changed since may leave a shorter name first: it is cut as the exporter cuts it.
                If SelectedItem IsNot Nothing Then Arguments.HeaderInfo.LinePrefix = SelectedItem.Name.Substring(0, Math.Min(Arguments.NumberOfCharsToSubtractFromNames, SelectedItem.Name.Length))
            End If


            'Calculate Vessel/offset information for the survey. This is only necessary for the first P1/90 code
            If Me.cbxVessel.IsEnabled Then
                ' Vessel and offset numbers are 1-based; a source number follows the vessel number
                ' directly, while any other offset is placed one space later. Example: vessel
                ' index 0 and offset index 1, with two sources, give "12 "; offset index 3 gives
                ' "1 4"; no offset gives "1" followed by two spaces; no vessel gives two spaces.
                ' When cbxVessel is disabled, the code keeps the ExportArguments default.
                If cbxVessel.SelectedIndex >= 0 Then
                    If cbxVesselOffset.SelectedIndex >= 0 Then
                        Arguments.SelectedVesselCode = (cbxVessel.SelectedIndex + 1).ToString(CI)
                        If Me.cbxVesselOffset.SelectedIndex < Me.HeaderInfo.VesselDefinitions(Me.cbxVessel.SelectedIndex).Sources.Count Then
                            Arguments.SelectedVesselCode += (cbxVesselOffset.SelectedIndex + 1).ToString(CI) + " "
                        Else
                            Arguments.SelectedVesselCode += " " + (cbxVesselOffset.SelectedIndex + 1).ToString(CI)
                        End If
                    Else
                        Arguments.SelectedVesselCode = (cbxVessel.SelectedIndex + 1).ToString(CI) + "  "
                    End If
                Else
                    Arguments.SelectedVesselCode = "  "
                End If
            End If

            ' The checkbox is read at export time, so unchecking it after load leaves the header
            ' records out.
            Arguments.WriteHeaderRecords = Me.chkHeader.IsChecked

            Try
                'Step through all Xnav files
                For Each item As CheckBoxItem In lbXnav.Items
                    If item.Checked Then
                        'Get the Xnav file and put it in the arguments
                        Arguments.TrackFile = GetXDocumentFromFileName(Me.RefProj.TrackFolder + "\" + item.Name + ".xnav")
                        Dim P190result As String = Await Exporter.GetP190DocumentAsync(Arguments)
                        'Make the output file path in the target folder and store the result.
                        Dim outFilename As String = OutFolder + "\" + item.Name + ".190"
                        ' False overwrites an existing output file. UTF8Encoding(False) writes no
                        ' byte-order mark, so the first record starts in column 1.
                        Using outF As StreamWriter = New StreamWriter(outFilename, False, New Text.UTF8Encoding(False))
                            Await outF.WriteAsync(P190result)
                        End Using

                    End If
                Next
            Catch ex As Exception
                ' A track that cannot be read or a file that cannot be written ends the export; the
                ' controls come back either way.
                MessageBox.Show("P1/90 export failed: " & ex.Message)
            End Try

            ' Runs after success or after a caught failure, re-enabling the controls and hiding
            ' the progress bar.
            Me.EnableAll()

        End If

    End Sub
End Class

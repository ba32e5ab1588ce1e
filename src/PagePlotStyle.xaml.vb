' Edits a project's plot style across six panels: track plots, routes and points, and four KP flag
' styles. The constructor reads the style from the project's plot style file into RefStyle, or
' writes a default one there. ChangeTab is the hub: it copies the controls of the panel being left
' into RefStyle, then shows the requested panel and fills its controls from RefStyle. Save, Apply
' and the tab buttons call ChangeTab before reading RefStyle, so edits on screen reach it first.
' Open replaces one part of RefStyle and refills the panel with IsLoading set, and Apply writes
' the whole style back and hands it to the main window.
Imports NavManagerCommons
Imports System.Globalization
Imports ValrelioStringFormats
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows

Public Class PagePlotStyle

    ''' <summary>
    ''' Project taken from the main window; its PlotStyleFile path is where the whole style is read
    ''' at construction and written by Apply.
    ''' </summary>
    Private RefProj As NavProject
    ''' <summary>
    ''' Working style edited by the page. Every panel reads from and writes into it, and only Apply
    ''' stores all of it in the project file and passes it to the main window.
    ''' </summary>
    Private RefStyle As PlotStyle
    ''' <summary>
    ''' Text boxes are written and parsed with the invariant culture, so the decimal separator is
    ''' always a dot whatever the system locale: 2.5 becomes "2.5" and reads back as 2.5.
    ''' </summary>
    Private InvCult As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' NumberStyles.Any also accepts surrounding spaces, group separators and exponents, so "1,000"
    ''' parses as 1000. An integer field accepts "12.0" as 12 but rejects "12.5".
    ''' </summary>
    Private AnyNumb As NumberStyles = NumberStyles.Any
    ''' <summary>
    ''' When True, ChangeTab skips copying the controls into RefStyle and only shows and fills the
    ''' requested panel.
    ''' </summary>
    Private IsLoading As Boolean
    ''' <summary>
    ''' Main window that receives the applied style and the page result.
    ''' </summary>
    Private RefWindow As MainWindow
    ''' <summary>
    ''' Panel currently shown. ChangeTab reads its old value to know which controls to save before
    ''' replacing it with the new one.
    ''' </summary>
    Private ActivePage As AvailableTabs

    ''' <summary>
    ''' The Next and Previous buttons step through the panels in this order and wrap around at
    ''' either end.
    ''' </summary>
    Private Enum AvailableTabs
        Trackplot
        RoutePoint
        ForwardGrid
        ReverseGrid
        ForwardEllipsoid
        ReverseEllipsoid
    End Enum

    ''' <summary>
    ''' The default in the metadata is one PlotStyle created when the type is registered; every page
    ''' that has not set its own value gets that same instance back.
    ''' </summary>
    Public Shared ReadOnly PlanViewStyleProperty As DependencyProperty =
                           DependencyProperty.Register("PlanViewStyle", GetType(PlotStyle),
                           GetType(PagePlotStyle), New PropertyMetadata(New PlotStyle))

    ''' <summary>
    ''' GetValue returns Object, so the getter converts the stored value to PlotStyle.
    ''' </summary>
    Public Property PlanViewStyle As PlotStyle
        Get
            Return GetValue(PlanViewStyleProperty)
        End Get
        Set(value As PlotStyle)
            SetValue(PlanViewStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' RefStyle is ready before Loaded runs, which reads RefStyle's mark type list to fill the
    ''' shape combo.
    ''' </summary>
    Public Sub New(BaseWindow As MainWindow)
        InitializeComponent()
        RefWindow = BaseWindow

        RefProj = BaseWindow.ActiveProject

        ' An existing file is parsed as it is, and exceptions from reading it are not handled
        ' here.
        If IO.File.Exists(RefProj.PlotStyleFile) Then
            RefStyle = New PlotStyle(FileFunctions.GetXDocumentFromFileName(RefProj.PlotStyleFile))
        Else
            ' With no file yet, a default style is written at once, so the file exists even if the
            ' page is cancelled.
            RefStyle = New PlotStyle
            RefStyle.ToXDocument.Save(RefProj.PlotStyleFile)
        End If

    End Sub

#Region "Basic Functions"

    ''' <summary>
    ''' Fills every combo first, because ChangeTab selects items by looking up names and positions
    ''' in these lists.
    ''' </summary>
    Private Sub PagePlotStyle_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' popolo le combo font name
        For Each font In (From s In Fonts.SystemFontFamilies Order By s.Source).ToList
            cbxTrackFontName.Items.Add(font.Source)
            cbxLabelFontName.Items.Add(font.Source)
            cbxTPFontName.Items.Add(font.Source)
        Next

        ' ShapeType is shown by using its enum value as the combo index, but saved by converting
        ' the selected text. The list position of each mark type therefore has to equal its enum
        ' value.
        For Each item In RefStyle.RoutePointsStyle.ListMarkTypes
            cbxTPShapeType.Items.Add(item)
        Next

        ' The selected position is stored as DegreeFormat, so a stored value is an index into this
        ' list.
        For Each item In Formattings.ListDmsFormats
            cbxTPDegreeFormat.Items.Add(item)
        Next

        ' The same applies here: DegreeSign is the position in this list.
        For Each item In Formattings.ListDmsSigns
            cbxTPDegreeSign.Items.Add(item)
        Next

        ' The position equals the number of decimals. Picking "0.123" stores 3, and "0" stores 0.
        cbxTPMetricDecimals.Items.Add("0")
        cbxTPMetricDecimals.Items.Add("0.1")
        cbxTPMetricDecimals.Items.Add("0.12")
        cbxTPMetricDecimals.Items.Add("0.123")
        cbxTPMetricDecimals.Items.Add("0.1234")
        cbxTPMetricDecimals.Items.Add("0.12345")

        ' Degree decimals are encoded the same way, with the position equal to the decimal count.
        cbxTPDegreeDecimals.Items.Add("0")
        cbxTPDegreeDecimals.Items.Add("0.1")
        cbxTPDegreeDecimals.Items.Add("0.12")
        cbxTPDegreeDecimals.Items.Add("0.123")
        cbxTPDegreeDecimals.Items.Add("0.1234")
        cbxTPDegreeDecimals.Items.Add("0.12345")

        ' posiziono sulla prima tab
        ActivePage = AvailableTabs.Trackplot
        ' On the first call the controls hold no style values yet, and the font combos have no
        ' selection. The copy step would overwrite RefStyle with blank values. IsLoading skips
        ' that step for this one call.
        IsLoading = True
        ' Shows the first panel and fills it from RefStyle.
        ChangeTab(ActivePage)
        IsLoading = False

    End Sub

    ''' <summary>
    ''' Runs in two phases. First it saves the controls of ActivePage into RefStyle, unless
    ''' IsLoading is set. Then it makes value the active panel, shows only that panel, and fills its
    ''' controls from RefStyle. Calling it with the current panel commits the edits and refreshes
    ''' the same controls.
    ''' </summary>
    Private Sub ChangeTab(value As AvailableTabs)

        ' A failed parse leaves the stored value unchanged. If "abc" is typed as a height, the old
        ' height stays in RefStyle, and the text box is rewritten from it the next time the panel
        ' is filled.
        Dim TempDouble As Double
        Dim TempInt As Integer

        ' questo codice salva le variabili della pagina corrente all'interno dell'oggetto di stile
        If Not IsLoading Then
            Select Case ActivePage
                Case AvailableTabs.Trackplot
                    ' SelectedItem is Nothing when no font is selected, for example after IndexOf
                    ' below found no match (the font is not installed). The stored name is kept.
                    If cbxTrackFontName.SelectedItem IsNot Nothing Then RefStyle.TrackStyle.TrackFontName = cbxTrackFontName.SelectedItem.ToString
                    ' Combo positions are stored as plain numbers, and the filling phase selects
                    ' by that same number.
                    RefStyle.TrackStyle.TrackFontAlign = cbxTrackFontAlign.SelectedIndex
                    If Double.TryParse(txtTrackFontHeight.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.TrackStyle.TrackFontHeight = TempDouble
                    If Double.TryParse(txtTrackFontWidth.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.TrackStyle.TrackFontWidth = TempDouble
                    RefStyle.TrackStyle.TrackStyle = cbxTrackStyle.SelectedIndex
                    If Double.TryParse(txtTrackSize.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.TrackStyle.TrackSize = TempDouble
                    RefStyle.TrackStyle.TrackColor = ucpTrackColor.SelectedColor
                    If cbxLabelFontName.SelectedItem IsNot Nothing Then RefStyle.TrackStyle.LabelFontName = cbxLabelFontName.SelectedItem.ToString
                    RefStyle.TrackStyle.LabelFontAlign = cbxLabelFontAlign.SelectedIndex
                    If Double.TryParse(txtLabelFontHeight.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.TrackStyle.LabelFontHeight = TempDouble
                    If Double.TryParse(txtLabelFontWidth.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.TrackStyle.LabelFontWidth = TempDouble
                    RefStyle.TrackStyle.LabelStyle = cbxLabelStyle.SelectedIndex
                    ' The label format text is stored exactly as typed, with no check.
                    RefStyle.TrackStyle.LabelFormat = txtLabelFormat.Text
                    If Integer.TryParse(txtLabelStep.Text, AnyNumb, InvCult, TempInt) Then RefStyle.TrackStyle.LabelStep = TempInt
                    RefStyle.TrackStyle.LabelColor = ucpLabelColor.SelectedColor
                    RefStyle.TrackStyle.SimbolStyle = cbxSimbolStyle.SelectedIndex
                    If Double.TryParse(txtSimbolSize.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.TrackStyle.SimbolSize = TempDouble
                    If Integer.TryParse(txtSimbolStep.Text, AnyNumb, InvCult, TempInt) Then RefStyle.TrackStyle.SimbolStep = TempInt
                    RefStyle.TrackStyle.SimbolColor = ucpSimbolColor.SelectedColor
                    RefStyle.TrackStyle.IsOrientationManual = tgbTrackOrientation.IsOn
                    If Double.TryParse(txtOrientationAngle.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.TrackStyle.OrientationAngle = TempDouble

                Case AvailableTabs.RoutePoint
                    If cbxTPFontName.SelectedItem IsNot Nothing Then RefStyle.RoutePointsStyle.FontName = cbxTPFontName.SelectedItem.ToString
                    If Double.TryParse(txtTPFontSize.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.RoutePointsStyle.FontSize = TempDouble
                    ' Converts the shown mark type text back to its enum value through the route
                    ' style's own mapping.
                    RefStyle.RoutePointsStyle.ShapeType = RefStyle.RoutePointsStyle.MarkTypeStringToEnum(cbxTPShapeType.SelectedItem.ToString)
                    If Double.TryParse(txtTPShapeSize.Text, AnyNumb, InvCult, TempDouble) Then RefStyle.RoutePointsStyle.ShapeSize = TempDouble
                    RefStyle.RoutePointsStyle.IsShapeAlign = tgbTPAlignement.IsOn
                    RefStyle.RoutePointsStyle.PointColor = ucpTPColorTP.SelectedColor
                    RefStyle.RoutePointsStyle.RouteColor = ucpTPColorRoute.SelectedColor
                    ' IsChecked is a nullable Boolean, assigned straight to the flag.
                    RefStyle.RoutePointsStyle.IsInfoEnable = chkTPExtra.IsChecked
                    RefStyle.RoutePointsStyle.MetricDecimals = cbxTPMetricDecimals.SelectedIndex
                    RefStyle.RoutePointsStyle.DegreeFormat = cbxTPDegreeFormat.SelectedIndex
                    RefStyle.RoutePointsStyle.DegreeSign = cbxTPDegreeSign.SelectedIndex
                    RefStyle.RoutePointsStyle.DegreeDecimals = cbxTPDegreeDecimals.SelectedIndex

                Case AvailableTabs.ForwardGrid
                    ' Each KP flag panel is a single control. Its whole settings object replaces
                    ' the stored one.
                    RefStyle.ForwardGridFlagStyle = ucpFwdGridKP.ActiveSettings

                Case AvailableTabs.ReverseGrid
                    RefStyle.ReverseGridFlagStyle = ucpRevGridKP.ActiveSettings

                Case AvailableTabs.ForwardEllipsoid
                    RefStyle.ForwardEllipsoidFlagStyle = ucpFwdEllKP.ActiveSettings

                Case AvailableTabs.ReverseEllipsoid
                    RefStyle.ReverseEllipsoidFlagStyle = ucpRevEllKP.ActiveSettings

            End Select
        End If

        ' prelevo variabile della pagina chiamata con value
        ActivePage = value
        ' Second phase: show the requested panel and load its values.
        Select Case ActivePage
            Case AvailableTabs.Trackplot
                ' Hidden, not Collapsed, so hidden panels keep their layout space.
                gridTrackplot.Visibility = Visibility.Visible
                gridRoutePoint.Visibility = Visibility.Hidden
                ucpFwdGridKP.Visibility = Visibility.Hidden
                ucpRevGridKP.Visibility = Visibility.Hidden
                ucpFwdEllKP.Visibility = Visibility.Hidden
                ucpRevEllKP.Visibility = Visibility.Hidden
                txbActiveTab.Text = "Track plots"

                ' IndexOf gives -1 for a font that is not in the list, which clears the selection.
                ' The saving phase then keeps the stored name.
                cbxTrackFontName.SelectedIndex = cbxTrackFontName.Items.IndexOf(RefStyle.TrackStyle.TrackFontName)
                cbxTrackFontAlign.SelectedIndex = RefStyle.TrackStyle.TrackFontAlign
                ' Formatted with the invariant culture so the parse in the saving phase reads it
                ' back unchanged.
                txtTrackFontHeight.Text = RefStyle.TrackStyle.TrackFontHeight.ToString(InvCult)
                txtTrackFontWidth.Text = RefStyle.TrackStyle.TrackFontWidth.ToString(InvCult)
                cbxTrackStyle.SelectedIndex = RefStyle.TrackStyle.TrackStyle
                txtTrackSize.Text = RefStyle.TrackStyle.TrackSize.ToString(InvCult)
                ucpTrackColor.SelectedColor = RefStyle.TrackStyle.TrackColor
                cbxLabelFontName.SelectedIndex = cbxLabelFontName.Items.IndexOf(RefStyle.TrackStyle.LabelFontName)
                cbxLabelFontAlign.SelectedIndex = RefStyle.TrackStyle.LabelFontAlign
                txtLabelFontHeight.Text = RefStyle.TrackStyle.LabelFontHeight.ToString(InvCult)
                txtLabelFontWidth.Text = RefStyle.TrackStyle.LabelFontWidth.ToString(InvCult)
                cbxLabelStyle.SelectedIndex = RefStyle.TrackStyle.LabelStyle
                txtLabelFormat.Text = RefStyle.TrackStyle.LabelFormat
                txtLabelStep.Text = RefStyle.TrackStyle.LabelStep.ToString(InvCult)
                ucpLabelColor.SelectedColor = RefStyle.TrackStyle.LabelColor
                cbxSimbolStyle.SelectedIndex = RefStyle.TrackStyle.SimbolStyle
                txtSimbolSize.Text = RefStyle.TrackStyle.SimbolSize.ToString(InvCult)
                txtSimbolStep.Text = RefStyle.TrackStyle.SimbolStep.ToString(InvCult)
                ucpSimbolColor.SelectedColor = RefStyle.TrackStyle.SimbolColor
                tgbTrackOrientation.IsOn = RefStyle.TrackStyle.IsOrientationManual
                txtOrientationAngle.Text = RefStyle.TrackStyle.OrientationAngle.ToString(InvCult)

            Case AvailableTabs.RoutePoint
                gridTrackplot.Visibility = Visibility.Hidden
                gridRoutePoint.Visibility = Visibility.Visible
                ucpFwdGridKP.Visibility = Visibility.Hidden
                ucpRevGridKP.Visibility = Visibility.Hidden
                ucpFwdEllKP.Visibility = Visibility.Hidden
                ucpRevEllKP.Visibility = Visibility.Hidden
                txbActiveTab.Text = "Routes and Points"

                cbxTPFontName.SelectedIndex = cbxTPFontName.Items.IndexOf(RefStyle.RoutePointsStyle.FontName)
                txtTPFontSize.Text = RefStyle.RoutePointsStyle.FontSize.ToString(InvCult)
                ' The enum value is used directly as the combo index, which relies on the list
                ' order set when the page loaded.
                cbxTPShapeType.SelectedIndex = RefStyle.RoutePointsStyle.ShapeType
                txtTPShapeSize.Text = RefStyle.RoutePointsStyle.ShapeSize.ToString(InvCult)
                tgbTPAlignement.IsOn = RefStyle.RoutePointsStyle.IsShapeAlign
                ucpTPColorTP.SelectedColor = RefStyle.RoutePointsStyle.PointColor
                ucpTPColorRoute.SelectedColor = RefStyle.RoutePointsStyle.RouteColor
                chkTPExtra.IsChecked = RefStyle.RoutePointsStyle.IsInfoEnable
                cbxTPMetricDecimals.SelectedIndex = RefStyle.RoutePointsStyle.MetricDecimals
                cbxTPDegreeFormat.SelectedIndex = RefStyle.RoutePointsStyle.DegreeFormat
                cbxTPDegreeSign.SelectedIndex = RefStyle.RoutePointsStyle.DegreeSign
                cbxTPDegreeDecimals.SelectedIndex = RefStyle.RoutePointsStyle.DegreeDecimals

            Case AvailableTabs.ForwardGrid
                gridTrackplot.Visibility = Visibility.Hidden
                gridRoutePoint.Visibility = Visibility.Hidden
                ucpFwdGridKP.Visibility = Visibility.Visible
                ucpRevGridKP.Visibility = Visibility.Hidden
                ucpFwdEllKP.Visibility = Visibility.Hidden
                ucpRevEllKP.Visibility = Visibility.Hidden
                txbActiveTab.Text = "Forward Grid KP Flags"

                ' The flag control is filled from the stored settings object.
                ucpFwdGridKP.ActiveSettings = RefStyle.ForwardGridFlagStyle

            Case AvailableTabs.ReverseGrid
                gridTrackplot.Visibility = Visibility.Hidden
                gridRoutePoint.Visibility = Visibility.Hidden
                ucpFwdGridKP.Visibility = Visibility.Hidden
                ucpRevGridKP.Visibility = Visibility.Visible
                ucpFwdEllKP.Visibility = Visibility.Hidden
                ucpRevEllKP.Visibility = Visibility.Hidden
                txbActiveTab.Text = "Reverse Grid KP Flags"

                ucpRevGridKP.ActiveSettings = RefStyle.ReverseGridFlagStyle

            Case AvailableTabs.ForwardEllipsoid
                gridTrackplot.Visibility = Visibility.Hidden
                gridRoutePoint.Visibility = Visibility.Hidden
                ucpFwdGridKP.Visibility = Visibility.Hidden
                ucpRevGridKP.Visibility = Visibility.Hidden
                ucpFwdEllKP.Visibility = Visibility.Visible
                ucpRevEllKP.Visibility = Visibility.Hidden
                txbActiveTab.Text = "Forward Ellipsoid KP Flags"

                ucpFwdEllKP.ActiveSettings = RefStyle.ForwardEllipsoidFlagStyle

            Case AvailableTabs.ReverseEllipsoid
                gridTrackplot.Visibility = Visibility.Hidden
                gridRoutePoint.Visibility = Visibility.Hidden
                ucpFwdGridKP.Visibility = Visibility.Hidden
                ucpRevGridKP.Visibility = Visibility.Hidden
                ucpFwdEllKP.Visibility = Visibility.Hidden
                ucpRevEllKP.Visibility = Visibility.Visible
                txbActiveTab.Text = "Reverse Ellipsoid KP Flags"

                ucpRevEllKP.ActiveSettings = RefStyle.ReverseEllipsoidFlagStyle

        End Select

    End Sub

#End Region


#Region "Buttons and Boxes"

    ''' <summary>
    ''' Replaces only the part of RefStyle that belongs to the current panel with the contents of a
    ''' file the user picks.
    ''' </summary>
    Private Sub btnOpenSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenSettings.Click

        Dim OFD As New System.Windows.Forms.OpenFileDialog

        Select Case ActivePage
            Case AvailableTabs.Trackplot
                OFD.Filter = "TrackPlot config file (*.xtr)|*.xtr"
                ' Track plot files start in a NavManager folder under the shared documents folder.
                OFD.InitialDirectory = "" & Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) &
                                       "\NavManager\CommonFiles\TrackPlot\"
                OFD.DefaultExt = "xtr"
            Case AvailableTabs.RoutePoint
                OFD.Filter = "Route & Point config file (*.xrt)|*.xrt"
                OFD.InitialDirectory = "" & Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) &
                                       "\NavManager\CommonFiles\RoutePlot\"
                OFD.DefaultExt = "xrt"
            Case AvailableTabs.ForwardGrid,
                 AvailableTabs.ReverseGrid,
                 AvailableTabs.ForwardEllipsoid,
                 AvailableTabs.ReverseEllipsoid
                OFD.Filter = "KP Flag config file (*.xkp)|*.xkp"
                ' KP flag files start in the same RoutePlot folder as route and point files.
                OFD.InitialDirectory = "" & Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) &
                                       "\NavManager\CommonFiles\RoutePlot\"
                OFD.DefaultExt = "xkp"
        End Select
        OFD.FilterIndex = 1
        ' The dialog accepts only a file that exists. AddExtension appends DefaultExt when the name
        ' has none.
        OFD.CheckFileExists = True
        OFD.AddExtension = True
        OFD.Multiselect = False

        ' Nothing reaches the project file here. The loaded part is kept only in RefStyle until
        ' Apply.
        If OFD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Select Case ActivePage
                Case AvailableTabs.Trackplot
                    ' Each file type is parsed by the properties class of its own part.
                    Dim NewStyle As New TrackProperties(FileFunctions.GetXDocumentFromFileName(OFD.FileName))
                    RefStyle.TrackStyle = NewStyle
                Case AvailableTabs.RoutePoint
                    Dim NewStyle As New FlagTpProperties(FileFunctions.GetXDocumentFromFileName(OFD.FileName))
                    RefStyle.RoutePointsStyle = NewStyle
                Case AvailableTabs.ForwardGrid
                    Dim NewFlag As New FlagKpProperties(FileFunctions.GetXDocumentFromFileName(OFD.FileName))
                    RefStyle.ForwardGridFlagStyle = NewFlag
                Case AvailableTabs.ReverseGrid
                    Dim NewFlag As New FlagKpProperties(FileFunctions.GetXDocumentFromFileName(OFD.FileName))
                    RefStyle.ReverseGridFlagStyle = NewFlag
                Case AvailableTabs.ForwardEllipsoid
                    Dim NewFlag As New FlagKpProperties(FileFunctions.GetXDocumentFromFileName(OFD.FileName))
                    RefStyle.ForwardEllipsoidFlagStyle = NewFlag
                Case AvailableTabs.ReverseEllipsoid
                    Dim NewFlag As New FlagKpProperties(FileFunctions.GetXDocumentFromFileName(OFD.FileName))
                    RefStyle.ReverseEllipsoidFlagStyle = NewFlag
            End Select
            ' The controls still show the old values: IsLoading skips copying them over the part
            ' just read, so the tab is filled from it.
            IsLoading = True
            ChangeTab(ActivePage)
            IsLoading = False
        End If

    End Sub

    ''' <summary>
    ''' Commits the panel's edits into RefStyle first, so the file written below matches what is on
    ''' screen.
    ''' </summary>
    Private Sub btnSaveSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveSettings.Click
        ChangeTab(ActivePage)

        Dim SFD As New System.Windows.Forms.SaveFileDialog

        Select Case ActivePage
            Case AvailableTabs.Trackplot
                SFD.Filter = "TrackPlot config file (*.xtr)|*.xtr"
                SFD.InitialDirectory = "" & Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) &
                                       "\NavManager\CommonFiles\TrackPlot\"
                SFD.DefaultExt = "xtr"
            Case AvailableTabs.RoutePoint
                SFD.Filter = "Route & Point config file (*.xrt)|*.xrt"
                SFD.InitialDirectory = "" & Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) &
                                       "\NavManager\CommonFiles\RoutePlot\"
                SFD.DefaultExt = "xrt"
            Case AvailableTabs.ForwardGrid,
                 AvailableTabs.ReverseGrid,
                 AvailableTabs.ForwardEllipsoid,
                 AvailableTabs.ReverseEllipsoid
                SFD.Filter = "KP Flag config file (*.xkp)|*.xkp"
                SFD.InitialDirectory = "" & Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) &
                                       "\NavManager\CommonFiles\RoutePlot\"
                SFD.DefaultExt = "xkp"
        End Select
        SFD.FilterIndex = 1
        ' A new file name is allowed, so this dialog can create files.
        SFD.CheckFileExists = False
        SFD.AddExtension = True

        ' Writes only the part of the style for the current panel, not the whole PlotStyle.
        If SFD.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Select Case ActivePage
                Case AvailableTabs.Trackplot
                    RefStyle.TrackStyle.ToXmlDocument.Save(SFD.FileName)
                Case AvailableTabs.RoutePoint
                    RefStyle.RoutePointsStyle.ToXmlDocument.Save(SFD.FileName)
                Case AvailableTabs.ForwardGrid
                    RefStyle.ForwardGridFlagStyle.ToXmlDocument.Save(SFD.FileName)
                Case AvailableTabs.ReverseGrid
                    RefStyle.ReverseGridFlagStyle.ToXmlDocument.Save(SFD.FileName)
                Case AvailableTabs.ForwardEllipsoid
                    RefStyle.ForwardEllipsoidFlagStyle.ToXmlDocument.Save(SFD.FileName)
                Case AvailableTabs.ReverseEllipsoid
                    RefStyle.ReverseEllipsoidFlagStyle.ToXmlDocument.Save(SFD.FileName)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Commits the visible panel, then stores the whole style, including panels never opened, in
    ''' the project's file.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click

        ChangeTab(ActivePage)

        RefStyle.ToXDocument.Save(RefProj.PlotStyleFile)
        ' The window's style is what the plan view, the exports and Save project use.
        RefWindow.PlanViewStyle = RefStyle

        ' Tells the main window that new settings were applied.
        RefWindow.PageReturnEvent(PageResults.NewSettings)

    End Sub

    ''' <summary>
    ''' Leaves without saving. RefStyle and all edits are dropped, and the project file keeps
    ''' whatever it held.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        RefWindow.PageReturnEvent(PageResults.None)

    End Sub

    ''' <summary>
    ''' Each step saves the current panel into RefStyle before showing the next one, so edits
    ''' survive moving between panels.
    ''' </summary>
    Private Sub btnNextTab_Click(sender As Object, e As RoutedEventArgs) Handles btnNextTab.Click
        Select Case ActivePage
            Case AvailableTabs.Trackplot
                ChangeTab(AvailableTabs.RoutePoint)
            Case AvailableTabs.RoutePoint
                ChangeTab(AvailableTabs.ForwardGrid)
            Case AvailableTabs.ForwardGrid
                ChangeTab(AvailableTabs.ReverseGrid)
            Case AvailableTabs.ReverseGrid
                ChangeTab(AvailableTabs.ForwardEllipsoid)
            Case AvailableTabs.ForwardEllipsoid
                ChangeTab(AvailableTabs.ReverseEllipsoid)
            Case AvailableTabs.ReverseEllipsoid
                ChangeTab(AvailableTabs.Trackplot)
        End Select
    End Sub

    ''' <summary>
    ''' Mirrors the Next button in reverse order, going from the first panel back to the last.
    ''' </summary>
    Private Sub btnPreviousTab_Click(sender As Object, e As RoutedEventArgs) Handles btnPreviousTab.Click
        Select Case ActivePage
            Case AvailableTabs.Trackplot
                ChangeTab(AvailableTabs.ReverseEllipsoid)
            Case AvailableTabs.RoutePoint
                ChangeTab(AvailableTabs.Trackplot)
            Case AvailableTabs.ForwardGrid
                ChangeTab(AvailableTabs.RoutePoint)
            Case AvailableTabs.ReverseGrid
                ChangeTab(AvailableTabs.ForwardGrid)
            Case AvailableTabs.ForwardEllipsoid
                ChangeTab(AvailableTabs.ReverseGrid)
            Case AvailableTabs.ReverseEllipsoid
                ChangeTab(AvailableTabs.ForwardEllipsoid)
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Handles the size changes of all three color pickers. A picker that grows or shrinks changes
    ''' the content height, so the scroll viewer is laid out again at once to keep its scroll range
    ''' in step.
    ''' </summary>
    Private Sub ucpLabelColor_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles ucpTrackColor.SizeChanged, ucpSimbolColor.SizeChanged, ucpLabelColor.SizeChanged
        scrlView.UpdateLayout()

    End Sub
End Class

' Edits the P190 header settings of the active project, which are held in one P190Header object,
' HeaderInfo, that every handler reads or writes. Only one of five panels shows at a time.
' ChangeTab switches panels, and first copies the two datum editors back into HeaderInfo, because
' those editors are not written through on each change the way the text boxes, check boxes and
' date pickers are. The vessel section rebuilds its list boxes from HeaderInfo.VesselDefinitions
' after each add, delete or rename, so list positions line up with the collections they index.
' HeaderInfo goes to disk as XML, either in the project's header file (on construction and Apply)
' or in a chosen .xp1 file (through the open and save buttons).
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports ValrelioRoute.Constants
Imports NavManagerCommons
Imports ValrelioMathLib
Imports ValrelioDatum
Imports ValrelioStringFormats
Imports ValrelioStringFormats.Formattings


Partial Public Class PageP190Header : Inherits Page

    ''' <summary>
    ''' The single header being edited. Opening an .xp1 file replaces this object, so code must read
    ''' it through the property each time and not keep its own copy.
    ''' </summary>
    Property HeaderInfo As P190Header
    ''' <summary>
    ''' Culture for every number shown or parsed here, so offsets and the clock value use a dot as
    ''' the decimal mark whatever the machine settings.
    ''' </summary>
    Dim InvCult As CultureInfo = CultureInfo.InvariantCulture
    Dim AnyNumb As NumberStyles = NumberStyles.Any
    Dim AllEllipsoids As New EpsgEllipsoids
    Dim EventDisabled As Boolean

    Dim LatLonFormat As DmsFormat
    Dim LatLonSign As DmsSign

    ''' <summary>
    ''' The project that owns the header file and supplies ProjectCRS for the copy buttons. Only the
    ''' BaseWindow constructor sets this and RefWindow.
    ''' </summary>
    Dim RefProj As NavProject
    Dim RefWindow As MainWindow

    ''' <summary>
    ''' The panel now on screen. ChangeTab, Apply and Save use it to decide whether a datum editor
    ''' still holds values not yet copied into HeaderInfo.
    ''' </summary>
    Dim ActiveTab As AvailableTabs

    ''' <summary>
    ''' Amount added or taken away per click of the clock offset buttons. With the ±12 limits below,
    ''' the offset moves in 49 possible values from -12 to 12.
    ''' </summary>
    Dim ClockStep As Single = 0.5

#Region "Inits"

    ''' <summary>
    ''' Builds a page with an empty default header and no project or main window, so nothing is
    ''' loaded from or saved to a project file.
    ''' </summary>
    Sub New()

        InitializeComponent()

        HeaderInfo = New P190Header()
        ActiveTab = AvailableTabs.General

    End Sub

    ''' <summary>
    ''' Ties the page to the main window and its active project. The header comes from the project's
    ''' header file when that file exists. Otherwise a default header is created and written at
    ''' once, so the file exists from then on.
    ''' </summary>
    Sub New(BaseWindow As MainWindow)

        InitializeComponent()

        RefWindow = BaseWindow

        RefProj = BaseWindow.ActiveProject

        If File.Exists(RefProj.P190HeaderFile) Then
            HeaderInfo = New P190Header(FileFunctions.GetXDocumentFromFileName(RefProj.P190HeaderFile).Root)
        Else
            HeaderInfo = New P190Header
            SaveHeaderFile()
        End If

        ActiveTab = AvailableTabs.General

    End Sub

    ''' <summary>
    ''' Runs when the page is shown. It sets the data context for any XAML bindings and then
    ''' displays the remembered panel. On a first load that is General, whose panel has no datum
    ''' editor, so ChangeTab's capture step changes nothing.
    ''' </summary>
    Private Sub PageP190Header_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Me.DataContext = HeaderInfo
        EventDisabled = False

        ChangeTab(ActiveTab)

    End Sub

    ''' <summary>
    ''' Serializes HeaderInfo into a new XDocument and overwrites the project's header file with it.
    ''' The .xp1 save button writes to a user-chosen file instead.
    ''' </summary>
    Private Sub SaveHeaderFile()
        Dim ReturnXml As New XDocument

        ReturnXml.Add(HeaderInfo.ToXml)

        ReturnXml.Save(RefProj.P190HeaderFile)
    End Sub

#End Region

#Region "Button Events"

    ''' <summary>
    ''' The visible datum editor has not yet been copied into HeaderInfo, so it is harvested here
    ''' before saving. Otherwise edits made on the current datum tab would be lost.
    ''' </summary>
    Private Sub ApplyButton_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click
        Select Case ActiveTab
            Case AvailableTabs.SurveyDatum
                HeaderInfo.GeodeticDatumSurvey = prjSurvey.ActiveProjection
                HeaderInfo.IsGeodeticDatumSurveyEnabled = chkSurveyDatum.IsChecked
            Case AvailableTabs.ProcessDatum
                HeaderInfo.GeodeticDatumPost = prjProcess.ActiveProjection
                HeaderInfo.IsGeodeticDatumPostEnabled = chkPostDatum.IsChecked
        End Select

        ' Saves before notifying the main window, so the file is current when the window reacts to
        ' NewSettings.
        SaveHeaderFile()
        RefWindow.PageReturnEvent(PageResults.NewSettings)
    End Sub

    ''' <summary>
    ''' Leaves without writing the project file. Edits already pushed into HeaderInfo by the field
    ''' handlers stay only in this page's memory.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        RefWindow.PageReturnEvent(PageResults.None)
    End Sub

    ''' <summary>
    ''' The leaving panel's datum editor is copied into HeaderInfo before ActiveTab changes, because
    ''' after the switch the code no longer knows which editor was showing. For example, going from
    ''' SurveyDatum to Preview stores prjSurvey's projection first, so the preview includes it.
    ''' </summary>
    Private Sub ChangeTab(value As AvailableTabs)

        Select Case ActiveTab
            Case AvailableTabs.SurveyDatum
                HeaderInfo.GeodeticDatumSurvey = prjSurvey.ActiveProjection
                HeaderInfo.IsGeodeticDatumSurveyEnabled = chkSurveyDatum.IsChecked
            Case AvailableTabs.ProcessDatum
                HeaderInfo.GeodeticDatumPost = prjProcess.ActiveProjection
                HeaderInfo.IsGeodeticDatumPostEnabled = chkPostDatum.IsChecked
        End Select

        ' Must come after the capture step and before the display step. Capturing uses the old
        ' value and displaying uses the new one.
        ActiveTab = value

        Select Case value
            Case AvailableTabs.General
                gridP1Header.Visibility = Visibility.Visible
                gridVessels.Visibility = Visibility.Collapsed
                gridDatumSurvey.Visibility = Visibility.Collapsed
                gridDatumPost.Visibility = Visibility.Collapsed
                txbPreview.Visibility = Visibility.Collapsed

                txbActiveTab.Text = "General"

                ' Refills the General controls from HeaderInfo. This also fires their TextChanged
                ' handlers, which write the values back and cut any over-long text to 48
                ' characters.
                UpdateGeneralTab()

            Case AvailableTabs.Vessels
                gridP1Header.Visibility = Visibility.Collapsed
                gridVessels.Visibility = Visibility.Visible
                gridDatumSurvey.Visibility = Visibility.Collapsed
                gridDatumPost.Visibility = Visibility.Collapsed
                txbPreview.Visibility = Visibility.Collapsed

                txbActiveTab.Text = "Vessels"

                UpdateVesselTab()

            Case AvailableTabs.SurveyDatum
                gridP1Header.Visibility = Visibility.Collapsed
                gridVessels.Visibility = Visibility.Collapsed
                gridDatumSurvey.Visibility = Visibility.Visible
                gridDatumPost.Visibility = Visibility.Collapsed
                txbPreview.Visibility = Visibility.Collapsed

                txbActiveTab.Text = "Survey Datum"

                ' The datum editor is loaded from HeaderInfo each time the panel opens, which is
                ' why it must be copied back when the panel is left.
                prjSurvey.ActiveProjection = HeaderInfo.GeodeticDatumSurvey
                chkSurveyDatum.IsChecked = HeaderInfo.IsGeodeticDatumSurveyEnabled

            Case AvailableTabs.ProcessDatum
                gridP1Header.Visibility = Visibility.Collapsed
                gridVessels.Visibility = Visibility.Collapsed
                gridDatumSurvey.Visibility = Visibility.Collapsed
                gridDatumPost.Visibility = Visibility.Visible
                txbPreview.Visibility = Visibility.Collapsed

                txbActiveTab.Text = "Process Datum"

                prjProcess.ActiveProjection = HeaderInfo.GeodeticDatumPost
                chkPostDatum.IsChecked = HeaderInfo.IsGeodeticDatumPostEnabled

            Case AvailableTabs.Preview
                gridP1Header.Visibility = Visibility.Collapsed
                gridVessels.Visibility = Visibility.Collapsed
                gridDatumSurvey.Visibility = Visibility.Collapsed
                gridDatumPost.Visibility = Visibility.Collapsed
                txbPreview.Visibility = Visibility.Visible

                txbActiveTab.Text = "Preview"

                ' The preview is built from HeaderInfo only when this panel opens, so it reflects
                ' all edits captured up to now.
                txbPreview.Text = HeaderInfo.GetHeaderStrings

        End Select

    End Sub

    Private Sub btnOpenHeaderFile_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenHeaderFile.Click
        Dim OpenFileDlg As New System.Windows.Forms.OpenFileDialog()

        OpenFileDlg.Filter = "P190 Header config file (*.xp1)|*.xp1"
        OpenFileDlg.FilterIndex = 1
        OpenFileDlg.CheckFileExists = False

        ' Starts browsing in the shared P190 folder under the all-users Documents folder.
        OpenFileDlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) &
            "\NavManager\CommonFiles\P190\"
        OpenFileDlg.AddExtension = True
        OpenFileDlg.DefaultExt = "xp1"


        OpenFileDlg.Multiselect = False

        If OpenFileDlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then

            Dim InputXml As XDocument = FileFunctions.GetXDocumentFromFileName(OpenFileDlg.FileName)

            Try
                ' Setting ActiveTab to General before ChangeTab runs means the capture step copies
                ' nothing, so the datum editors still showing the previous header cannot overwrite
                ' the newly loaded one. If the constructor throws, HeaderInfo and ActiveTab stay
                ' as they were.
                HeaderInfo = New P190Header(InputXml.Root)
                ' A datum tab on screen still shows the old header: ChangeTab must not copy it in.
                ActiveTab = AvailableTabs.General
            Catch ex As Exception

            End Try
            ' Redisplays the General panel so its controls show whichever header is now current.
            ChangeTab(AvailableTabs.General)

        End If

    End Sub

    Private Sub btnSaveHeaderFile_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveHeaderFile.Click
        ' Harvests the visible datum editor so the exported file matches what is on screen, the
        ' same as Apply does.
        Select Case ActiveTab
            Case AvailableTabs.SurveyDatum
                HeaderInfo.GeodeticDatumSurvey = prjSurvey.ActiveProjection
                HeaderInfo.IsGeodeticDatumSurveyEnabled = chkSurveyDatum.IsChecked
            Case AvailableTabs.ProcessDatum
                HeaderInfo.GeodeticDatumPost = prjProcess.ActiveProjection
                HeaderInfo.IsGeodeticDatumPostEnabled = chkPostDatum.IsChecked
        End Select

        Dim SaveProjDlg As New System.Windows.Forms.SaveFileDialog

        SaveProjDlg.Filter = "P190 Header config file (*.xp1)|*.xp1"
        SaveProjDlg.FilterIndex = 1
        SaveProjDlg.CheckFileExists = False
        SaveProjDlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) &
            "\NavManager\CommonFiles\P190\"

        SaveProjDlg.AddExtension = True
        SaveProjDlg.DefaultExt = "xp1"

        ' Writes only to the chosen file. The project's header file changes only through Apply.
        If SaveProjDlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then

            Dim OutputXML As New XDocument

            OutputXML.Add(HeaderInfo.ToXml)

            OutputXML.Save(SaveProjDlg.FileName)

        End If

    End Sub

    ''' <summary>
    ''' Steps forward through the panels in enum order and wraps from Preview back to General.
    ''' </summary>
    Private Sub btnNextTab_Click(sender As Object, e As RoutedEventArgs) Handles btnNextTab.Click
        Select Case ActiveTab
            Case AvailableTabs.General
                ChangeTab(AvailableTabs.Vessels)
            Case AvailableTabs.Vessels
                ChangeTab(AvailableTabs.SurveyDatum)
            Case AvailableTabs.SurveyDatum
                ChangeTab(AvailableTabs.ProcessDatum)
            Case AvailableTabs.ProcessDatum
                ChangeTab(AvailableTabs.Preview)
            Case AvailableTabs.Preview
                ChangeTab(AvailableTabs.General)
        End Select

    End Sub

    ''' <summary>
    ''' Steps backward through the same cycle, wrapping from General to Preview.
    ''' </summary>
    Private Sub btnPreviousTab_Click(sender As Object, e As RoutedEventArgs) Handles btnPreviousTab.Click

        Select Case ActiveTab
            Case AvailableTabs.General
                ChangeTab(AvailableTabs.Preview)
            Case AvailableTabs.Vessels
                ChangeTab(AvailableTabs.General)
            Case AvailableTabs.SurveyDatum
                ChangeTab(AvailableTabs.Vessels)
            Case AvailableTabs.ProcessDatum
                ChangeTab(AvailableTabs.SurveyDatum)
            Case AvailableTabs.Preview
                ChangeTab(AvailableTabs.ProcessDatum)
        End Select

    End Sub

    ''' <summary>
    ''' Replaces the survey datum with the project's CRS and refreshes the editor. Without the
    ''' refresh, leaving the tab would copy the old editor value back over it.
    ''' </summary>
    Private Sub btnSurveyCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnSurveyCopy.Click
        HeaderInfo.GeodeticDatumSurvey = RefProj.ProjectCRS
        prjSurvey.ActiveProjection = HeaderInfo.GeodeticDatumSurvey
    End Sub

    ''' <summary>
    ''' Writes through at once. ChangeTab also re-reads this box when the tab is left, so both paths
    ''' store the same value.
    ''' </summary>
    Private Sub chkSurveyDatum_Click(sender As Object, e As RoutedEventArgs) Handles chkSurveyDatum.Click
        HeaderInfo.IsGeodeticDatumSurveyEnabled = chkSurveyDatum.IsChecked
    End Sub

    ''' <summary>
    ''' Does the same as the survey copy, but for the processing datum and its editor.
    ''' </summary>
    Private Sub btnPostCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnPostCopy.Click
        HeaderInfo.GeodeticDatumPost = RefProj.ProjectCRS
        prjProcess.ActiveProjection = HeaderInfo.GeodeticDatumPost
    End Sub

    Private Sub chkPostDatum_Click(sender As Object, e As RoutedEventArgs) Handles chkPostDatum.Click
        HeaderInfo.IsGeodeticDatumPostEnabled = chkPostDatum.IsChecked
    End Sub

#End Region

#Region "Vessels events"

    ''' <summary>
    ''' Appends a new vessel and rebuilds the vessel list. Clearing that list drops its selection,
    ''' so no vessel is selected afterwards and the child lists empty.
    ''' </summary>
    Private Sub btnVesselAdd_Click() Handles btnVesselAdd.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

        HeaderInfo.VesselDefinitions.Add(New P190Vessel)

        UpdateVesselTab()

    End Sub

    ''' <summary>
    ''' Opens the rename panel for the selected vessel. The list was built in VesselDefinitions
    ''' order, so SelectedIndex points straight into that collection.
    ''' </summary>
    Private Sub btnVesselEdit_Click() Handles btnVesselEdit.Click

        If lstVessel.SelectedIndex >= 0 Then
            stkVesselEdit.Visibility = Visibility.Visible
            stkSourceEdit.Visibility = Visibility.Collapsed
            stkStreamerEdit.Visibility = Visibility.Collapsed
            stkOtherEdit.Visibility = Visibility.Collapsed
            stkOffsetEdit.Visibility = Visibility.Collapsed

            txtVesselEdit.Text = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Name
        End If


    End Sub

    ''' <summary>
    ''' Hides every edit panel before removing the vessel, so no panel is left showing an item whose
    ''' index has shifted.
    ''' </summary>
    Private Sub btnVesselDelete_Click() Handles btnVesselDelete.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

        If lstVessel.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions.RemoveAt(lstVessel.SelectedIndex)

            UpdateVesselTab()
        End If


    End Sub

    ''' <summary>
    ''' Renames the selected vessel from the text box, then rebuilds the list to show the new name.
    ''' The rebuild also clears the selection.
    ''' </summary>
    Private Sub btnVesselApply_Click() Handles btnVesselApply.Click

        If lstVessel.SelectedIndex >= 0 Then

            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Name = txtVesselEdit.Text
            UpdateVesselTab()

        End If


    End Sub

    ''' <summary>
    ''' Adds a placeholder source to the selected vessel. Calling the vessel selection handler
    ''' refills all four child lists from the model, so their positions match the collections again.
    ''' </summary>
    Private Sub btnSourceAdd_Click() Handles btnSourceAdd.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

        If lstVessel.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Sources.Add("New Source")

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' The child lists hold items only while a vessel is selected, because the vessel selection
    ''' handler clears them otherwise. So a source selection implies lstVessel.SelectedIndex is
    ''' valid here.
    ''' </summary>
    Private Sub btnSourceEdit_Click() Handles btnSourceEdit.Click

        If lstSource.SelectedIndex >= 0 Then
            stkVesselEdit.Visibility = Visibility.Collapsed
            stkSourceEdit.Visibility = Visibility.Visible
            stkStreamerEdit.Visibility = Visibility.Collapsed
            stkOtherEdit.Visibility = Visibility.Collapsed
            stkOffsetEdit.Visibility = Visibility.Collapsed

            txtSourceEdit.Text = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Sources(lstSource.SelectedIndex)

        End If

    End Sub

    ''' <summary>
    ''' Removes the selected source and refills the child lists. Items after it move up one place,
    ''' which is why the edit panels are hidden first.
    ''' </summary>
    Private Sub btnSourceDelete_Click() Handles btnSourceDelete.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

        If lstSource.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Sources.RemoveAt(lstSource.SelectedIndex)

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Writes the edited text over the selected source string, then refills the lists to show it.
    ''' </summary>
    Private Sub btnSourceApply_Click() Handles btnSourceApply.Click

        If lstSource.SelectedIndex >= 0 Then

            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Sources(lstSource.SelectedIndex) = txtSourceEdit.Text

            lstVessel_SelectionChanged()

        End If


    End Sub

    ''' <summary>
    ''' Adds a placeholder streamer to the selected vessel and refills the child lists, the same way
    ''' as for sources.
    ''' </summary>
    Private Sub btnStreamerAdd_Click() Handles btnStreamerAdd.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

        If lstVessel.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Streamers.Add("New Streamer")

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Loads the selected streamer's text into its edit panel. The vessel index is valid for the
    ''' same reason as in the source editor.
    ''' </summary>
    Private Sub btnStreamerEdit_Click() Handles btnStreamerEdit.Click

        If lstStreamer.SelectedIndex >= 0 Then
            stkVesselEdit.Visibility = Visibility.Collapsed
            stkSourceEdit.Visibility = Visibility.Collapsed
            stkStreamerEdit.Visibility = Visibility.Visible
            stkOtherEdit.Visibility = Visibility.Collapsed
            stkOffsetEdit.Visibility = Visibility.Collapsed

            txtStreamerEdit.Text = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Streamers(lstStreamer.SelectedIndex)

        End If


    End Sub

    ''' <summary>
    ''' Removes the selected streamer and refills the child lists, hiding any edit panel first.
    ''' </summary>
    Private Sub btnStreamerDelete_Click() Handles btnStreamerDelete.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

        If lstStreamer.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Streamers.RemoveAt(lstStreamer.SelectedIndex)

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Stores the edited streamer text and refreshes the lists.
    ''' </summary>
    Private Sub btnStreamerApply_Click() Handles btnStreamerApply.Click

        If lstStreamer.SelectedIndex >= 0 Then

            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Streamers(lstStreamer.SelectedIndex) = txtStreamerEdit.Text

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Adds a placeholder entry to the vessel's Others list and refills the child lists.
    ''' </summary>
    Private Sub btnOtherAdd_Click() Handles btnOtherAdd.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed


        If lstVessel.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Others.Add("New Other")

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Loads the selected Others entry into its edit panel.
    ''' </summary>
    Private Sub btnOtherEdit_Click() Handles btnOtherEdit.Click

        If lstOther.SelectedIndex >= 0 Then
            stkVesselEdit.Visibility = Visibility.Collapsed
            stkSourceEdit.Visibility = Visibility.Collapsed
            stkStreamerEdit.Visibility = Visibility.Collapsed
            stkOtherEdit.Visibility = Visibility.Visible
            stkOffsetEdit.Visibility = Visibility.Collapsed

            txtOtherEdit.Text = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Others(lstOther.SelectedIndex)

        End If


    End Sub

    ''' <summary>
    ''' Removes the selected Others entry and refills the child lists.
    ''' </summary>
    Private Sub btnOtherDelete_Click() Handles btnOtherDelete.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed


        If lstOther.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Others.RemoveAt(lstOther.SelectedIndex)

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Stores the edited Others text and refreshes the lists.
    ''' </summary>
    Private Sub btnOtherApply_Click() Handles btnOtherApply.Click

        If lstOther.SelectedIndex >= 0 Then

            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Others(lstOther.SelectedIndex) = txtOtherEdit.Text

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Appends a default P190Offset to the selected vessel and refills the child lists.
    ''' </summary>
    Private Sub btnOffsetAdd_Click() Handles btnOffsetAdd.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

        If lstVessel.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets.Add(New P190Offset)

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Fills the offset editor from the selected offset. X and Y are shown with two decimals, so
    ''' 3.456 appears as "3.46". Saving without touching the field stores that rounded value.
    ''' </summary>
    Private Sub btnOffsetEdit_Click() Handles btnOffsetEdit.Click

        If lstOffset.SelectedIndex >= 0 Then
            stkVesselEdit.Visibility = Visibility.Collapsed
            stkSourceEdit.Visibility = Visibility.Collapsed
            stkStreamerEdit.Visibility = Visibility.Collapsed
            stkOtherEdit.Visibility = Visibility.Collapsed
            stkOffsetEdit.Visibility = Visibility.Visible

            txtOffsetName.Text = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).Name
            txtOffsetPolar.IsChecked = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).IsPolar
            txtOffsetX.Text = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).X.ToString("0.00", InvCult)
            txtOffsetY.Text = HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).Y.ToString("0.00", InvCult)

        End If

    End Sub

    Private Sub btnOffsetDelete_Click() Handles btnOffsetDelete.Click
        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed


        If lstOffset.SelectedIndex >= 0 Then
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets.RemoveAt(lstOffset.SelectedIndex)

            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Each coordinate is replaced only when its text parses as an invariant-culture number. "1.5"
    ''' is accepted, but "1,5" or an empty box fails and leaves that coordinate unchanged. Name and
    ''' IsPolar are always written.
    ''' </summary>
    Private Sub btnOffsetSave_Click() Handles btnOffsetSave.Click

        If lstOffset.SelectedIndex >= 0 Then

            Dim dbPos As Double

            If Double.TryParse(txtOffsetX.Text, NumberStyles.Float, InvCult, dbPos) Then
                HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).X = dbPos
            End If

            If Double.TryParse(txtOffsetY.Text, NumberStyles.Float, InvCult, dbPos) Then
                HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).Y = dbPos
            End If

            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).Name = txtOffsetName.Text
            HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(lstOffset.SelectedIndex).IsPolar = txtOffsetPolar.IsChecked


            ' Refills the lists so the offset line shows the saved values. This also clears the
            ' offset selection and hides the editor.
            lstVessel_SelectionChanged()
        End If


    End Sub

    ''' <summary>
    ''' Rebuilds the four child lists from the selected vessel. Clearing them also fires
    ''' lsts_SelectionChanged, and with no vessel selected (index -1) the lists simply stay empty.
    ''' </summary>
    Private Sub lstVessel_SelectionChanged() Handles lstVessel.SelectionChanged

        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed


        lstSource.Items.Clear()
        lstStreamer.Items.Clear()
        lstOther.Items.Clear()
        lstOffset.Items.Clear()

        If lstVessel.SelectedIndex >= 0 Then
            If HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Sources.Count > 0 Then
                For i1 = 0 To HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Sources.Count - 1
                    lstSource.Items.Add(HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Sources(i1))
                Next
            End If

            If HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Streamers.Count > 0 Then
                For i1 = 0 To HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Streamers.Count - 1
                    lstStreamer.Items.Add(HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Streamers(i1))
                Next
            End If

            If HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Others.Count > 0 Then
                For i1 = 0 To HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Others.Count - 1
                    lstOther.Items.Add(HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Others(i1))
                Next
            End If

            If HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets.Count > 0 Then
                For i1 = 0 To HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets.Count - 1

                    Dim TempStr As String

                    ' Builds one display line per offset. For example, Name "GPS", grid, X 1.5, Y
                    ' -2 gives "GPS Grid 1.50 : -2.00".
                    With HeaderInfo.VesselDefinitions(lstVessel.SelectedIndex).Offsets(i1)
                        TempStr = .Name & If(.IsPolar, " Polar ", " Grid ") &
                        .X.ToString("0.00", InvCult) & " : " & .Y.ToString("0.00", InvCult)
                    End With

                    lstOffset.Items.Add(TempStr)
                Next
            End If
        End If


    End Sub

    ''' <summary>
    ''' Any change of child selection hides the edit panels. Otherwise a panel loaded for one item
    ''' could be applied to a different item now selected.
    ''' </summary>
    Private Sub lsts_SelectionChanged() Handles lstSource.SelectionChanged, lstStreamer.SelectionChanged,
        lstOther.SelectionChanged, lstOffset.SelectionChanged

        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' Reloads the vessel check boxes and the vessel name list from HeaderInfo. Clearing lstVessel
    ''' resets its selection, which in turn empties the child lists through the vessel selection
    ''' handler.
    ''' </summary>
    Private Sub UpdateVesselTab()

        chkVesselDefinitions.IsChecked = HeaderInfo.IsVesselDefinitionsEnabled
        chkVesselOffsets.IsChecked = HeaderInfo.IsVesselOffsetsEnabled

        stkVesselEdit.Visibility = Visibility.Collapsed
        stkSourceEdit.Visibility = Visibility.Collapsed
        stkStreamerEdit.Visibility = Visibility.Collapsed
        stkOtherEdit.Visibility = Visibility.Collapsed
        stkOffsetEdit.Visibility = Visibility.Collapsed


        lstVessel.Items.Clear()

        If HeaderInfo.VesselDefinitions.Count > 0 Then
            For i1 = 0 To HeaderInfo.VesselDefinitions.Count - 1
                lstVessel.Items.Add(HeaderInfo.VesselDefinitions(i1).Name)
            Next
        End If

    End Sub

    Private Sub chkVesselDefinitions_Click() Handles chkVesselDefinitions.Click
        HeaderInfo.IsVesselDefinitionsEnabled = chkVesselDefinitions.IsChecked
    End Sub

    Private Sub chkVesselOffsets_Click(sender As Object, e As RoutedEventArgs) Handles chkVesselOffsets.Click
        HeaderInfo.IsVesselOffsetsEnabled = chkVesselOffsets.IsChecked
    End Sub

#End Region

#Region "Basic Tab Events"

    Private Sub btnClockTimeOffsetDown_Click(sender As Object, e As RoutedEventArgs) Handles btnClockTimeOffsetDown.Click
        ' Lowers the offset by one step unless that would go below -12. From -11.5 it goes to -12;
        ' at -12 the click does nothing.
        If (HeaderInfo.ClockTimeOffset - ClockStep) >= -12 Then
            HeaderInfo.ClockTimeOffset -= ClockStep
            txbClockTimeOffsetCount.Text = HeaderInfo.ClockTimeOffset.ToString(InvCult)
        End If

    End Sub

    Private Sub btnClockTimeOffsetUp_Click(sender As Object, e As RoutedEventArgs) Handles btnClockTimeOffsetUp.Click
        ' Raises the offset by one step unless that would pass 12. From 11.5 it reaches 12, and
        ' further clicks are ignored.
        If (HeaderInfo.ClockTimeOffset + ClockStep) <= 12 Then
            HeaderInfo.ClockTimeOffset += ClockStep
            txbClockTimeOffsetCount.Text = HeaderInfo.ClockTimeOffset.ToString(InvCult)
        End If
    End Sub

    Private Sub chkAnnotation_Click(sender As Object, e As RoutedEventArgs) Handles chkAnnotation.Click
        HeaderInfo.IsAnnotationEnabled = chkAnnotation.IsChecked
    End Sub

    Private Sub chkClientDetails_Click(sender As Object, e As RoutedEventArgs) Handles chkClientDetails.Click
        HeaderInfo.IsClientDetailsEnabled = chkClientDetails.IsChecked
    End Sub

    Private Sub chkClockTimeOffset_Click(sender As Object, e As RoutedEventArgs) Handles chkClockTimeOffset.Click
        HeaderInfo.IsClockTimeOffsetEnabled = chkClockTimeOffset.IsChecked
    End Sub

    Private Sub chkGeophisicalContractorDetails_Click(sender As Object, e As RoutedEventArgs) Handles chkGeophisicalContractorDetails.Click
        HeaderInfo.IsGeophisicalContractorDetailsEnabled = chkGeophisicalContractorDetails.IsChecked
    End Sub

    Private Sub chkLinePrefix_Click(sender As Object, e As RoutedEventArgs) Handles chkLinePrefix.Click
        HeaderInfo.IsLinePrefixEnabled = chkLinePrefix.IsChecked
    End Sub

    Private Sub chkPositioningContractorDetails_Click(sender As Object, e As RoutedEventArgs) Handles chkPositioningContractorDetails.Click
        HeaderInfo.IsPositioningContractorDetailsEnabled = chkPositioningContractorDetails.IsChecked
    End Sub

    Private Sub chkPositioningProcessingDetails_Click(sender As Object, e As RoutedEventArgs) Handles chkPositioningProcessingDetails.Click
        HeaderInfo.IsPositioningProcessingDetailsEnabled = chkPositioningProcessingDetails.IsChecked
    End Sub

    Private Sub chkPositioningSystemDetails_Click(sender As Object, e As RoutedEventArgs) Handles chkPositioningSystemDetails.Click
        HeaderInfo.IsPositioningSystemDetailsEnabled = chkPositioningSystemDetails.IsChecked
    End Sub

    Private Sub chkSurveyArea_Click(sender As Object, e As RoutedEventArgs) Handles chkSurveyArea.Click
        HeaderInfo.IsSurveyAreaEnabled = chkSurveyArea.IsChecked
    End Sub

    Private Sub chkSurveyDate_Click(sender As Object, e As RoutedEventArgs) Handles chkSurveyDate.Click
        HeaderInfo.IsSurveyDateEnabled = chkSurveyDate.IsChecked
    End Sub

    Private Sub chkSurveyDetails_Click(sender As Object, e As RoutedEventArgs) Handles chkSurveyDetails.Click
        HeaderInfo.IsSurveyDetailEnabled = chkSurveyDetails.IsChecked
    End Sub

    Private Sub chkTapeDate_Click(sender As Object, e As RoutedEventArgs) Handles chkTapeDate.Click
        HeaderInfo.IsTapeDateEnabled = chkTapeDate.IsChecked
    End Sub

    Private Sub chkTapeVersion_Click(sender As Object, e As RoutedEventArgs) Handles chkTapeVersion.Click
        HeaderInfo.IsTapeVersionEnabled = chkTapeVersion.IsChecked
    End Sub

    Private Sub daySurveyDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles daySurveyDate.SelectedDateChanged
        HeaderInfo.SurveyDate = daySurveyDate.SelectedDate
    End Sub

    Private Sub dayTapeDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs) Handles dayTapeDate.SelectedDateChanged
        HeaderInfo.TapeDate = dayTapeDate.SelectedDate
    End Sub

    Private Sub txtAnnotation_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAnnotation.TextChanged
        ' Annotations have no length cap here. The counter shows only the current length, with no
        ' "/48".
        HeaderInfo.Annotations = txtAnnotation.Text
        txbAnnotationCount.Text = txtAnnotation.Text.Length.ToString(InvCult)
    End Sub

    Private Sub txtClientDetails_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtClientDetails.TextChanged
        ' Limits the field to 48 characters. Setting Text inside the handler raises TextChanged
        ' again; that second pass finds 48 characters, stores them and shows "48/48". For example,
        ' pasting 50 characters keeps the first 48.
        If (txtClientDetails.Text.Length > 48) Then txtClientDetails.Text = txtClientDetails.Text.Substring(0, 48)
        HeaderInfo.ClientDetails = txtClientDetails.Text
        txbClientDetailsCount.Text = txtClientDetails.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtGeophisicalContractorDetails_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtGeophisicalContractorDetails.TextChanged
        ' Applies the same 48-character cap and counter as the client details field.
        If (txtGeophisicalContractorDetails.Text.Length > 48) Then txtGeophisicalContractorDetails.Text = txtGeophisicalContractorDetails.Text.Substring(0, 48)
        HeaderInfo.GeophisicalContractorDetails = txtGeophisicalContractorDetails.Text
        txbGeophisicalContractorDetailsCount.Text = txtGeophisicalContractorDetails.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtLinePrefix_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLinePrefix.TextChanged
        ' Applies the same 48-character cap and counter.
        If (txtLinePrefix.Text.Length > 48) Then txtLinePrefix.Text = txtLinePrefix.Text.Substring(0, 48)
        HeaderInfo.LinePrefix = txtLinePrefix.Text
        txbLinePrefixCount.Text = txtLinePrefix.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtPositioningContractorDetails_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPositioningContractorDetails.TextChanged
        ' Applies the same 48-character cap and counter.
        If (txtPositioningContractorDetails.Text.Length > 48) Then txtPositioningContractorDetails.Text = txtPositioningContractorDetails.Text.Substring(0, 48)
        HeaderInfo.PositioningContractorDetails = txtPositioningContractorDetails.Text
        txbPositioningContractorDetailsCount.Text = txtPositioningContractorDetails.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtPositioningProcessingDetails_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPositioningProcessingDetails.TextChanged
        ' Applies the same 48-character cap and counter.
        If (txtPositioningProcessingDetails.Text.Length > 48) Then txtPositioningProcessingDetails.Text = txtPositioningProcessingDetails.Text.Substring(0, 48)
        HeaderInfo.PositioningProcessingDetails = txtPositioningProcessingDetails.Text
        txbPositioningProcessingDetailsCount.Text = txtPositioningProcessingDetails.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtPositioningSystemDetails_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPositioningSystemDetails.TextChanged
        ' Applies the same 48-character cap and counter.
        If (txtPositioningSystemDetails.Text.Length > 48) Then txtPositioningSystemDetails.Text = txtPositioningSystemDetails.Text.Substring(0, 48)
        HeaderInfo.PositioningSystemDetails = txtPositioningSystemDetails.Text
        txbPositioningSystemDetailsCount.Text = txtPositioningSystemDetails.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtSurveyArea_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSurveyArea.TextChanged
        ' Applies the same 48-character cap and counter.
        If (txtSurveyArea.Text.Length > 48) Then txtSurveyArea.Text = txtSurveyArea.Text.Substring(0, 48)
        HeaderInfo.SurveyArea = txtSurveyArea.Text
        txbSurveyAreaCount.Text = txtSurveyArea.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtSurveyDetails_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSurveyDetails.TextChanged
        ' Applies the same 48-character cap and counter.
        If (txtSurveyDetails.Text.Length > 48) Then txtSurveyDetails.Text = txtSurveyDetails.Text.Substring(0, 48)
        HeaderInfo.SurveyDetails = txtSurveyDetails.Text
        txbSurveyDetailsCount.Text = txtSurveyDetails.Text.Length.ToString(InvCult) & "/48"
    End Sub

    Private Sub txtTapeVersion_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTapeVersion.TextChanged
        ' Applies the same 48-character cap and counter.
        If (txtTapeVersion.Text.Length > 48) Then txtTapeVersion.Text = txtTapeVersion.Text.Substring(0, 48)
        HeaderInfo.TapeVersion = txtTapeVersion.Text
        txbTapeVersionCount.Text = txtTapeVersion.Text.Length.ToString(InvCult) & "/48"
    End Sub

    ''' <summary>
    ''' Copies every General field from HeaderInfo into its control. Setting IsChecked in code
    ''' raises no Click, so the check handlers stay quiet. Setting Text does raise TextChanged,
    ''' which refreshes the counters and stores the text back.
    ''' </summary>
    Private Sub UpdateGeneralTab()

        chkAnnotation.IsChecked = HeaderInfo.IsAnnotationEnabled
        txtAnnotation.Text = HeaderInfo.Annotations

        chkClientDetails.IsChecked = HeaderInfo.IsClientDetailsEnabled
        txtClientDetails.Text = HeaderInfo.ClientDetails

        chkClockTimeOffset.IsChecked = HeaderInfo.IsClockTimeOffsetEnabled
        txbClockTimeOffsetCount.Text = HeaderInfo.ClockTimeOffset.ToString(InvCult)

        chkGeophisicalContractorDetails.IsChecked = HeaderInfo.IsGeophisicalContractorDetailsEnabled
        txtGeophisicalContractorDetails.Text = HeaderInfo.GeophisicalContractorDetails

        chkLinePrefix.IsChecked = HeaderInfo.IsLinePrefixEnabled
        txtLinePrefix.Text = HeaderInfo.LinePrefix

        chkPositioningContractorDetails.IsChecked = HeaderInfo.IsPositioningContractorDetailsEnabled
        txtPositioningContractorDetails.Text = HeaderInfo.PositioningContractorDetails

        chkPositioningProcessingDetails.IsChecked = HeaderInfo.IsPositioningProcessingDetailsEnabled
        txtPositioningProcessingDetails.Text = HeaderInfo.PositioningProcessingDetails

        chkPositioningSystemDetails.IsChecked = HeaderInfo.IsPositioningSystemDetailsEnabled
        txtPositioningSystemDetails.Text = HeaderInfo.PositioningSystemDetails

        chkSurveyArea.IsChecked = HeaderInfo.IsSurveyAreaEnabled
        txtSurveyArea.Text = HeaderInfo.SurveyArea

        chkSurveyDate.IsChecked = HeaderInfo.IsSurveyDateEnabled
        daySurveyDate.SelectedDate = HeaderInfo.SurveyDate

        chkSurveyDetails.IsChecked = HeaderInfo.IsSurveyDetailEnabled
        txtSurveyDetails.Text = HeaderInfo.SurveyDetails

        chkTapeDate.IsChecked = HeaderInfo.IsTapeDateEnabled
        dayTapeDate.SelectedDate = HeaderInfo.TapeDate

        chkTapeVersion.IsChecked = HeaderInfo.IsTapeVersionEnabled
        txtTapeVersion.Text = HeaderInfo.TapeVersion

    End Sub

#End Region

    ''' <summary>
    ''' The declaration order is the order Next walks through, and Previous walks it in reverse.
    ''' </summary>
    Private Enum AvailableTabs
        General
        Vessels
        SurveyDatum
        ProcessDatum
        Preview
    End Enum

End Class

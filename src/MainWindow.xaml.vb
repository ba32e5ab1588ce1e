' Hosts the main application window: a frame that shows one page at a time, a set of drop-down
' menu panels, and the active project that the pages read through the window reference they
' receive. A project must be created or opened before the Import, Setting, Edit and Export menus
' are enabled. Opening a project fixes its folder, creates its sub-folders, and loads or writes
' its plot style. Command handlers collapse the menus and navigate the frame to a page. Pages
' report back through PageReturnEvent, which picks the next page and re-enables the menus that the
' CNV, CSV, DXF and KML export handlers locked.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ValrelioDatum
Imports ValrelioRoute
Imports NavManagerCommons

''' <summary>
''' Shared state for the pages is ActiveProject, ActiveProjectFolder, PlanViewStyle, the three
''' CheckBoxItem collections and AvailableTrackLines; each page gets the window itself and works on
''' these members.
''' </summary>
Class MainWindow

#Region "Declaration and properties"

    ''' <summary>
    ''' A boolean variable to handle if default settings were modified and saved.
    ''' </summary>
    ''' <remarks></remarks>
    Private ChangedSettingPending As Boolean = False

    ''' <summary>
    ''' A string containing the main folder in which the project will be saved
    ''' </summary>
    ''' <remarks></remarks>
    Private _ActiveProjectFolder As String
    ''' <summary>
    ''' Always ends with a path separator, so Save can append the project name and ".navproj"
    ''' directly; for example "C:\Proj\" + "Survey" + ".navproj".
    ''' </summary>
    Public Property ActiveProjectFolder As String
        Set(ByVal value As String)
            _ActiveProjectFolder = value
        End Set
        Get
            Return _ActiveProjectFolder
        End Get
    End Property

    ''' <summary>
    ''' Contains the active project.
    ''' </summary>
    ''' <remarks></remarks>
    Public ActiveProject As NavProject


    ''' <summary>
    ''' The active style options
    ''' </summary>
    Public Shared ReadOnly PlanViewStyleProperty As DependencyProperty = DependencyProperty.Register("PlanViewStyle", GetType(PlotStyle), GetType(MainWindow), New PropertyMetadata(New PlotStyle))

    ''' <summary>
    ''' The metadata default is one PlotStyle created at registration and shared by every window
    ''' that has not set its own value; Loaded assigns a fresh instance, and opening a project
    ''' replaces it with the style read from or written to PlotStyleFile.
    ''' </summary>
    Public Property PlanViewStyle As PlotStyle
        Set(ByVal value As PlotStyle)
            Me.SetValue(PlanViewStyleProperty, value)
        End Set
        Get
            Return Me.GetValue(PlanViewStyleProperty)
        End Get
    End Property


    ''' <summary>
    ''' The tracks to display in the UI. The list contain all the records in XmlTracks xml and a boolean flag
    ''' to set the visibility. <see cref="NavManagerCommons.CheckBoxItem, NavManagerCommons.XmlTracks"></see>
    ''' </summary>
    Public Shared ReadOnly TracksProperty As DependencyProperty = DependencyProperty.Register("Tracks", GetType(ObjectModel.ObservableCollection(Of CheckBoxItem)), GetType(MainWindow), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Has no default collection, so reads return Nothing until a collection is assigned; the same
    ''' holds for Routes and Terrains.
    ''' </summary>
    Public Property Tracks As ObjectModel.ObservableCollection(Of CheckBoxItem)
        Set(ByVal value As ObjectModel.ObservableCollection(Of CheckBoxItem))
            Me.SetValue(TracksProperty, value)
        End Set
        Get
            Return Me.GetValue(TracksProperty)
        End Get
    End Property

    ''' <summary>
    ''' The routes to display in the UI. The list contain all the records in XmlRoutes xml and a boolean flag
    ''' to set the visibility. <see cref="NavManagerCommons.CheckBoxItem, NavManagerCommons.XmlRoutes"></see>
    ''' </summary>
    Public Shared ReadOnly RoutesProperty As DependencyProperty = DependencyProperty.Register("Routes", GetType(ObjectModel.ObservableCollection(Of CheckBoxItem)), GetType(MainWindow), New PropertyMetadata(Nothing))

    Public Property Routes As ObjectModel.ObservableCollection(Of CheckBoxItem)
        Set(ByVal value As ObjectModel.ObservableCollection(Of CheckBoxItem))
            Me.SetValue(RoutesProperty, value)
        End Set
        Get
            Return Me.GetValue(RoutesProperty)
        End Get
    End Property

    ''' <summary>
    ''' The terrains to display in the UI. The list contain all the records in XmlTerrains xml and a boolean flag
    ''' to set the visibility. <see cref="NavManagerCommons.CheckBoxItem, NavManagerCommons.XmlTerrains"></see>
    ''' </summary>
    Public Shared ReadOnly TerrainsProperty As DependencyProperty = DependencyProperty.Register("Terrains", GetType(ObjectModel.ObservableCollection(Of CheckBoxItem)), GetType(MainWindow), New PropertyMetadata(Nothing))

    Public Property Terrains As ObjectModel.ObservableCollection(Of CheckBoxItem)
        Set(ByVal value As ObjectModel.ObservableCollection(Of CheckBoxItem))
            Me.SetValue(TerrainsProperty, value)
        End Set
        Get
            Return Me.GetValue(TerrainsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Figures actually available in the TrackFolder.
    ''' </summary>
    Public AvailableTrackLines As List(Of TrackLine)

#End Region

#Region "Routine"

    ''' <summary>
    ''' Starts with an empty NavProject and a folder under the common documents directory, creating
    ''' that folder if needed so the first project dialog has an existing initial directory.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.ActiveProject = New NavProject
        ' The same default folder string is restored by menuCloseProject_Click; keep the two in
        ' step.
        Me.ActiveProjectFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\NavManager\"
        If Directory.Exists(Me.ActiveProjectFolder) = False Then Directory.CreateDirectory(Me.ActiveProjectFolder)
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Built once in MainWindow_Loaded and reused as the title prefix when a project is opened,
    ''' saved or closed.
    ''' </summary>
    Private appVersion As String


#End Region

#Region "routine - window - Loaded"

    ''' <summary>
    ''' Builds the window title from the assembly version, puts the menus into their no-project
    ''' state, and shows the welcome page.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded

        Dim ver As Version = Assembly.GetExecutingAssembly().GetName().Version
        Dim VersionString As String = ver.Major.ToString(System.Globalization.CultureInfo.InvariantCulture) & "."
        VersionString &= ver.Minor.ToString(System.Globalization.CultureInfo.InvariantCulture) & "."
        VersionString &= ver.Build.ToString(System.Globalization.CultureInfo.InvariantCulture) & "."
        VersionString &= ver.Revision.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Me.appVersion = "NavManager" & " (" & VersionString & ")"
        Me.Title = Me.appVersion

        ' Disable View, Setting and Project buttons
        Me.btnImport.IsEnabled = False
        ' Both the small and the large button of each menu are disabled until menuNewProject_Click
        ' enables them, because those menus work on a project.
        Me.btnImportLarge.IsEnabled = False
        Me.btnSetting.IsEnabled = False
        Me.btnSettingLarge.IsEnabled = False
        Me.btnEdit.IsEnabled = False
        Me.btnEditLarge.IsEnabled = False
        Me.btnExport.IsEnabled = False
        Me.btnExportLarge.IsEnabled = False

        ' Starts empty so code that reads the track lines finds a list rather than Nothing.
        Me.AvailableTrackLines = New List(Of NavManagerCommons.TrackLine)

        Me.PlanViewStyle = New PlotStyle

        Me.ViewFrame.Navigate(New PageWelcome)

    End Sub

#End Region

    Private Sub btnHelpAbout_Click(sender As Object, e As RoutedEventArgs) Handles btnHelpAbout.Click
        ' Every command handler collapses the open menu panel first, so the panel does not stay
        ' over the page it navigates to.
        Me.CollapseAllMenus()
        Dim nextPage As New PageHelpAbout(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

    Private Sub btnHelpContent_Click(sender As Object, e As RoutedEventArgs) Handles btnHelpContent.Click
        Me.CollapseAllMenus()
        Try
            ' Shows the busy cursor while the shell starts the default browser; Finally clears the
            ' override whether or not the start fails.
            Mouse.OverrideCursor = Input.Cursors.AppStarting
            ' UseShellExecute is needed so a web address is opened by the shell's default handler
            ' rather than run as an executable.
            Process.Start(New ProcessStartInfo("http://helpsite.example/2011_navmanager.asp") With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("Unexpected error on opening the URL.")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' If user calls page from main menu instead that from List menu offers the chrance to opt None as return action.
    ''' </summary>
    Public Sub PageReturnEvent(result As PageResults)
        ' Called by pages when they finish. Most results lead to the plan view; None without a
        ' project path goes back to the welcome page, and GraphView opens the graph page.
        Select Case result
            Case PageResults.None
                ' An empty ProjectPath means no project is open, so there is nothing for the plan
                ' view to show.
                If ActiveProject.ProjectPath = "" Then
                    Me.ViewFrame.Navigate(New PageWelcome)
                Else
                    Dim nextPage As New PagePlanView(Me)
                    Me.ViewFrame.Navigate(nextPage)
                End If
            Case PageResults.NewFiles
                Dim nextPage As New PagePlanView(Me)
                Me.ViewFrame.Navigate(nextPage)
            Case PageResults.NewSettings
                Dim nextPage As New PagePlanView(Me)
                Me.ViewFrame.Navigate(nextPage)
            Case PageResults.NewProjection
                ' After a projection change, if the project holds route files, the update page
                ' receives their full paths; for example two route files send a two-item list,
                ' while zero files go straight to the plan view.
                If FileFunctions.GetXrteNames(Me.ActiveProject).Count > 0 Then
                    Dim nextPage As New PageUpdateRoute(Me, FileFunctions.GetXrteFullNames(Me.ActiveProject))
                    Me.ViewFrame.Navigate(nextPage)
                Else
                    Dim nextPage As New PagePlanView(Me)
                    Me.ViewFrame.Navigate(nextPage)
                End If
            Case PageResults.ExportDone
                Dim nextPage As New PagePlanView(Me)
                Me.ViewFrame.Navigate(nextPage)
            Case PageResults.GraphView
                Dim nextPage As New PageGraphView(Me)
                Me.ViewFrame.Navigate(nextPage)
            Case Else
                Dim nextPage As New PagePlanView(Me)
                Me.ViewFrame.Navigate(nextPage)
        End Select
        ' Re-enables the menus only when a project has a path. This undoes LockMenu, which the
        ' CNV, CSV, DXF and KML export handlers call before navigating, so the user cannot switch
        ' menus while an export page is open.
        If ActiveProject.ProjectPath <> "" Then Me.UnlockMenu()
    End Sub

#Region "Export"


    Private Sub btnExport190_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnExport190.Click
        Me.CollapseAllMenus()
        ' This export page is opened without LockMenu, so the menus stay usable while it is shown.
        Dim nextPage As New PageExportP190(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

    Private Sub btnExport9Point_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnExport9Point.Click
        Me.CollapseAllMenus()
        MessageBox.Show("Function NOT implemented.")
    End Sub

    Private Sub btnExportCNV_Click(sender As Object, e As RoutedEventArgs) Handles btnExportCNV.Click
        Me.CollapseAllMenus()
        ' Locks every menu button, including Project and Help, until the page reports back through
        ' PageReturnEvent.
        Me.LockMenu()
        Dim nextPage As New PageExportCnv(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub


    Private Sub btnExportCSV_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnExportCSV.Click
        Me.CollapseAllMenus()
        Me.LockMenu()
        Dim nextPage As New PageExportCsv(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

    Private Sub btnExportDTM_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnExportDTM.Click
        Me.CollapseAllMenus()
        MessageBox.Show("Function NOT implemented.")
    End Sub

    Private Sub btnExportDXF_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnExportDXF.Click
        Me.CollapseAllMenus()
        Me.LockMenu()
        Dim nextPage As New PageExportDxf(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

    Private Sub btnExportKML_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnExportKML.Click
        Me.CollapseAllMenus()
        Me.LockMenu()
        Dim nextPage As New PageExportKml(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

#End Region

#Region "Menu"
    ''' <summary>
    ''' Hides every menu panel and resets every top button to the normal menu brush, which leaves no
    ''' panel open and none highlighted.
    ''' </summary>
    Private Sub CollapseAllMenus()
        Me.menuLarge.Visibility = Visibility.Collapsed

        Me.menuProject.Visibility = Visibility.Collapsed
        Me.menuSetting.Visibility = Visibility.Collapsed
        Me.menuImport.Visibility = Visibility.Collapsed
        Me.menuEdit.Visibility = Visibility.Collapsed
        Me.menuExport.Visibility = Visibility.Collapsed
        Me.menuHelp.Visibility = Visibility.Collapsed

        ' Button som are allays enable the background will be changed only if user click on it.
        Me.btnMenu.Background = SystemColors.MenuBrush
        Me.btnProject.Background = SystemColors.MenuBrush
        Me.btnSetting.Background = SystemColors.MenuBrush
        Me.btnImport.Background = SystemColors.MenuBrush
        Me.btnEdit.Background = SystemColors.MenuBrush
        Me.btnExport.Background = SystemColors.MenuBrush
        Me.btnHelp.Background = SystemColors.MenuBrush
    End Sub

    ''' <summary>
    ''' Disables the small and large version of every top menu button; UnlockMenu enables exactly
    ''' the same twelve buttons.
    ''' </summary>
    Private Sub LockMenu()
        Me.btnProject.IsEnabled = False
        Me.btnProjectLarge.IsEnabled = False
        Me.btnImport.IsEnabled = False
        Me.btnImportLarge.IsEnabled = False
        Me.btnSetting.IsEnabled = False
        Me.btnSettingLarge.IsEnabled = False
        Me.btnEdit.IsEnabled = False
        Me.btnEditLarge.IsEnabled = False
        Me.btnExport.IsEnabled = False
        Me.btnExportLarge.IsEnabled = False
        Me.btnHelp.IsEnabled = False
        Me.btnHelpLarge.IsEnabled = False
    End Sub

    Private Sub UnlockMenu()
        Me.btnProject.IsEnabled = True
        Me.btnProjectLarge.IsEnabled = True
        Me.btnImport.IsEnabled = True
        Me.btnImportLarge.IsEnabled = True
        Me.btnSetting.IsEnabled = True
        Me.btnSettingLarge.IsEnabled = True
        Me.btnEdit.IsEnabled = True
        Me.btnEditLarge.IsEnabled = True
        Me.btnExport.IsEnabled = True
        Me.btnExportLarge.IsEnabled = True
        Me.btnHelp.IsEnabled = True
        Me.btnHelpLarge.IsEnabled = True
    End Sub


    ''' <summary>
    ''' Each top button toggles its own panel. If the panel is collapsed, it shows that panel,
    ''' collapses the other six and highlights only its own button; a second click calls
    ''' CollapseAllMenus. The small and large buttons share one handler, so both give the same
    ''' result.
    ''' </summary>
    Private Sub btnMenu_Click(sender As Object, e As RoutedEventArgs) Handles btnMenuLarge.Click, btnMenu.Click
        If Me.menuLarge.Visibility = Visibility.Collapsed Then
            Me.menuLarge.Visibility = Visibility.Visible
            Me.menuProject.Visibility = Visibility.Collapsed
            Me.menuSetting.Visibility = Visibility.Collapsed
            Me.menuImport.Visibility = Visibility.Collapsed
            Me.menuEdit.Visibility = Visibility.Collapsed
            Me.menuExport.Visibility = Visibility.Collapsed
            Me.menuHelp.Visibility = Visibility.Collapsed
            Me.btnMenu.Background = SystemColors.HighlightBrush
            Me.btnProject.Background = SystemColors.MenuBrush
            Me.btnSetting.Background = SystemColors.MenuBrush
            Me.btnImport.Background = SystemColors.MenuBrush
            Me.btnEdit.Background = SystemColors.MenuBrush
            Me.btnExport.Background = SystemColors.MenuBrush
            Me.btnHelp.Background = SystemColors.MenuBrush
        Else
            Me.CollapseAllMenus()
        End If
    End Sub

    Private Sub btnProject_Click(sender As Object, e As RoutedEventArgs) Handles btnProject.Click, btnProjectLarge.Click
        ' Same toggle as btnMenu_Click, for the Project panel; at most one panel is visible after
        ' any of these handlers.
        If Me.menuProject.Visibility = Visibility.Collapsed Then
            Me.menuLarge.Visibility = Visibility.Collapsed
            Me.menuProject.Visibility = Visibility.Visible
            Me.menuSetting.Visibility = Visibility.Collapsed
            Me.menuImport.Visibility = Visibility.Collapsed
            Me.menuEdit.Visibility = Visibility.Collapsed
            Me.menuExport.Visibility = Visibility.Collapsed
            Me.menuHelp.Visibility = Visibility.Collapsed
            Me.btnMenu.Background = SystemColors.MenuBrush
            Me.btnProject.Background = SystemColors.HighlightBrush
            Me.btnSetting.Background = SystemColors.MenuBrush
            Me.btnImport.Background = SystemColors.MenuBrush
            Me.btnEdit.Background = SystemColors.MenuBrush
            Me.btnExport.Background = SystemColors.MenuBrush
            Me.btnHelp.Background = SystemColors.MenuBrush
        Else
            Me.CollapseAllMenus()
        End If
    End Sub

    Private Sub btnSetting_Click(sender As Object, e As RoutedEventArgs) Handles btnSetting.Click, btnSettingLarge.Click
        If Me.menuSetting.Visibility = Visibility.Collapsed Then
            Me.menuLarge.Visibility = Visibility.Collapsed
            Me.menuProject.Visibility = Visibility.Collapsed
            Me.menuSetting.Visibility = Visibility.Visible
            Me.menuImport.Visibility = Visibility.Collapsed
            Me.menuEdit.Visibility = Visibility.Collapsed
            Me.menuExport.Visibility = Visibility.Collapsed
            Me.menuHelp.Visibility = Visibility.Collapsed
            Me.btnMenu.Background = SystemColors.MenuBrush
            Me.btnProject.Background = SystemColors.MenuBrush
            Me.btnSetting.Background = SystemColors.HighlightBrush
            Me.btnImport.Background = SystemColors.MenuBrush
            Me.btnEdit.Background = SystemColors.MenuBrush
            Me.btnExport.Background = SystemColors.MenuBrush
            Me.btnHelp.Background = SystemColors.MenuBrush
        Else
            Me.CollapseAllMenus()
        End If
    End Sub

    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs) Handles btnImport.Click, btnImportLarge.Click
        If Me.menuImport.Visibility = Visibility.Collapsed Then
            Me.menuLarge.Visibility = Visibility.Collapsed
            Me.menuProject.Visibility = Visibility.Collapsed
            Me.menuSetting.Visibility = Visibility.Collapsed
            Me.menuImport.Visibility = Visibility.Visible
            Me.menuEdit.Visibility = Visibility.Collapsed
            Me.menuExport.Visibility = Visibility.Collapsed
            Me.menuHelp.Visibility = Visibility.Collapsed
            Me.btnMenu.Background = SystemColors.MenuBrush
            Me.btnProject.Background = SystemColors.MenuBrush
            Me.btnSetting.Background = SystemColors.MenuBrush
            Me.btnImport.Background = SystemColors.HighlightBrush
            Me.btnEdit.Background = SystemColors.MenuBrush
            Me.btnExport.Background = SystemColors.MenuBrush
            Me.btnHelp.Background = SystemColors.MenuBrush
        Else
            Me.CollapseAllMenus()
        End If
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As RoutedEventArgs) Handles btnEdit.Click, btnEditLarge.Click
        If Me.menuEdit.Visibility = Visibility.Collapsed Then
            Me.menuLarge.Visibility = Visibility.Collapsed
            Me.menuProject.Visibility = Visibility.Collapsed
            Me.menuSetting.Visibility = Visibility.Collapsed
            Me.menuImport.Visibility = Visibility.Collapsed
            Me.menuEdit.Visibility = Visibility.Visible
            Me.menuExport.Visibility = Visibility.Collapsed
            Me.menuHelp.Visibility = Visibility.Collapsed
            Me.btnMenu.Background = SystemColors.MenuBrush
            Me.btnProject.Background = SystemColors.MenuBrush
            Me.btnSetting.Background = SystemColors.MenuBrush
            Me.btnImport.Background = SystemColors.MenuBrush
            Me.btnEdit.Background = SystemColors.HighlightBrush
            Me.btnExport.Background = SystemColors.MenuBrush
            Me.btnHelp.Background = SystemColors.MenuBrush
        Else
            Me.CollapseAllMenus()
        End If
    End Sub

    Private Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click, btnExportLarge.Click
        If Me.menuExport.Visibility = Visibility.Collapsed Then
            Me.menuLarge.Visibility = Visibility.Collapsed
            Me.menuProject.Visibility = Visibility.Collapsed
            Me.menuSetting.Visibility = Visibility.Collapsed
            Me.menuImport.Visibility = Visibility.Collapsed
            Me.menuEdit.Visibility = Visibility.Collapsed
            Me.menuExport.Visibility = Visibility.Visible
            Me.menuHelp.Visibility = Visibility.Collapsed
            Me.btnMenu.Background = SystemColors.MenuBrush
            Me.btnProject.Background = SystemColors.MenuBrush
            Me.btnSetting.Background = SystemColors.MenuBrush
            Me.btnImport.Background = SystemColors.MenuBrush
            Me.btnEdit.Background = SystemColors.MenuBrush
            Me.btnExport.Background = SystemColors.HighlightBrush
            Me.btnHelp.Background = SystemColors.MenuBrush
        Else
            Me.CollapseAllMenus()
        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click, btnHelpLarge.Click
        If Me.menuHelp.Visibility = Visibility.Collapsed Then
            Me.menuLarge.Visibility = Visibility.Collapsed
            Me.menuProject.Visibility = Visibility.Collapsed
            Me.menuSetting.Visibility = Visibility.Collapsed
            Me.menuImport.Visibility = Visibility.Collapsed
            Me.menuEdit.Visibility = Visibility.Collapsed
            Me.menuExport.Visibility = Visibility.Collapsed
            Me.menuHelp.Visibility = Visibility.Visible
            Me.btnMenu.Background = SystemColors.MenuBrush
            Me.btnProject.Background = SystemColors.MenuBrush
            Me.btnSetting.Background = SystemColors.MenuBrush
            Me.btnImport.Background = SystemColors.MenuBrush
            Me.btnEdit.Background = SystemColors.MenuBrush
            Me.btnExport.Background = SystemColors.MenuBrush
            Me.btnHelp.Background = SystemColors.HighlightBrush
        Else
            Me.CollapseAllMenus()
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one or more navigation files and passes their paths to the ASCII import
    ''' page; if the dialog is cancelled, nothing changes and no page opens.
    ''' </summary>
    Private Sub menuImpNav_Click(sender As Object, e As RoutedEventArgs) Handles btnImpNav.Click
        Me.CollapseAllMenus()

        Dim openDialog As New Forms.OpenFileDialog
        Dim dtfilter As String = "Comma separated values files (*.csv)|*.csv"
        dtfilter += "|Generic text files (*.txt)|*.txt"
        dtfilter += "|Log files (*.log)|*.log"
        dtfilter += "|CODA Corrected Navigation files|*.cnv"
        ' One filter entry can list several patterns separated by semicolons; here it matches both
        ' the .190 extension and names whose extension starts with p1.
        dtfilter += "|Ukooa P190 files|*.190;*.p1*"
        dtfilter += "|All files|*.*"
        With openDialog
            .CheckPathExists = True
            .DereferenceLinks = True
            .Filter = dtfilter
            ' FilterIndex is one-based, so 1 selects the first pair, the CSV filter, as the
            ' initial choice.
            .FilterIndex = 1
            .Multiselect = True
            .RestoreDirectory = False
            .Title = "Select the Navigation file..."
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        End With

        If openDialog.ShowDialog() = Forms.DialogResult.OK Then
            Dim fns As New List(Of String)
            ' Copies the dialog's path array into a List, the type the import page constructor
            ' takes.
            For Each filename In openDialog.FileNames
                fns.Add(filename)
            Next
            Dim nextPage As New PageImportAscii(Me, fns)
            Me.ViewFrame.Navigate(nextPage)
        End If

    End Sub

    ''' <summary>
    ''' Same pattern as menuImpNav_Click, with one filter covering both .txt and .csv route files,
    ''' which go to the route import page.
    ''' </summary>
    Private Sub menuImpRoute_Click(sender As Object, e As RoutedEventArgs) Handles btnImpRoute.Click
        Me.CollapseAllMenus()

        Dim openDialog As New Forms.OpenFileDialog
        Dim dtfilter As String = "Route file (*.txt; *.csv)|*.txt;*.csv"
        With openDialog
            .CheckPathExists = True
            .DereferenceLinks = True
            .Filter = dtfilter
            .FilterIndex = 1
            .Multiselect = True
            .RestoreDirectory = False
            .Title = "Select the Route file..."
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        End With

        If openDialog.ShowDialog() = Forms.DialogResult.OK Then
            Dim fns As New List(Of String)
            For Each filename In openDialog.FileNames
                fns.Add(filename)
            Next
            Dim nextPage As New PageImportRoute(Me, fns)
            Me.ViewFrame.Navigate(nextPage)
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for terrain model files; the lattice and grid formats are separate filter
    ''' entries, and the lattice entry is preselected.
    ''' </summary>
    Private Sub btnImpDtm_Click(sender As Object, e As RoutedEventArgs) Handles btnImpDtm.Click
        Me.CollapseAllMenus()

        Dim openDialog As New Forms.OpenFileDialog
        Dim dtfilter As String = "GeoPak Lattice (*.lat)|*.lat|Surfer Grid v7 (*.grd)|*.grd"
        With openDialog
            .CheckPathExists = True
            .DereferenceLinks = True
            .Filter = dtfilter
            .FilterIndex = 1
            .Multiselect = True
            .RestoreDirectory = False
            .Title = "Select the terrain model file..."
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        End With

        If openDialog.ShowDialog() = Forms.DialogResult.OK Then
            Dim fns As New List(Of String)
            For Each filename In openDialog.FileNames
                fns.Add(filename)
            Next
            Dim nextPage As New PageImportTerrain(Me, fns)
            Me.ViewFrame.Navigate(nextPage)
        End If

    End Sub

    ''' <summary>
    ''' Serves both New and Open. CheckFileExists is False, so a name that does not exist yet is
    ''' accepted and becomes a new project, while an existing file is loaded.
    ''' </summary>
    Private Sub menuNewProject_Click(sender As Object, e As RoutedEventArgs) Handles btnNewProject.Click, btnOpenProject.Click
        Me.CollapseAllMenus()

        Dim openDialog = New Forms.OpenFileDialog
        With openDialog
            .Filter = "NavManager project file (*.navproj)|*.navproj"
            .FilterIndex = 1
            .CheckFileExists = False
            .InitialDirectory = Me.ActiveProjectFolder
            .AddExtension = True
            .DefaultExt = "navproj"
            .Multiselect = False
        End With

        If openDialog.ShowDialog = Forms.DialogResult.OK Then
            ' AddExtension appends ".navproj" only when the user typed no extension, so a name
            ' such as "Survey.v2" gets it here: the project file is always the one Save writes.
            Dim ProjectFile As String = If(openDialog.FileName.EndsWith(".navproj", StringComparison.OrdinalIgnoreCase), openDialog.FileName, openDialog.FileName & ".navproj")
            ' Loading builds the project from the file's XML. Creating a new one names it after
            ' the file without its extension, gives it a placeholder ProjMercatorPseudo CRS on a
            ' default Ellipsoid, and saves it at once so the project file exists from the start.
            If File.Exists(ProjectFile) Then
                Me.ActiveProject = New NavProject(FileFunctions.GetXDocumentFromFileName(ProjectFile))
                ' Removes the file name and the separator before it; for "C:\Proj\Survey.navproj"
                ' (22 characters, safe name 14) it takes Substring(0, 22 - 14 - 1) = "C:\Proj".
                Me.ActiveProject.ProjectPath = openDialog.FileName.Substring(0, openDialog.FileName.Length - openDialog.SafeFileName.Length - 1)
            Else
                Me.ActiveProject = New NavProject()
                Me.ActiveProject.Name = Path.GetFileNameWithoutExtension(ProjectFile)
                Me.ActiveProject.ProjectPath = openDialog.FileName.Substring(0, openDialog.FileName.Length - openDialog.SafeFileName.Length - 1)
                Me.ActiveProject.ProjectCRS = New ProjMercatorPseudo(New Ellipsoid, "NEW", "NEW", 0, 0, 0)
                Me.ActiveProject.ToXmlDocument.Save(ProjectFile)
            End If
            ' Puts back the trailing separator that ProjectPath lacks, so later paths built from
            ' the folder are well formed.
            Me.ActiveProjectFolder = Me.ActiveProject.ProjectPath & "\"
            Me.Title = Me.appVersion & " [" & Me.ActiveProject.Name & "]"

            ' Enables save and close project menu
            Me.btnSaveProject.IsEnabled = True
            Me.btnCloseProject.IsEnabled = True

            ' enables menu
            Me.btnImport.IsEnabled = True
            ' Only the Import, Setting, Edit and Export buttons are enabled here; Project and Help
            ' are not changed by this handler.
            Me.btnImportLarge.IsEnabled = True
            Me.btnSetting.IsEnabled = True
            Me.btnSettingLarge.IsEnabled = True
            Me.btnEdit.IsEnabled = True
            Me.btnEditLarge.IsEnabled = True
            Me.btnExport.IsEnabled = True
            Me.btnExportLarge.IsEnabled = True

            ' The four working folders are created when missing, so the import, route and export
            ' pages can write to them without checking first.
            If Directory.Exists(Me.ActiveProject.DtmFolder) = False Then Directory.CreateDirectory(Me.ActiveProject.DtmFolder)
            If Directory.Exists(Me.ActiveProject.ExportFolder) = False Then Directory.CreateDirectory(Me.ActiveProject.ExportFolder)
            If Directory.Exists(Me.ActiveProject.RouteFolder) = False Then Directory.CreateDirectory(Me.ActiveProject.RouteFolder)
            If Directory.Exists(Me.ActiveProject.TrackFolder) = False Then Directory.CreateDirectory(Me.ActiveProject.TrackFolder)

            'plot style
            If File.Exists(Me.ActiveProject.PlotStyleFile) Then
                ' Uses the project's saved style when there is one; otherwise a default style is
                ' written so the file exists on the next open.
                Me.PlanViewStyle = New PlotStyle(FileFunctions.GetXDocumentFromFileName(Me.ActiveProject.PlotStyleFile))
            Else
                Me.PlanViewStyle = New PlotStyle()
                Me.PlanViewStyle.ToXDocument.Save(Me.ActiveProject.PlotStyleFile)
            End If


            ' open new page
            Dim nextPage As New PagePlanView(Me)
            ' A successful open always ends on the plan view; a cancelled dialog leaves the
            ' current project and page unchanged.
            Me.ViewFrame.Navigate(nextPage)

        End If

    End Sub

    Private Sub menuSaveProject_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveProject.Click
        Me.CollapseAllMenus()
        ' The file name is built from ActiveProject.Name rather than from the file that was
        ' opened, and the plot style is written to its own file next to it.
        Dim projFn As String = Me.ActiveProjectFolder & Me.ActiveProject.Name & ".navproj"
        Me.ActiveProject.ToXmlDocument.Save(projFn)
        Me.PlanViewStyle.ToXDocument.Save(Me.ActiveProject.PlotStyleFile)
        Me.Title = Me.appVersion & " [" & Me.ActiveProject.Name & "]"

    End Sub

    ''' <summary>
    ''' Writes nothing: unsaved changes to the project are dropped, and PlanViewStyle keeps its
    ''' current value until another project is opened.
    ''' </summary>
    Private Sub menuCloseProject_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseProject.Click
        Me.CollapseAllMenus()

        Me.ActiveProject = New NavProject
        ' Matches the folder set in the constructor, so the next New/Open dialog starts in the
        ' default location.
        Me.ActiveProjectFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\NavManager\"
        Me.Title = Me.appVersion

        ' Restores the no-project state set in MainWindow_Loaded, plus the Save and Close buttons,
        ' which menuNewProject_Click had enabled.
        Me.btnSaveProject.IsEnabled = False
        Me.btnCloseProject.IsEnabled = False

        ' Disable View, Setting and Project buttons
        Me.btnImport.IsEnabled = False
        Me.btnImportLarge.IsEnabled = False
        Me.btnSetting.IsEnabled = False
        Me.btnSettingLarge.IsEnabled = False
        Me.btnEdit.IsEnabled = False
        Me.btnEditLarge.IsEnabled = False
        Me.btnExport.IsEnabled = False
        Me.btnExportLarge.IsEnabled = False

        Dim nextPage As New PageWelcome
        Me.ViewFrame.Navigate(nextPage)

    End Sub


#End Region

#Region "Edit"


    Private Sub btnEditInterpolateTime_Click(sender As Object, e As RoutedEventArgs) Handles btnEditInterpolateTime.Click
        Me.CollapseAllMenus()
        MessageBox.Show("Function NOT implemented.")
    End Sub

    Private Sub btnNewRoute_Click(sender As Object, e As RoutedEventArgs) Handles btnNewRoute.Click
        Me.CollapseAllMenus()
        ' Route editing, smoothing and the setting pages open without LockMenu, so the menus stay
        ' available while these pages are shown.
        Dim nextPage As New PageRouteEdit(Me)
        Me.ViewFrame.Navigate(nextPage)

    End Sub

    Private Sub btnEditSmooth_Click(sender As Object, e As RoutedEventArgs) Handles btnEditSmooth.Click
        Me.CollapseAllMenus()
        Dim nextPage As New PageSmooth(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

#End Region

#Region "Setting"

    Private Sub btnSetPlotStyle_Click(sender As Object, e As RoutedEventArgs) Handles btnSetPlotStyle.Click
        Me.CollapseAllMenus()
        Dim nextPage As New PagePlotStyle(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

    Private Sub btnSetProj_Click(sender As Object, e As RoutedEventArgs) Handles btnSetProj.Click
        Me.CollapseAllMenus()
        ' The datum page is one source of PageResults.NewProjection; PageReturnEvent then decides
        ' whether routes need updating.
        Dim nextPage As New PageDatum(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

    Private Sub btnSetP190_Click(sender As Object, e As RoutedEventArgs) Handles btnSetP190.Click
        Me.CollapseAllMenus()
        Dim nextPage As New PageP190Header(Me)
        Me.ViewFrame.Navigate(nextPage)
    End Sub

#End Region

End Class

' Lets the user pick which track and route files of the active project go into a DXF drawing, and
' which plot features to draw. On load it fills the Tracks and Routes collections from the project
' folders and copies the style flags into the check boxes. Export asks for a target path and
' writes the check box states back into the style with GetUI. It then reads each checked file as
' XML, awaits FilesToDxf to build the drawing and saves it. DisableAll locks the page during the
' export, and EnableAll unlocks it according to which lists have items.
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports NavManagerCommons

Public Class PageExportDxf
    Private RefProj As NavProject
    Private RefWindow As MainWindow
    ''' <summary>
    ''' Style object taken from the main window; GetUI writes the check box states into it, and the
    ''' export arguments receive this same object.
    ''' </summary>
    Private DxfStyle As PlotStyle
#Region "Binding"
    ''' <summary>
    ''' The default value is Nothing; the constructor replaces it with an empty collection so the
    ''' Loaded handler can add items without a null check.
    ''' </summary>
    Public Shared ReadOnly TracksProperty As DependencyProperty = DependencyProperty.
        Register("Tracks", GetType(ObservableCollection(Of CheckBoxItem)),
                 GetType(PageExportDxf), New PropertyMetadata(Nothing))
    Public Property Tracks As ObservableCollection(Of CheckBoxItem)
        Set(ByVal value As ObservableCollection(Of CheckBoxItem))
            SetValue(TracksProperty, value)
        End Set
        Get
            Return GetValue(TracksProperty)
        End Get
    End Property
    Public Shared ReadOnly RoutesProperty As DependencyProperty = DependencyProperty.
        Register("Routes", GetType(ObservableCollection(Of CheckBoxItem)),
                 GetType(PageExportDxf), New PropertyMetadata(Nothing))
    Public Property Routes As ObservableCollection(Of CheckBoxItem)
        Set(ByVal value As ObservableCollection(Of CheckBoxItem))
            SetValue(RoutesProperty, value)
        End Set
        Get
            Return GetValue(RoutesProperty)
        End Get
    End Property
    ''' <summary>
    ''' Class for loading avaiable files
    ''' </summary>
    Public Class CheckBoxItem
        Public Property Name As String
        ''' <summary>
        ''' Nullable, so a Nothing value is possible; in the export loops an If on Nothing counts as
        ''' unchecked, so such a file is skipped.
        ''' </summary>
        Public Property [Checked] As Boolean?
    End Class
#End Region

    ''' <summary>
    ''' Initializes the object
    ''' </summary>
    ''' <param name="BaseWindow">Base window form</param>
    Public Sub New(ByVal BaseWindow As MainWindow)
        ' Esta llamada es exigida por el diseñador.
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
        DxfStyle = BaseWindow.PlanViewStyle
        ' Both collections must exist before Loaded runs, because the Loaded handler only adds to
        ' them.
        Tracks = New ObservableCollection(Of CheckBoxItem)
        Routes = New ObservableCollection(Of CheckBoxItem)
    End Sub

    ''' <summary>
    ''' When loaded, load folders of routes and tracks
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Routed Event Args</param>
    Private Sub PageExportDxf_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Every file starts checked, so an export with no changes includes all tracks and routes
        ' of the project.
        For Each FileName As String In FileFunctions.GetXnavNames(RefProj)
            Dim itm As New CheckBoxItem()
            itm.Checked = True
            itm.Name = FileName
            Tracks.Add(itm)
        Next
        Dim rtelist As List(Of String) = FileFunctions.GetXrteNames(RefProj)
        If (rtelist.Count > 0) Then
            For Each FileName As String In rtelist
                Dim itm As New CheckBoxItem()
                itm.Checked = True
                itm.Name = FileName
                Routes.Add(itm)
            Next
        End If
        ' The check boxes start from the style flags; they are copied back only when an export is
        ' started, so leaving with Done discards changes to them.
        chkTrackLines.IsChecked = DxfStyle.IsTrackLineEnabled
        chkTrackLabels.IsChecked = DxfStyle.IsTrackLabelEnabled
        chkTrackSimbols.IsChecked = DxfStyle.IsTrackSimbolEnabled
        chkPoints.IsChecked = DxfStyle.IsRoutePointsEnabled
        chkFwdGrid.IsChecked = DxfStyle.IsForwardGridFlagEnabled
        chkRevGrid.IsChecked = DxfStyle.IsReverseGridFlagEnabled
        chkFwdEll.IsChecked = DxfStyle.IsForwardEllipsoidFlagEnabled
        chkRevEll.IsChecked = DxfStyle.IsReverseEllipsoidFlagEnabled
        ' Set after the collections are filled, so bindings on the page find Tracks and Routes
        ' through this page.
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' When done button is clicked, return to the main window
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Routed Event Args</param>
    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        ' Does not call GetUI, so style changes made here without exporting are not kept in
        ' DxfStyle.
        RefWindow.PageReturnEvent(PageResults.ExportDone)
    End Sub

    ''' <summary>
    ''' Fetch settings from the UI
    ''' </summary>
    Private Sub GetUI()
        DxfStyle.IsTrackLineEnabled = chkTrackLines.IsChecked
        DxfStyle.IsTrackLabelEnabled = chkTrackLabels.IsChecked
        DxfStyle.IsTrackSimbolEnabled = chkTrackSimbols.IsChecked
        DxfStyle.IsRoutePointsEnabled = chkPoints.IsChecked
        DxfStyle.IsForwardGridFlagEnabled = chkFwdGrid.IsChecked
        DxfStyle.IsReverseGridFlagEnabled = chkRevGrid.IsChecked
        DxfStyle.IsForwardEllipsoidFlagEnabled = chkFwdEll.IsChecked
        DxfStyle.IsReverseEllipsoidFlagEnabled = chkRevEll.IsChecked
    End Sub

    ''' <summary>
    ''' Disables all the UI elements
    ''' </summary>
    Private Sub DisableAll()
        chkTrackLines.IsEnabled = False
        chkTrackLabels.IsEnabled = False
        chkTrackSimbols.IsEnabled = False
        chkPoints.IsEnabled = False
        chkFwdGrid.IsEnabled = False
        chkRevGrid.IsEnabled = False
        chkFwdEll.IsEnabled = False
        chkRevEll.IsEnabled = False
        chkElevation.IsEnabled = False
        btnExport.IsEnabled = False
        ' The progress bar shows only while the controls are locked; Done is locked too, so the
        ' user cannot leave the page in the middle of an export.
        pgbExport.Visibility = Visibility.Visible
        btnDone.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Enables all the UI elements
    ''' </summary>
    Private Sub EnableAll()
        'Only enables if they are available
        If (lbXnav.Items.Count > 0) Then
            chkTrackLines.IsEnabled = True
            chkTrackLabels.IsEnabled = True
            chkTrackSimbols.IsEnabled = True
        Else
            chkTrackLines.IsEnabled = False
            chkTrackLabels.IsEnabled = False
            chkTrackSimbols.IsEnabled = False
        End If
        ' Route options depend only on the route list, and track options only on the track list,
        ' so either group can be on while the other is off.
        If (lbXrte.Items.Count > 0) Then
            chkPoints.IsEnabled = True
            chkFwdGrid.IsEnabled = True
            chkRevGrid.IsEnabled = True
            chkFwdEll.IsEnabled = True
            chkRevEll.IsEnabled = True
        Else
            chkPoints.IsEnabled = False
            chkFwdGrid.IsEnabled = False
            chkRevGrid.IsEnabled = False
            chkFwdEll.IsEnabled = False
            chkRevEll.IsEnabled = False
        End If
        'Always enabled
        chkElevation.IsEnabled = True
        btnExport.IsEnabled = True
        ' Hidden keeps the bar's layout space, so the page does not shift when the export ends.
        pgbExport.Visibility = Visibility.Hidden
        btnDone.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Export the task to a dxf file
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Routed Event Args</param>
    Private Async Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
        Dim saveFileDialog1 As New System.Windows.Forms.SaveFileDialog
        Dim filterExp As String = "Autocad DXF (*.dxf)|*.dxf"
        saveFileDialog1.CheckPathExists = True
        saveFileDialog1.DereferenceLinks = True
        saveFileDialog1.Filter = filterExp
        saveFileDialog1.FilterIndex = 1
        saveFileDialog1.RestoreDirectory = False
        saveFileDialog1.Title = "Select the file..."
        ' The dialog opens in the public documents folder; with RestoreDirectory off, the
        ' process's current directory is not put back after the dialog closes.
        saveFileDialog1.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        'Something was selected
        If (saveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            ' Locking happens before the Await, so no second export or navigation can start while
            ' the drawing is being built.
            DisableAll()
            Dim ExportFilePath As String = saveFileDialog1.FileName
            Dim exprt As New FilesToDxf
            Dim arg As New FilesToDxf.ExportArguments
            ' Runs before the style is placed in the arguments, so the export reads the current
            ' check box states.
            GetUI()
            arg.ExportStyle = DxfStyle
            arg.UseElevation = chkElevation.IsChecked
            Try
                arg.TrackFiles = New List(Of Xml.Linq.XDocument)
                For Each track As CheckBoxItem In lbXnav.Items
                    If (track.Checked) Then
                        ' The path is the project's track folder plus the item name plus the
                        ' extension; a name A gives TrackFolder\A.xnav.
                        arg.TrackFiles.Add(FileFunctions.GetXDocumentFromFileName(RefProj.TrackFolder + "\" + track.Name + ".xnav"))
                    End If
                Next
                arg.RouteFiles = New List(Of Xml.Linq.XDocument)
                For Each rte As CheckBoxItem In lbXrte.Items
                    If (rte.Checked) Then
                        arg.RouteFiles.Add(FileFunctions.GetXDocumentFromFileName(RefProj.RouteFolder + "\" + rte.Name + ".xrte"))
                    End If
                Next
                ' Awaiting keeps the UI responsive while the drawing is built; an error in
                ' reading, building or saving goes to the Catch, and the file is then not written.
                Dim docu As netDxf.DxfDocument = Await exprt.GetDxfDocumentAsync(arg)
                docu.Save(ExportFilePath)
            Catch ex As Exception
                ' A file that cannot be read or saved ends the export; the controls come back either
                ' way.
                MessageBox.Show("DXF export failed: " & ex.Message)
            End Try
            ' Runs after success and after a handled failure alike; it enables each option group
            ' only if its list has items.
            EnableAll()
        End If
    End Sub

End Class

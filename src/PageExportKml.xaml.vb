' Lets the user choose which of the active project's track (.xnav) and route (.xrte) files go into
' a single KML file, and which plot options apply. The constructor takes the project and plot
' style from the main window. Loading the page fills the Tracks and Routes lists, with every name
' ticked, and copies the style flags into the checkboxes. Export asks for a target file and locks
' the controls. It then writes the checkbox states back into the style, loads each ticked file as
' XML, awaits the KML build and saves it, and finally re-enables the controls.
Imports System.Collections.ObjectModel

Public Class PageExportKml

#Region "Members"
    ''' <summary>
    ''' Supplies the file names, the track and route folders, and the CRS used by the export.
    ''' </summary>
    Private RefProj As NavManagerCommons.NavProject
    Private RefWindow As MainWindow
    ''' <summary>
    ''' Holds the plot flags: they are read into the checkboxes on load and written back by GetUI
    ''' before each export.
    ''' </summary>
    Private KmlStyle As NavManagerCommons.PlotStyle

    ''' <summary>
    ''' The registered default is Nothing, so the collection only exists once the constructor
    ''' assigns one.
    ''' </summary>
    Public Shared ReadOnly TracksProperty As DependencyProperty =
        DependencyProperty.Register("Tracks",
        GetType(ObservableCollection(Of CheckBoxItem)),
        GetType(PageExportKml),
        New PropertyMetadata(Nothing))

    Public Shared ReadOnly RoutesProperty As DependencyProperty =
        DependencyProperty.Register("Routes",
        GetType(ObservableCollection(Of CheckBoxItem)),
        GetType(PageExportKml),
        New PropertyMetadata(Nothing))

#End Region

#Region "Properties"

    ''' <summary>
    ''' Checked is a nullable Boolean, the same type as CheckBox.IsChecked, so it can also be
    ''' undetermined.
    ''' </summary>
    Public Class CheckBoxItem
        Public Property Name As String
        Public Property Checked As Boolean?
    End Class

    Public Property Tracks As ObservableCollection(Of CheckBoxItem)
        Get
            Return GetValue(TracksProperty)
        End Get
        Set(value As ObservableCollection(Of CheckBoxItem))
            SetValue(TracksProperty, value)
        End Set
    End Property

    Public Property Routes As ObservableCollection(Of CheckBoxItem)
        Get
            Return GetValue(RoutesProperty)
        End Get
        Set(value As ObservableCollection(Of CheckBoxItem))
            SetValue(RoutesProperty, value)
        End Set
    End Property

#End Region

    Public Sub New(BaseWindow As MainWindow)
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
        KmlStyle = BaseWindow.PlanViewStyle
        ' Both collections must be created here, before Loaded runs UpdateUI, because UpdateUI
        ' adds to them and the property default is Nothing.
        Tracks = New ObservableCollection(Of CheckBoxItem)
        Routes = New ObservableCollection(Of CheckBoxItem)
    End Sub

    Private Sub PageExportKml_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' With the page as its own data context, bindings in its markup resolve against the Tracks
        ' and Routes properties.
        DataContext = Me
        UpdateUI()
    End Sub

    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        ' Passes the ExportDone result to the main window's PageReturnEvent.
        RefWindow.PageReturnEvent(PageResults.ExportDone)
    End Sub

    ''' <summary>
    ''' This writes the checkbox states into KmlStyle, the style object taken from the main window
    ''' in New.
    ''' </summary>
    Private Sub GetUI()
        KmlStyle.IsTrackLineEnabled = chkTrackLines.IsChecked
        KmlStyle.IsTrackLabelEnabled = chkTrackLabels.IsChecked
        KmlStyle.IsTrackSimbolEnabled = chkTrackSimbols.IsChecked
        KmlStyle.IsRoutePointsEnabled = chkPoints.IsChecked
        KmlStyle.IsForwardGridFlagEnabled = chkFwdGrid.IsChecked
        KmlStyle.IsReverseGridFlagEnabled = chkRevGrid.IsChecked
        KmlStyle.IsForwardEllipsoidFlagEnabled = chkFwdEll.IsChecked
        KmlStyle.IsReverseEllipsoidFlagEnabled = chkRevEll.IsChecked
    End Sub

    Private Sub UpdateUI()

        ' Every track name starts ticked, so by default the whole project is exported.
        For Each n In FileFunctions.GetXnavNames(RefProj)
            Dim itm = New CheckBoxItem
            itm.Checked = True
            itm.Name = n
            Tracks.Add(itm)
        Next

        Dim lt As List(Of String) = FileFunctions.GetXrteNames(RefProj)
        ' An empty route list simply adds no items.
        If lt.Count > 0 Then
            For Each n In lt
                Dim itm = New CheckBoxItem
                itm.Checked = True
                itm.Name = n
                Routes.Add(itm)
            Next
        End If

        ' This copies the flags in the opposite direction from GetUI, so any new style flag needs
        ' a line in both methods.
        chkTrackLines.IsChecked = KmlStyle.IsTrackLineEnabled
        chkTrackLabels.IsChecked = KmlStyle.IsTrackLabelEnabled
        chkTrackSimbols.IsChecked = KmlStyle.IsTrackSimbolEnabled
        chkPoints.IsChecked = KmlStyle.IsRoutePointsEnabled
        chkFwdGrid.IsChecked = KmlStyle.IsForwardGridFlagEnabled
        chkRevGrid.IsChecked = KmlStyle.IsReverseGridFlagEnabled
        chkFwdEll.IsChecked = KmlStyle.IsForwardEllipsoidFlagEnabled
        chkRevEll.IsChecked = KmlStyle.IsReverseEllipsoidFlagEnabled
    End Sub

    ''' <summary>
    ''' Runs before the export work starts: every option, Export and Done are locked and the
    ''' progress bar is shown, so settings cannot change and the page cannot be left mid-export.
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
        pgbExport.Visibility = Visibility.Visible
        btnDone.IsEnabled = False
    End Sub

    Private Sub EnableAll()
        ' The track options are enabled only when the track list has entries; for example, a
        ' project with no .xnav files leaves lines, labels and symbols disabled after an export.
        If lbXnav.Items.Count > 0 Then
            chkTrackLines.IsEnabled = True
            chkTrackLabels.IsEnabled = True
            chkTrackSimbols.IsEnabled = True
        Else
            chkTrackLines.IsEnabled = False
            chkTrackLabels.IsEnabled = False
            chkTrackSimbols.IsEnabled = False
        End If
        If lbXrte.Items.Count > 0 Then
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
        ' Elevation, Export and Done are re-enabled regardless of the list contents.
        chkElevation.IsEnabled = True
        btnExport.IsEnabled = True
        pgbExport.Visibility = Visibility.Collapsed
        btnDone.IsEnabled = True

    End Sub

    ''' <summary>
    ''' This handler is an Async Sub because it is an event handler; exceptions from the awaited
    ''' build surface inside the Try below.
    ''' </summary>
    Private Async Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
        Dim diag As New System.Windows.Forms.SaveFileDialog
        Dim ff As String = "Google Earth KML (*.kml)|*.kml"
        diag.CheckPathExists = True
        diag.DereferenceLinks = True
        diag.Filter = ff
        diag.FilterIndex = 1
        diag.RestoreDirectory = False
        diag.Title = "Select the file..."
        diag.InitialDirectory =
            System.Environment.GetFolderPath(
            Environment.SpecialFolder.CommonDocuments)
        ' Cancelling returns before any control is locked or any file is read.
        If diag.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        DisableAll()
        Dim fn As String = diag.FileName
        Dim k As New NavManagerCommons.FilesToKml
        Dim arg As New NavManagerCommons.FilesToKml.ExportArguments
        ' The style must be refreshed before it is attached, so the export uses the current ticks
        ' and not the values from load time.
        GetUI()
        arg.ExportStyle = KmlStyle
        arg.UseElevation = chkElevation.IsChecked
        arg.CRS = RefProj.ProjectCRS
        Try
            arg.TrackFiles = New List(Of Xml.Linq.XDocument)
            ' Only ticked items are added; in a VB If, a Checked value of Nothing counts as false,
            ' so undetermined items are skipped.
            For Each it As CheckBoxItem In lbXnav.Items
                If it.Checked Then
                    ' The file path is the project's track folder joined to the listed name with a
                    ' backslash, plus the .xnav extension the listed names leave out.
                    arg.TrackFiles.Add(
                        FileFunctions.GetXDocumentFromFileName(
                        RefProj.TrackFolder & "\" & it.Name & ".xnav"))
                End If
            Next
            arg.RouteFiles = New List(Of Xml.Linq.XDocument)
            ' Routes follow the same rule, but use the route folder and the .xrte extension.
            For Each it As CheckBoxItem In lbXrte.Items
                If it.Checked Then
                    arg.RouteFiles.Add(
                    FileFunctions.GetXDocumentFromFileName(
                        RefProj.RouteFolder & "\" & it.Name & ".xrte"))
                End If
            Next

            ' Awaiting keeps the UI thread free to draw the progress bar while the KML is built;
            ' Save then writes the document to the chosen path.
            Dim x As Xml.Linq.XDocument = Await k.GetKmlDocumentAsync(arg)
            x.Save(fn)
        Catch ex As Exception
            ' A file that cannot be read or saved ends the export; the controls come back either
            ' way.
            MessageBox.Show("KML export failed: " & ex.Message)
        End Try

        EnableAll()
    End Sub

End Class

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports NavManagerCommons
Imports ValrelioMathLib

''' <summary>
''' Draws the project's track and route files as a plan through a generated DxfDocument; layer
''' checkboxes and background colour apply only on Update.
''' </summary>
Public Class PagePlanView

    ''' <summary>
    ''' Bound colection of layer names and visibility for combo CheckBox
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly LayersProperty As DependencyProperty = DependencyProperty.Register("Layers", GetType(ObservableCollection(Of CheckBoxItem)), GetType(PagePlanView), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Set in the Loaded handler with one entry per layer of RefDxf, so each Name matches a layer
    ''' name there.
    ''' </summary>
    Public Property Layers() As ObservableCollection(Of CheckBoxItem)
        Get
            Return GetValue(LayersProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of CheckBoxItem))
            SetValue(LayersProperty, value)
        End Set
    End Property

    Private RefProj As NavProject
    Private RefDxf As netDxf.DxfDocument
    Private RefStyle As PlotStyle
    Private startPoint As Point
    Private RefWindow As MainWindow

    'store defined MultiCAD covenient backgound colors
    Private BgColors As New Dictionary(Of String, Color)

    ''' <summary>
    ''' RefWindow is set only by the other constructor, so handlers that navigate or switch views
    ''' need that one.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        PopulateBgColors()
        RefProj = New NavProject
        RefStyle = New PlotStyle()
        RefDxf = New netDxf.DxfDocument()
    End Sub

    ''' <summary>
    ''' RefStyle is not set here; the Loaded handler assigns it before the export uses it.
    ''' </summary>
    Public Sub New(ByVal BaseWindow As MainWindow)
        InitializeComponent()
        PopulateBgColors()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
        RefDxf = New netDxf.DxfDocument
    End Sub

    ''' <summary>
    ''' Order matters: style, early exit without a project, file lists, export, layer list, draw.
    ''' </summary>
    Private Async Sub PagePlanView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        cbxBgColors.ItemsSource = BgColors.Keys
        cbxBgColors.SelectedIndex = 0
        lblWait.Visibility = Visibility.Visible

        ' Load the plot style file
        If IO.File.Exists(RefProj.PlotStyleFile) Then
            RefStyle = New PlotStyle(FileFunctions.GetXDocumentFromFileName(RefProj.PlotStyleFile))
        Else
            RefStyle = New PlotStyle()
            RefStyle.ToXDocument().Save(RefProj.PlotStyleFile)
        End If

        ' Without a project path there are no files to export, so only the empty viewer is drawn.
        If RefProj.ProjectPath Is Nothing Then
            If ViewDxf IsNot Nothing Then
                ViewDxf.DrawData()
            Else
                ViewDxf = New NetDxfViewModel()
            End If

            lblWait.Visibility = Visibility.Hidden
            Exit Sub
        End If

        ' Load the plot style file
        If IO.File.Exists(RefProj.PlotStyleFile) Then
            RefStyle = New PlotStyle(FileFunctions.GetXDocumentFromFileName(RefProj.PlotStyleFile))
        Else
            RefStyle = New PlotStyle()
            RefStyle.ToXDocument().Save(RefProj.PlotStyleFile)
        End If

        lbXnav.ItemsSource = FileFunctions.GetXnavNames(RefProj)
        lbXrte.ItemsSource = FileFunctions.GetXrteNames(RefProj)
        lbXdtm.ItemsSource = FileFunctions.GetXdtmNames(RefProj)

        ' These override the values read from the style file for this drawing only, because the
        ' file was saved above.
        RefStyle.IsTrackLineEnabled = True
        RefStyle.IsTrackLabelEnabled = True
        RefStyle.IsTrackSimbolEnabled = True
        RefStyle.IsRoutePointsEnabled = True

        RefStyle.IsForwardGridFlagEnabled = True
        RefStyle.IsReverseGridFlagEnabled = True
        RefStyle.IsForwardEllipsoidFlagEnabled = True
        RefStyle.IsReverseEllipsoidFlagEnabled = True

        ' Now calls the methods that compile Exporter Arguments and generates the DxfDocument asynchrously
        Dim ExArgs As New FilesToDxf.ExportArguments
        ExArgs.ExportStyle = RefStyle
        ExArgs.TrackFiles = FileFunctions.GetXnav(RefProj)
        ExArgs.RouteFiles = FileFunctions.GetXrte(RefProj)
        ' Elevation is not used for the plan.
        ExArgs.UseElevation = False

        ' and this will call and await the DxfDocument generation from selected files and styles
        Dim MyExporter As New FilesToDxf
        ' The await resumes on the UI thread, so the controls below can be set directly.
        RefDxf = Await MyExporter.GetDxfDocumentAsync(ExArgs)

        ' manage layers for setting their visibility
        Layers = New ObservableCollection(Of CheckBoxItem)
        For Each LayItem In RefDxf.Layers
            Dim NewCkBox As New CheckBoxItem
            ' Each checkbox starts from the layer's own visibility.
            NewCkBox.Checked = LayItem.IsVisible
            NewCkBox.Name = LayItem.Name

            Layers.Add(NewCkBox)
        Next

        ' bind the layer list to combo
        cbxLayers.ItemsSource = Layers
        ' Selecting the first item keeps a layer name showing in the closed combo.
        cbxLayers.SelectedIndex = 0

        ' Now draw data on the screen
        ViewDxf.UpdateData(RefDxf, True)
        lblWait.Visibility = Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Redraws the existing RefDxf with the chosen background and layer visibility; files are not
    ''' read again.
    ''' </summary>
    Private Sub btnUpdatePlan_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdatePlan.Click
        lblWait.Visibility = Visibility.Visible
        ' set new background color
        Dim BgColorTmp As Color
        ' Keys come from BgColors, so the fallback to the current background applies only when the
        ' selection is not one of them.
        If BgColors.ContainsKey(cbxBgColors.SelectedValue.ToString) Then
            BgColorTmp = BgColors.Item(cbxBgColors.SelectedValue.ToString)
        Else
            BgColorTmp = ViewDxf.BackgroundColor
        End If

        ViewDxf.BackgroundColor = BgColorTmp

        ' manage layer visibility; Layers is set once the plan has loaded, and never without a
        ' project path.
        If Layers IsNot Nothing Then
            For Each dxfLay In Layers
                ' Layers are looked up by name, so every Name must exist in RefDxf.Layers.
                RefDxf.Layers(dxfLay.Name).IsVisible = dxfLay.Checked
            Next
        End If

        ViewDxf.UpdateData(RefDxf, True)

        lblWait.Visibility = Visibility.Hidden

    End Sub

    ''' <summary>
    ''' edit a selected .xnav file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>e.source is of type System.Windows.Controls.MenuItem</remarks>
    Private Sub xnavEditItem_Click(sender As Object, e As RoutedEventArgs)
        ' Only shows the selected name.
        MessageBox.Show(CType(e.Source, MenuItem).DataContext.ToString)
    End Sub

    ''' <summary>
    ''' delete a selected *.xnav file and refresh list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>e.source is of type System.Windows.Controls.MenuItem</remarks>
    Private Sub xnavDeleteItem_Click(sender As Object, e As RoutedEventArgs)
        Dim SafeHandle As New FileFunctions.SafeNativeMethods()
        ' The context menu's DataContext is bound to the list's SelectedItem, so it carries the
        ' selected file name.
        Dim RefMenuItem As System.Windows.Controls.MenuItem = e.Source

        ' List items are names without extension; the extension is added below.
        Dim FileName As String = RefMenuItem.DataContext.ToString

        ' No is the default button, so pressing Enter does not delete.
        If MessageBox.Show("Are you sure to delete this track file?" & vbCrLf & FileName, "Delete track", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then Exit Sub
        ' Any nonzero result from Recycle leaves the list and the plan unchanged.
        If SafeHandle.Recycle(System.IO.Path.Combine(RefProj.TrackFolder, FileName & ".xnav")) <> 0 Then
            Exit Sub
        Else
            ' A fresh plan view reads the list and draws the plan from the project's files again.
            RefWindow.PageReturnEvent(PageResults.NewFiles)
        End If

    End Sub

    ''' <summary>
    ''' opens a selected .xrte file inside the route editor
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>e.source is of type System.Windows.Controls.MenuItem</remarks>
    Private Sub xrteEditItem_Click(sender As Object, e As RoutedEventArgs)
        Dim RefMenuItem As System.Windows.Controls.MenuItem = e.Source

        ' The route path is the route folder plus the listed name plus ".xrte".
        Dim PageNew As New PageRouteEdit(RefWindow, System.IO.Path.Combine(RefProj.RouteFolder, RefMenuItem.DataContext.ToString & ".xrte"))
        RefWindow.ViewFrame.Navigate(PageNew)
    End Sub

    ''' <summary>
    ''' delete a selected *.xrte file and refresh list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>e.source is of type System.Windows.Controls.MenuItem</remarks>
    Private Sub xrteDeleteItem_Click(sender As Object, e As RoutedEventArgs)
        Dim SafeHandle As New FileFunctions.SafeNativeMethods()
        Dim RefMenuItem As System.Windows.Controls.MenuItem = e.Source

        Dim FileName As String = RefMenuItem.DataContext.ToString

        If MessageBox.Show("Are you sure to delete this route file?" & vbCrLf & FileName, "Delete route", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then Exit Sub
        If SafeHandle.Recycle(System.IO.Path.Combine(RefProj.RouteFolder, FileName & ".xrte")) <> 0 Then
            Exit Sub
        Else
            RefWindow.PageReturnEvent(PageResults.NewFiles)
        End If
    End Sub

    ''' <summary>
    ''' edit a selected .xdtm file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>e.source is of type System.Windows.Controls.MenuItem</remarks>
    Private Sub xdtmEditItem_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show(CType(e.Source, MenuItem).DataContext.ToString)
    End Sub

    ''' <summary>
    ''' delete a selected *.xdtm file and refresh list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>e.source is of type System.Windows.Controls.MenuItem</remarks>
    Private Sub xdtmDeleteItem_Click(sender As Object, e As RoutedEventArgs)
        Dim SafeHandle As New FileFunctions.SafeNativeMethods()
        Dim RefMenuItem As System.Windows.Controls.MenuItem = e.Source

        Dim FileName As String = RefMenuItem.DataContext.ToString

        If MessageBox.Show("Are you sure to delete this terrain file?" & vbCrLf & FileName, "Delete terrain", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then Exit Sub
        If SafeHandle.Recycle(System.IO.Path.Combine(RefProj.DtmFolder, FileName & ".xdtm")) <> 0 Then
            Exit Sub
        Else
            ' The plan is not redrawn because terrain files are not part of the export arguments.
            lbXdtm.ItemsSource = FileFunctions.GetXdtmNames(RefProj)
        End If

    End Sub

    ''' <summary>
    ''' populate a collection of most important colors used in MultiCad
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PopulateBgColors()
        ' Loaded selects index 0 of these keys; Add throws on a duplicate name, so each name may
        ' appear once.
        BgColors.Add("White", Colors.White)
        BgColors.Add("Black", Colors.Black)
        BgColors.Add("Blue", Colors.Blue)
        BgColors.Add("Cyan", Colors.Cyan)
        BgColors.Add("Dark Blue", Colors.DarkBlue)
        BgColors.Add("Dark Cyan", Colors.DarkCyan)
        BgColors.Add("Dark Green", Colors.DarkGreen)
        BgColors.Add("Green", Colors.Green)
        BgColors.Add("Light Blue", Colors.LightBlue)
        BgColors.Add("Light Cyan", Colors.LightCyan)
        BgColors.Add("Light Green", Colors.LightGreen)
    End Sub

    Private Sub btnProfileView_Click(sender As Object, e As RoutedEventArgs) Handles btnProfileView.Click
        ' Needs RefWindow, which only the window constructor sets.
        RefWindow.PageReturnEvent(PageResults.GraphView)

    End Sub

End Class

' Lets the user choose which project tracks and which fields go into a CSV export, then writes the
' file. The constructor that takes the main window fills Tracks with one checked entry per track
' name from the active project. The Loaded handler seeds SelectedFields with five default columns
' and binds the page to itself. The field buttons append columns, and the delete and move buttons
' edit that same collection in place, so the bound list box follows. On export, the checked tracks
' and the ordered field list become arguments for FilesToCsv, whose text result is written to the
' chosen file.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Forms
Imports NavManagerCommons
''' <summary>
''' Interaction logic for PageExportCsv.xaml
''' </summary>
Public Class PageExportCsv
    ''' <summary>
    ''' Supplies the track names in the constructor and the track folder used to build each file
    ''' path on export.
    ''' </summary>
    Private RefProj As NavProject
    ''' <summary>
    ''' Receives the ExportDone result when the user leaves the page.
    ''' </summary>
    Private RefWindow As MainWindow

    ''' <summary>
    ''' The default in the metadata is Nothing, and each constructor assigns a new collection, so
    ''' every page instance binds to its own list rather than a shared default.
    ''' </summary>
    Public Shared ReadOnly TracksProperty As DependencyProperty =
        DependencyProperty.Register(
            "Tracks",
            GetType(ObservableCollection(Of CheckBoxItem)),
            GetType(PageExportCsv),
            New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Holds the ordered columns of the export; the list box order here is the column order written
    ''' to the CSV.
    ''' </summary>
    Public Shared ReadOnly SelectedFieldsProperty As DependencyProperty =
        DependencyProperty.Register(
            "SelectedFields",
            GetType(ObservableCollection(Of ucFieldListItem)),
            GetType(PageExportCsv),
            New PropertyMetadata(Nothing))


    Public Property Tracks As ObservableCollection(Of CheckBoxItem)
        Get
            Return DirectCast(GetValue(TracksProperty), ObservableCollection(Of CheckBoxItem))
        End Get
        Set(value As ObservableCollection(Of CheckBoxItem))
            SetValue(TracksProperty, value)
        End Set
    End Property
    Public Property SelectedFields As ObservableCollection(Of ucFieldListItem)
        Get
            Return DirectCast(GetValue(SelectedFieldsProperty), ObservableCollection(Of ucFieldListItem))
        End Get
        Set(value As ObservableCollection(Of ucFieldListItem))
            SetValue(SelectedFieldsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Creates empty collections only; no tracks are listed and no project or window is referenced.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Tracks = New ObservableCollection(Of CheckBoxItem)
        SelectedFields = New ObservableCollection(Of ucFieldListItem)

    End Sub
    Public Sub New(BaseWindow As MainWindow)

        ' This call is required by the designer.
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
        Tracks = New ObservableCollection(Of CheckBoxItem)
        SelectedFields = New ObservableCollection(Of ucFieldListItem)

        ' Every track starts ticked, so exporting without changes includes all of the project's
        ' tracks.
        For Each Name As String In FileFunctions.GetXnavNames(RefProj)
            Dim NewName As New CheckBoxItem
            NewName.Checked = True
            NewName.Name = Name
            Tracks.Add(NewName)
        Next

        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' The five default columns are added in this order, so a fresh page exports event number, X,
    ''' Y, KP and track name, left to right.
    ''' </summary>
    Private Sub PageExportCsv_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim EventNumber As New ucFieldListItem
        Dim PosX As New ucFieldListItem
        Dim PosY As New ucFieldListItem
        Dim KP As New ucFieldListItem
        Dim TrackName As New ucFieldListItem
        EventNumber.ValueField = FilesToCsv.AvailableValues.EventNumber
        PosX.ValueField = FilesToCsv.AvailableValues.PosX
        PosY.ValueField = FilesToCsv.AvailableValues.PosY
        KP.ValueField = FilesToCsv.AvailableValues.Kp
        TrackName.ValueField = FilesToCsv.AvailableValues.TrackName

        SelectedFields.Add(EventNumber)
        SelectedFields.Add(PosX)
        SelectedFields.Add(PosY)
        SelectedFields.Add(KP)
        SelectedFields.Add(TrackName)
        ' Index 0 selects the first delimiter entry, so cbxDelimiter.Text is already set when
        ' Export reads it.
        cbxDelimiter.SelectedIndex = 0
        ' Binding to the page itself lets the XAML reach the Tracks and SelectedFields properties
        ' by name.
        Me.DataContext = Me
        EnableAll()
    End Sub
    ''' <summary>
    ''' The handler does nothing but report ExportDone to the main window.
    ''' </summary>
    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        RefWindow.PageReturnEvent(PageResults.ExportDone)
    End Sub
    ''' <summary>
    ''' Each field button appends a new item to the end of the list, and nothing checks for repeats,
    ''' so the same value can appear as several columns, each with its own format settings.
    ''' </summary>
    Private Sub btnTrackName_Click(sender As Object, e As RoutedEventArgs) Handles btnTrackName.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.TrackName
        SelectedFields.Add(NewColumn)
    End Sub
    Private Sub btnTime_Click(sender As Object, e As RoutedEventArgs) Handles btnTime.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.Time
        SelectedFields.Add(NewColumn)
    End Sub
    Private Sub btnEventNumber_Click(sender As Object, e As RoutedEventArgs) Handles btnEventNumber.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.EventNumber
        SelectedFields.Add(NewColumn)
    End Sub

    Private Sub btnPositionX_Click(sender As Object, e As RoutedEventArgs) Handles btnPositionX.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.PosX

        SelectedFields.Add(NewColumn)
    End Sub
    Private Sub btnPositionY_Click(sender As Object, e As RoutedEventArgs) Handles btnPositionY.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.PosY

        SelectedFields.Add(NewColumn)
    End Sub
    Private Sub btnPositionZ_Click(sender As Object, e As RoutedEventArgs) Handles btnPositionZ.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.PosZ
        SelectedFields.Add(NewColumn)
    End Sub

    Private Sub btnMetricKP_Click(sender As Object, e As RoutedEventArgs) Handles btnMetricKP.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.Kp
        SelectedFields.Add(NewColumn)
    End Sub

    Private Sub btnDCC_Click(sender As Object, e As RoutedEventArgs) Handles btnDCC.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.Dcc
        SelectedFields.Add(NewColumn)
    End Sub

    Private Sub btnHeading_Click(sender As Object, e As RoutedEventArgs) Handles btnHeading.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.Heading

        SelectedFields.Add(NewColumn)
    End Sub

    Private Sub btnFishOffset_Click(sender As Object, e As RoutedEventArgs) Handles btnFishOffset.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.FishOffset

        SelectedFields.Add(NewColumn)
    End Sub

    Private Sub btnFishLayback_Click(sender As Object, e As RoutedEventArgs) Handles btnFishLayback.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.FishLayback
        SelectedFields.Add(NewColumn)
    End Sub

    Private Sub btnFishHeight_Click(sender As Object, e As RoutedEventArgs) Handles btnFishHeight.Click
        Dim NewColumn As New ucFieldListItem
        NewColumn.ValueField = FilesToCsv.AvailableValues.FishHeight
        SelectedFields.Add(NewColumn)
    End Sub

    ''' <summary>
    ''' Only selected entries are removed; with nothing selected, the click does nothing.
    ''' </summary>
    Private Sub btnDeleteItem_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteItem.Click
        'Make sure at least one item is selected
        If lbxSelectedFields.SelectedItems.Count > 0 Then
            ' The selection is copied first because removing items from SelectedFields changes
            ' lbxSelectedFields.SelectedItems, which must not change while the loop reads it.
            Dim ListToDelete As New ObservableCollection(Of ucFieldListItem)
            Dim NewList As ObservableCollection(Of ucFieldListItem) = SelectedFields
            For Each item In lbxSelectedFields.SelectedItems
                ListToDelete.Add(DirectCast(item, ucFieldListItem))
            Next
            For Each item In ListToDelete
                NewList.Remove(item)
            Next
            ' NewList is the same instance as SelectedFields, so the removals already reached the
            ' list box through the collection's change notifications.
            SelectedFields = NewList
        End If
    End Sub

    Private Sub btnMoveUpItem_Click(sender As Object, e As RoutedEventArgs) Handles btnMoveUpItem.Click
        If lbxSelectedFields.SelectedItems.Count > 0 Then
            Dim UpdatedList As ObservableCollection(Of ucFieldListItem) = SelectedFields
            ' SelectedIndex is the first selected entry, so with several entries selected only
            ' that one moves.
            Dim SelIndex As Integer = lbxSelectedFields.SelectedIndex
            ' Index 0 is already at the top, so nothing happens. For example, in [A, B, C] with
            ' index 2 selected, B and C swap to give [A, C, B] and the selection follows to index
            ' 1.
            If SelIndex > 0 Then
                Dim ItemMover As ucFieldListItem = SelectedFields(SelIndex - 1)
                UpdatedList(SelIndex - 1) = SelectedFields(SelIndex)
                UpdatedList(SelIndex) = ItemMover
                SelectedFields = UpdatedList
                ' The selection follows the moved item, so repeated clicks keep moving the same
                ' field upward.
                lbxSelectedFields.SelectedIndex = SelIndex - 1
            End If
        End If
    End Sub

    Private Sub btnMoveDownItem_Click(sender As Object, e As RoutedEventArgs) Handles btnMoveDownItem.Click
        If lbxSelectedFields.SelectedItems.Count > 0 Then
            Dim UpdatedList As ObservableCollection(Of ucFieldListItem) = SelectedFields
            Dim SelIndex As Integer = lbxSelectedFields.SelectedIndex
            ' The last index cannot move down. With five fields, index 4 fails the test 4 < 4 and
            ' the list stays as it is.
            If SelIndex < SelectedFields.Count - 1 Then
                Dim ItemMover As ucFieldListItem = SelectedFields(SelIndex + 1)
                UpdatedList(SelIndex + 1) = SelectedFields(SelIndex)
                UpdatedList(SelIndex) = ItemMover
                SelectedFields = UpdatedList
                lbxSelectedFields.SelectedIndex = SelIndex + 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Locks every input that could change the export settings or start another export, and shows
    ''' the progress bar while the work runs.
    ''' </summary>
    Private Sub DisableAll()
        btnTrackName.IsEnabled = False
        btnTime.IsEnabled = False
        btnEventNumber.IsEnabled = False
        btnPositionX.IsEnabled = False
        btnPositionY.IsEnabled = False
        btnPositionZ.IsEnabled = False
        btnMetricKP.IsEnabled = False
        btnDCC.IsEnabled = False
        btnHeading.IsEnabled = False
        btnFishOffset.IsEnabled = False
        btnFishLayback.IsEnabled = False
        btnFishHeight.IsEnabled = False
        btnDeleteItem.IsEnabled = False
        btnMoveDownItem.IsEnabled = False
        btnMoveUpItem.IsEnabled = False
        lbxSelectedFields.IsEnabled = False
        lbXnav.IsEnabled = False
        cbxDelimiter.IsEnabled = False
        btnDone.IsEnabled = False
        btnExport.IsEnabled = False
        pgbExport.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' Undoes DisableAll in full and collapses the progress bar so it takes no layout space.
    ''' </summary>
    Private Sub EnableAll()
        btnTrackName.IsEnabled = True
        btnTime.IsEnabled = True
        btnEventNumber.IsEnabled = True
        btnPositionX.IsEnabled = True
        btnPositionY.IsEnabled = True
        btnPositionZ.IsEnabled = True
        btnMetricKP.IsEnabled = True
        btnDCC.IsEnabled = True
        btnHeading.IsEnabled = True
        btnFishOffset.IsEnabled = True
        btnFishLayback.IsEnabled = True
        btnFishHeight.IsEnabled = True
        btnDeleteItem.IsEnabled = True
        btnMoveDownItem.IsEnabled = True
        btnMoveUpItem.IsEnabled = True
        lbxSelectedFields.IsEnabled = True
        lbXnav.IsEnabled = True
        cbxDelimiter.IsEnabled = True
        btnDone.IsEnabled = True
        btnExport.IsEnabled = True
        pgbExport.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Controls are disabled before the first Await so the field list, track ticks and Export
    ''' cannot change or start a second export while the output is built; EnableAll runs only once
    ''' the file is written or the export has failed.
    ''' </summary>
    Private Async Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
        ' The Windows Forms dialog is used, so its result is compared with DialogResult.OK rather
        ' than a nullable Boolean.
        Dim FileDiag As New SaveFileDialog
        With FileDiag
            Dim filter As String = "CSV files (*.csv)|*.csv"
            .CheckPathExists = True
            .DereferenceLinks = True
            .Filter = filter
            .FilterIndex = 1
            .RestoreDirectory = False
            .Title = "Select the file..."
            ' The dialog opens in the shared public documents folder, and RestoreDirectory = False
            ' leaves the process's current directory wherever the user browsed.
            .InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
            If .ShowDialog = DialogResult.OK Then
                ' Cancelling the dialog skips this block entirely, so the controls are never
                ' disabled.
                DisableAll()
                Dim csvFileName As String = .FileName
                Dim Exporter As New FilesToCsv
                Dim ExportArgs As New FilesToCsv.ExportArguments

                Try
                    ' CChar keeps only the first character of the delimiter text, so a separator
                    ' is always a single character.
                    ExportArgs.FieldSeparator = CChar(cbxDelimiter.Text)
                    ExportArgs.AddHeaderLine = True
                    ExportArgs.TrackFiles = New List(Of System.Xml.Linq.XDocument)
                    ' The loop reads the track list box's items and keeps only ticked entries, so
                    ' unticked tracks are never opened. Each path is the project's track folder
                    ' plus the name and the .xnav extension.
                    For Each track In lbXnav.Items
                        Dim value = DirectCast(track, CheckBoxItem)
                        If value.Checked Then
                            ExportArgs.TrackFiles.Add(FileFunctions.GetXDocumentFromFileName(RefProj.TrackFolder + "\" +
                                                      value.Name + ".xnav"))
                        End If
                    Next
                    ExportArgs.Fields = New List(Of FilesToCsv.FormattedField)
                    ' The loop reads the items in their displayed order, so the moves made with
                    ' the up and down buttons set the column order in the output.
                    For Each formatField In lbxSelectedFields.Items
                        Dim ConvertedField As New FilesToCsv.FormattedField
                        Dim value = DirectCast(formatField, ucFieldListItem)
                        ConvertedField.FormatString = value.FormatString
                        ConvertedField.IsMetric = value.IsMetric
                        ConvertedField.Value = value.ValueField
                        ExportArgs.Fields.Add(ConvertedField)
                    Next
                    ' The whole CSV is built as one text value before the file is opened, so a
                    ' failure while building it leaves any existing file untouched.
                    Dim CsvOutput = Await Exporter.GetCsvDocumentsAsync(ExportArgs)
                    ' Passing False for append overwrites an existing file of the same name.
                    ' Encoding.UTF8 also writes a byte order mark at the start of the file.
                    Dim csvSW As New StreamWriter(csvFileName, False, Encoding.UTF8)
                    Using (csvSW)
                        Await csvSW.WriteAsync(CsvOutput)
                    End Using
                Catch ex As Exception
                    ' A track that cannot be read or a target file that is locked ends the export;
                    ' the controls come back either way.
                    System.Windows.MessageBox.Show("CSV export failed: " & ex.Message)
                End Try
                ' This runs after both a successful write and a handled failure, because the Catch
                ' shows the message and does not rethrow.
                EnableAll()
            End If
        End With
    End Sub
End Class

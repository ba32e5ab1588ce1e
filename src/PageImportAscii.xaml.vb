' Sorts the chosen files by extension into five groups (CSV, TXT, P1/90, CNV, LOG), collects
' import settings for each group and then imports every file into tracks saved as .xnav files in
' the project's track folder. CSV and TXT mappings are chosen by the user on a grid preview of the
' group's first file, P1/90 needs only a year, and CNV and LOG get fixed settings in code.
' Switching panels always runs GetUI to store the shown controls into the active group's
' ParseSettings and then UpdateUI to load the next group's values, because CSV and TXT share one
' set of controls. Apply sends the user to the first group that is not yet set, or starts GotoWork
' once all five are. GetSampleString refills the shared sampleStrings list, so it must run before
' the preview or SetCnvSettings reads that list.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports ValrelioStringFormats
Imports NavManagerCommons

Public Class PageImportAscii
    ''' <summary>
    ''' Backs the file list of the work panel; the page sets itself as its DataContext on load so
    ''' the XAML can bind to it, and it holds one entry per imported file.
    ''' </summary>
    Public Shared ReadOnly WorkProgressProperty As DependencyProperty =
            DependencyProperty.Register("WorkProgress", GetType(ObservableCollection(Of WorkListItem)), GetType(PageImportAscii), New PropertyMetadata(Nothing))
    Public Property WorkProgress As ObservableCollection(Of WorkListItem)
        Get
            Return CType(GetValue(WorkProgressProperty), ObservableCollection(Of WorkListItem))
        End Get
        Set(value As ObservableCollection(Of WorkListItem))
            SetValue(WorkProgressProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Supplies TrackFolder, the target folder of every saved track.
    ''' </summary>
    Dim RefProj As NavProject        'reference to project for initial state and for applied changes
    Dim RefStyle As PlotStyle       'reference for updating track style
    Dim InvCult As CultureInfo = CultureInfo.InvariantCulture
    Dim AnyNumb As NumberStyles = NumberStyles.Any
    Dim IsLoading As Boolean

    Dim RefWindow As MainWindow        'reference to calling parent for return
    ''' <summary>
    ''' Decides which group's ParseSettings GetUI writes and UpdateUI shows, and which grid is
    ''' visible.
    ''' </summary>
    Private ActivePage As PanelActive

    ''' <summary>
    ''' A flag is True when its group is ready to import or has no files; Apply needs all five True,
    ''' and UpdateUI picks each group's Ok/Set/No marker from it.
    ''' </summary>
    Private IsCsvSetted As Boolean
    Private IsTxtSetted As Boolean
    Private Is190Setted As Boolean
    Private IsCnvSetted As Boolean
    Private IsLogSetted As Boolean
    ''' <summary>
    ''' Lines of whichever file GetSampleString read last, at most 100, so its content changes with
    ''' every sample read.
    ''' </summary>
    Dim sampleStrings As List(Of String)
    Private FileCsv As List(Of String)
    Private FileTxt As List(Of String)
    Private FileLog As List(Of String)
    Private FileCnv As List(Of String)
    Private File190 As List(Of String)
    ''' <summary>
    ''' One settings object per group; column fields hold combo indices where 0 means None and n
    ''' means Column n, the scheme the preview lists use.
    ''' </summary>
    Private FieldCsv As ParseSettings
    Private FieldTxt As ParseSettings
    Private FieldCnv As ParseSettings
    Private FieldLog As ParseSettings
    ''' <summary>
    ''' Year handed to the P1/90 import instead of a ParseSettings object.
    ''' </summary>
    Private YearP190 As Integer


    ''' <summary>
    ''' Lists and settings are created before SetFileGroups, which swaps in its own lists and may
    ''' already fill FieldCnv and FieldLog, so those objects must exist by then.
    ''' </summary>
    Public Sub New(BaseWindow As MainWindow, Files As List(Of String))
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
        FileCsv = New List(Of String)
        FileTxt = New List(Of String)
        FileLog = New List(Of String)
        FileCnv = New List(Of String)
        File190 = New List(Of String)
        FieldCsv = New ParseSettings
        FieldTxt = New ParseSettings
        FieldCnv = New ParseSettings
        FieldLog = New ParseSettings
        ' The current year is the default until the user edits it on the P1/90 panel.
        YearP190 = Date.Now.Year
        WorkProgress = New ObservableCollection(Of WorkListItem)
        SetFileGroups(Files)

    End Sub

    ''' <summary>
    ''' Picks the first panel in the order CSV, TXT, P1/90, then CNV if it has files, else LOG.
    ''' </summary>
    Private Sub PageImportAscii_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        IsLoading = True
        ActivePage = PanelActive.Csv
        ' CNV and LOG settings are prepared before the CSV or TXT sample is read, because
        ' SetCnvSettings reads sampleStrings and the preview must see the lines of the file it
        ' shows.
        If FileCnv.Count > 0 Then
            GetSampleString(FileCnv.First)
            SetCnvSettings()
        End If
        If FileLog.Count > 0 Then
            GetSampleString(FileLog.First)
            SetLogSettings()
        End If

        If FileCsv.Count > 0 Then
            ActivePage = PanelActive.Csv
            ' UpdateUI runs first so the header and delimiter lists hold FieldCsv's values, which
            ' the preview then reads.
            UpdateUI()
            'init sample of GUI
            tbxInput.Text = GetSampleString(FileCsv.First)
            ' Only CSV gets a grid preview at load; the TXT box shows raw text until its section
            ' button runs the preview.
            btnPreview_Click()
        ElseIf FileTxt.Count > 0 Then
            ActivePage = PanelActive.Txt
            UpdateUI()
            'init sample of GUI
            tbxInput.Text = GetSampleString(FileTxt.First)
        ElseIf File190.Count > 0 Then
            ActivePage = PanelActive.P190
            UpdateUI()

        Else
            ' Reached when no CSV, TXT or P1/90 files exist; with no files at all the LOG panel is
            ' shown.
            ActivePage = If(FileCnv.Count > 0, PanelActive.Cnv, PanelActive.Log)
            UpdateUI()
        End If
        ' The work list is filled now so the files are visible early; Done stays off until
        ' GotoWork ends.
        PopulateWorkList()
        WorkListBox.ItemsSource = WorkProgress
        Me.DataContext = Me
        btnDone.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Splits the sample lines with the chosen delimiter as the import does (a run of spaces is one
    ''' delimiter), shows them in the grid and rebuilds every column mapping list.
    ''' </summary>
    Private Sub btnPreview_Click() Handles btnPreview.Click
        Dim SampleBuffer() As String
        Dim PreviewDelimeter As Char
        Dim HeaderIndex As Integer
        Dim HeaderOffset As Integer
        Dim ColumnCountMax As Integer = 0
        Dim RowCountMax As Integer

        ' The header index must point at an existing sample line; otherwise the grid and all
        ' mapping lists are left as they were.
        If cbxHeader.SelectedIndex < sampleStrings.Count Then
            PreviewDelimeter = FieldCsv.GetDelimiterChar(cbxDelimiter.SelectedIndex)
            ' With the space delimiter empty parts are dropped, so "1   2 3" gives three fields;
            ' with other delimiters empty fields stay, so "1,,3" also gives three.
            Dim SplitOptions As StringSplitOptions = If(PreviewDelimeter = " "c, StringSplitOptions.RemoveEmptyEntries, StringSplitOptions.None)
            HeaderIndex = cbxHeader.SelectedIndex
            ' The header row itself becomes the first preview row, so the user sees column titles
            ' above the data.
            HeaderOffset = cbxHeader.SelectedIndex

            'get the value ranges from actualy reading part of input
            For j As Integer = HeaderOffset To sampleStrings.Count - 1
                SampleBuffer = sampleStrings(j).Split(PreviewDelimeter, SplitOptions)
                ColumnCountMax = If(SampleBuffer.Count > ColumnCountMax, SampleBuffer.Count, ColumnCountMax)

            Next
            'prepare preview array, start counting from header onwards
            RowCountMax = sampleStrings.Count - cbxHeader.SelectedIndex - 1
            Dim PreviewArray(RowCountMax, ColumnCountMax - 1) As String
            'Fill the array
            For i As Integer = 0 To RowCountMax
                SampleBuffer = sampleStrings(i + HeaderIndex).Split(PreviewDelimeter, SplitOptions)
                For j As Integer = 0 To ColumnCountMax - 1
                    If j < SampleBuffer.Count Then
                        PreviewArray(i, j) = SampleBuffer(j)
                    Else
                        ' Shorter lines are padded with a single space so every grid cell holds a
                        ' value.
                        PreviewArray(i, j) = " "
                    End If
                Next
            Next

            'bind data to grid:
            dataPreview.Columns.Clear()
            Dim dataTable = New DataTable()

            'Clear lists
            cbxEast.Items.Clear()
            cbxNorth.Items.Clear()
            cbxElevation.Items.Clear()
            cbxName.Items.Clear()
            cbxTime1.Items.Clear()
            cbxTime2.Items.Clear()
            cbxEvent.Items.Clear()
            cbxKP.Items.Clear()
            cbxDcc.Items.Clear()
            cbxHeading.Items.Clear()
            cbxLayback.Items.Clear()
            cbxOffset.Items.Clear()
            cbxHeight.Items.Clear()

            'fill all with none
            cbxEast.Items.Add("None")
            cbxNorth.Items.Add("None")
            cbxElevation.Items.Add("None")
            cbxName.Items.Add("None")
            cbxTime1.Items.Add("None")
            cbxTime2.Items.Add("None")
            cbxEvent.Items.Add("None")
            cbxKP.Items.Add("None")
            cbxDcc.Items.Add("None")
            cbxHeading.Items.Add("None")
            cbxLayback.Items.Add("None")
            cbxOffset.Items.Add("None")
            cbxHeight.Items.Add("None")


            ' Every mapping drops back to None here, so a caller that wants the stored mapping
            ' shown again must call UpdateUI afterwards.
            cbxEast.SelectedIndex = 0
            cbxNorth.SelectedIndex = 0
            cbxElevation.SelectedIndex = 0
            cbxName.SelectedIndex = 0
            cbxTime1.SelectedIndex = 0
            cbxTime2.SelectedIndex = 0
            cbxEvent.SelectedIndex = 0
            cbxKP.SelectedIndex = 0
            cbxDcc.SelectedIndex = 0
            cbxHeading.SelectedIndex = 0
            cbxLayback.SelectedIndex = 0
            cbxOffset.SelectedIndex = 0
            cbxHeight.SelectedIndex = 0

            'Add columns to listboxes and grid
            For j As Integer = 1 To ColumnCountMax
                ' Grid columns get the same names as the list entries, so the user can match them
                ' by eye.
                dataTable.Columns.Add(New DataColumn("Column " & j, GetType(String)))
                cbxEast.Items.Add("Column " & j)
                cbxNorth.Items.Add("Column " & j)
                cbxElevation.Items.Add("Column " & j)
                cbxName.Items.Add("Column " & j)
                cbxTime1.Items.Add("Column " & j)
                cbxTime2.Items.Add("Column " & j)
                cbxEvent.Items.Add("Column " & j)
                cbxKP.Items.Add("Column " & j)
                cbxDcc.Items.Add("Column " & j)
                cbxHeading.Items.Add("Column " & j)
                cbxLayback.Items.Add("Column " & j)
                cbxOffset.Items.Add("Column " & j)
                cbxHeight.Items.Add("Column " & j)
            Next

            For i As Integer = 0 To RowCountMax
                Dim dataRow As DataRow = dataTable.NewRow()
                For k As Integer = 0 To ColumnCountMax - 1
                    dataRow(k) = PreviewArray(i, k)
                Next
                dataTable.Rows.Add(dataRow)
            Next

            ' The grid rows are read back as DataRowView items by cbxTime_SelectionChanged.
            Dim dataView As New DataView(dataTable)
            dataPreview.ItemsSource = dataView
            ' Makes the rows now, so the time column handler finds row one when a panel switch
            ' restores the mapping right after.
            dataPreview.UpdateLayout()
        End If

    End Sub

    ''' <summary>
    ''' Writes page state to the screen: each group's section button style and marker, then the
    ''' active panel and its stored values.
    ''' </summary>
    Private Sub UpdateUI()
        'update active/inactive lists
        btnCsvFiles.SetResourceReference(Button.StyleProperty, If(FileCsv.Count > 0, "SettingSectionButtons", "SettingSectionDisableButtons"))
        btnTxtFiles.SetResourceReference(Button.StyleProperty, If(FileTxt.Count > 0, "SettingSectionButtons", "SettingSectionDisableButtons"))
        btnP190Files.SetResourceReference(Button.StyleProperty, If(File190.Count > 0, "SettingSectionButtons", "SettingSectionDisableButtons"))
        btnCnvFiles.SetResourceReference(Button.StyleProperty, If(FileCnv.Count > 0, "SettingSectionButtons", "SettingSectionDisableButtons"))
        btnLogFiles.SetResourceReference(Button.StyleProperty, If(FileLog.Count > 0, "SettingSectionButtons", "SettingSectionDisableButtons"))

        'update settings
        If FileCsv.Count > 0 Then
            If IsCsvSetted Then
                btnCsvFilesOk.Visibility = Visibility.Visible
                btnCsvFilesNo.Visibility = Visibility.Hidden
                btnCsvFilesSet.Visibility = Visibility.Hidden
            Else
                btnCsvFilesOk.Visibility = Visibility.Hidden
                btnCsvFilesNo.Visibility = Visibility.Hidden
                btnCsvFilesSet.Visibility = Visibility.Visible
            End If
        Else
            btnCsvFilesOk.Visibility = Visibility.Hidden
            btnCsvFilesNo.Visibility = Visibility.Visible
            btnCsvFilesSet.Visibility = Visibility.Hidden
        End If

        If FileTxt.Count > 0 Then
            If IsTxtSetted Then
                btnTxtFilesOk.Visibility = Visibility.Visible
                btnTxtFilesNo.Visibility = Visibility.Hidden
                btnTxtFilesSet.Visibility = Visibility.Hidden
            Else
                btnTxtFilesOk.Visibility = Visibility.Hidden
                btnTxtFilesNo.Visibility = Visibility.Hidden
                btnTxtFilesSet.Visibility = Visibility.Visible
            End If
        Else
            btnTxtFilesOk.Visibility = Visibility.Hidden
            btnTxtFilesNo.Visibility = Visibility.Visible
            btnTxtFilesSet.Visibility = Visibility.Hidden
        End If

        If File190.Count > 0 Then
            If Is190Setted Then
                btnP190FilesOk.Visibility = Visibility.Visible
                btnP190FilesNo.Visibility = Visibility.Hidden
                btnP190FilesSet.Visibility = Visibility.Hidden
            Else
                btnP190FilesOk.Visibility = Visibility.Hidden
                btnP190FilesNo.Visibility = Visibility.Hidden
                btnP190FilesSet.Visibility = Visibility.Visible
            End If
        Else
            btnP190FilesOk.Visibility = Visibility.Hidden
            btnP190FilesNo.Visibility = Visibility.Visible
            btnP190FilesSet.Visibility = Visibility.Hidden
        End If

        If FileCnv.Count > 0 Then
            If IsCnvSetted Then
                btnCnvFilesOk.Visibility = Visibility.Visible
                btnCnvFilesNo.Visibility = Visibility.Hidden
                btnCnvFilesSet.Visibility = Visibility.Hidden
            Else
                btnCnvFilesOk.Visibility = Visibility.Hidden
                btnCnvFilesNo.Visibility = Visibility.Hidden
                btnCnvFilesSet.Visibility = Visibility.Visible
            End If
        Else
            btnCnvFilesOk.Visibility = Visibility.Hidden
            btnCnvFilesNo.Visibility = Visibility.Visible
            btnCnvFilesSet.Visibility = Visibility.Hidden
        End If

        If FileLog.Count > 0 Then
            If IsLogSetted Then
                btnLogFilesOk.Visibility = Visibility.Visible
                btnLogFilesNo.Visibility = Visibility.Hidden
                btnLogFilesSet.Visibility = Visibility.Hidden
            Else
                btnLogFilesOk.Visibility = Visibility.Hidden
                btnLogFilesNo.Visibility = Visibility.Hidden
                btnLogFilesSet.Visibility = Visibility.Visible
            End If
        Else
            btnLogFilesOk.Visibility = Visibility.Hidden
            btnLogFilesNo.Visibility = Visibility.Visible
            btnLogFilesSet.Visibility = Visibility.Hidden
        End If

        'Select scenario according to the selected Tab
        Select Case ActivePage
            ' The active style set here runs after the enabled or disabled style above, so it wins
            ' for the shown group's button.
            Case PanelActive.Csv
                'both setting grids are enabled for csv and txt
                gridCsvSettings.Visibility = Visibility.Visible
                lblTitleCsv.Visibility = Visibility.Visible
                lblTitleTxt.Visibility = Visibility.Hidden
                grdP190.Visibility = Visibility.Hidden
                grdOther.Visibility = Visibility.Hidden
                grdWork.Visibility = Visibility.Hidden

                'Visual effect of selection is taken care automatically by the style
                btnCsvFiles.SetResourceReference(Button.StyleProperty, "SettingSectionActiveButtons")

                'set Measures
                cbxHeader.SelectedIndex = FieldCsv.HeaderLines
                ' The delimiter is kept as a character and turned into a list position here; GetUI
                ' turns it back with GetDelimiterChar.
                cbxDelimiter.SelectedIndex = FieldCsv.GetDelimiterIndex(FieldCsv.FieldDelimiter)
                cbxEast.SelectedIndex = FieldCsv.FieldX
                cbxNorth.SelectedIndex = FieldCsv.FieldY
                cbxElevation.SelectedIndex = FieldCsv.FieldZ

                tgbInvertElevation.IsOn = FieldCsv.InvertZ
                cbxName.SelectedIndex = FieldCsv.FieldName
                cbxTime1.SelectedIndex = FieldCsv.FieldTime1
                cbxTime2.SelectedIndex = FieldCsv.FieldTime2
                tbxFormatString.Text = FieldCsv.TimeFormat
                cbxEvent.SelectedIndex = FieldCsv.FieldEvent
                cbxKP.SelectedIndex = FieldCsv.FieldKP
                tgbKpMetric.IsOn = FieldCsv.IsKpMetric
                cbxDcc.SelectedIndex = FieldCsv.FieldDCC
                cbxHeading.SelectedIndex = FieldCsv.FieldHeading

                cbxLayback.SelectedIndex = FieldCsv.FieldFishLayback
                cbxOffset.SelectedIndex = FieldCsv.FieldFishOffset
                cbxHeight.SelectedIndex = FieldCsv.FieldFishHeight
            Case PanelActive.Txt
                'both setting grids are enabled for csv and txt
                gridCsvSettings.Visibility = Visibility.Visible
                lblTitleCsv.Visibility = Visibility.Hidden
                lblTitleTxt.Visibility = Visibility.Visible
                grdP190.Visibility = Visibility.Hidden
                grdOther.Visibility = Visibility.Hidden
                grdWork.Visibility = Visibility.Hidden

                'Visual effect of selection is taken care automatically by the style
                btnTxtFiles.SetResourceReference(Button.StyleProperty, "SettingSectionActiveButtons")

                'set Measures
                cbxHeader.SelectedIndex = FieldTxt.HeaderLines
                cbxDelimiter.SelectedIndex = FieldTxt.GetDelimiterIndex(FieldTxt.FieldDelimiter)
                cbxEast.SelectedIndex = FieldTxt.FieldX
                cbxNorth.SelectedIndex = FieldTxt.FieldY
                cbxElevation.SelectedIndex = FieldTxt.FieldZ
                tgbInvertElevation.IsOn = FieldTxt.InvertZ
                cbxName.SelectedIndex = FieldTxt.FieldName
                cbxTime1.SelectedIndex = FieldTxt.FieldTime1
                cbxTime2.SelectedIndex = FieldTxt.FieldTime2
                tbxFormatString.Text = FieldTxt.TimeFormat
                cbxEvent.SelectedIndex = FieldTxt.FieldEvent
                cbxKP.SelectedIndex = FieldTxt.FieldKP
                tgbKpMetric.IsOn = FieldTxt.IsKpMetric
                cbxDcc.SelectedIndex = FieldTxt.FieldDCC
                cbxHeading.SelectedIndex = FieldTxt.FieldHeading
                cbxLayback.SelectedIndex = FieldTxt.FieldFishLayback
                cbxOffset.SelectedIndex = FieldTxt.FieldFishOffset
                cbxHeight.SelectedIndex = FieldTxt.FieldFishHeight
            ' P1/90 has only the year, shown as invariant text and read back by GetUI.
            Case PanelActive.P190
                'both settings grids are disabled for P190
                gridCsvSettings.Visibility = Visibility.Hidden
                lblTitleCsv.Visibility = Visibility.Hidden
                lblTitleTxt.Visibility = Visibility.Hidden
                grdP190.Visibility = Visibility.Visible
                grdOther.Visibility = Visibility.Hidden
                grdWork.Visibility = Visibility.Hidden

                'Visual effect of selection is taken care automatically by the style
                btnP190Files.SetResourceReference(Button.StyleProperty, "SettingSectionActiveButtons")

                'Set P190
                tbxYear.Text = YearP190.ToString(InvCult)

            ' CNV and LOG share grdOther and offer no editable settings here; their values are
            ' fixed in SetCnvSettings and SetLogSettings.
            Case PanelActive.Cnv
                'both settings grids are disabled for CNV
                gridCsvSettings.Visibility = Visibility.Hidden
                lblTitleCsv.Visibility = Visibility.Hidden
                lblTitleTxt.Visibility = Visibility.Hidden
                grdP190.Visibility = Visibility.Hidden
                grdOther.Visibility = Visibility.Visible
                grdWork.Visibility = Visibility.Hidden

                'Visual effect of selection is taken care automatically by the style
                btnCnvFiles.SetResourceReference(Button.StyleProperty, "SettingSectionActiveButtons")
            Case PanelActive.Log
                'both settings grids are disabled for CNV and LOG
                gridCsvSettings.Visibility = Visibility.Hidden
                lblTitleCsv.Visibility = Visibility.Hidden
                lblTitleTxt.Visibility = Visibility.Hidden
                grdP190.Visibility = Visibility.Hidden
                grdOther.Visibility = Visibility.Visible
                grdWork.Visibility = Visibility.Hidden
                'Visual effect of selection is taken care automatically by the style
                btnLogFiles.SetResourceReference(Button.StyleProperty, "SettingSectionActiveButtons")
            ' Section buttons are disabled once the import panel shows, and nothing on this page
            ' turns them back on, so no settings panel can be reached again.
            Case PanelActive.Work

                'both setting grids are disabled
                gridCsvSettings.Visibility = Visibility.Hidden
                lblTitleCsv.Visibility = Visibility.Hidden
                lblTitleTxt.Visibility = Visibility.Hidden
                grdP190.Visibility = Visibility.Hidden
                grdOther.Visibility = Visibility.Hidden
                grdWork.Visibility = Visibility.Visible

                btnCsvFiles.IsEnabled = False
                btnTxtFiles.IsEnabled = False
                btnP190Files.IsEnabled = False
                btnCnvFiles.IsEnabled = False
                btnLogFiles.IsEnabled = False
        End Select

        IsLoading = False
    End Sub

    ''' <summary>
    ''' Reverse of UpdateUI: stores the shared controls into the active group's settings and
    ''' recomputes its flag; the CNV, LOG and Work panels store nothing.
    ''' </summary>
    Private Sub GetUI()
        'Select scenario according to the selected Tab
        Select Case ActivePage
            Case PanelActive.Csv
                'set all settings 
                FieldCsv.HeaderLines = cbxHeader.SelectedIndex
                FieldCsv.FieldDelimiter = FieldCsv.GetDelimiterChar(cbxDelimiter.SelectedIndex)
                FieldCsv.FieldX = cbxEast.SelectedIndex
                FieldCsv.FieldY = cbxNorth.SelectedIndex
                FieldCsv.FieldZ = cbxElevation.SelectedIndex

                FieldCsv.InvertZ = tgbInvertElevation.IsOn
                FieldCsv.FieldName = cbxName.SelectedIndex
                FieldCsv.FieldTime1 = cbxTime1.SelectedIndex
                FieldCsv.FieldTime2 = cbxTime2.SelectedIndex
                FieldCsv.TimeFormat = tbxFormatString.Text
                FieldCsv.FieldEvent = cbxEvent.SelectedIndex
                FieldCsv.FieldKP = cbxKP.SelectedIndex
                FieldCsv.IsKpMetric = tgbKpMetric.IsOn
                FieldCsv.FieldDCC = cbxDcc.SelectedIndex
                FieldCsv.FieldHeading = cbxHeading.SelectedIndex
                FieldCsv.FieldFishLayback = cbxLayback.SelectedIndex
                FieldCsv.FieldFishOffset = cbxOffset.SelectedIndex
                FieldCsv.FieldFishHeight = cbxHeight.SelectedIndex




                ' CSV counts as set only when both East and North are mapped; the other fields may
                ' stay at None. A group without files, shown by its section button, stays set.
                If FieldCsv.FieldX > 0 Then
                    If FieldCsv.FieldY > 0 Then
                        IsCsvSetted = True
                    Else
                        IsCsvSetted = False
                    End If
                Else
                    IsCsvSetted = False
                End If
                If FileCsv.Count = 0 Then IsCsvSetted = True

            Case PanelActive.Txt
                'set all settings
                FieldTxt.HeaderLines = cbxHeader.SelectedIndex
                FieldTxt.FieldDelimiter = FieldTxt.GetDelimiterChar(cbxDelimiter.SelectedIndex)
                FieldTxt.FieldX = cbxEast.SelectedIndex
                FieldTxt.FieldY = cbxNorth.SelectedIndex
                FieldTxt.FieldZ = cbxElevation.SelectedIndex
                FieldTxt.InvertZ = tgbInvertElevation.IsOn
                FieldTxt.FieldName = cbxName.SelectedIndex
                FieldTxt.FieldTime1 = cbxTime1.SelectedIndex
                FieldTxt.FieldTime2 = cbxTime2.SelectedIndex
                FieldTxt.TimeFormat = tbxFormatString.Text
                FieldTxt.FieldEvent = cbxEvent.SelectedIndex
                FieldTxt.FieldKP = cbxKP.SelectedIndex
                FieldTxt.IsKpMetric = tgbKpMetric.IsOn
                FieldTxt.FieldDCC = cbxDcc.SelectedIndex
                FieldTxt.FieldHeading = cbxHeading.SelectedIndex
                FieldTxt.FieldFishLayback = cbxLayback.SelectedIndex
                FieldTxt.FieldFishOffset = cbxOffset.SelectedIndex
                FieldTxt.FieldFishHeight = cbxHeight.SelectedIndex



                ' Same rule as CSV: East and North must both be mapped.
                If FieldTxt.FieldX > 0 Then
                    If FieldTxt.FieldY > 0 Then
                        IsTxtSetted = True
                    Else
                        IsTxtSetted = False
                    End If
                Else
                    IsTxtSetted = False
                End If
                If FileTxt.Count = 0 Then IsTxtSetted = True

            Case PanelActive.P190
                'set year
                YearP190 = Parsers.IntegerParseOrDefault(tbxYear.Text, InvCult, YearP190)
                Is190Setted = True
        End Select
        ' Redrawing here refreshes the markers with the new flag and reloads the controls from the
        ' values just stored.
        UpdateUI()
    End Sub

    ''' <summary>
    ''' GetUI must run before ActivePage changes; otherwise the edits on screen would be stored into
    ''' the newly chosen group.
    ''' </summary>
    Private Sub btnCsvFiles_Click(sender As Object, e As RoutedEventArgs) Handles btnCsvFiles.Click
        GetUI()
        ActivePage = PanelActive.Csv
        UpdateUI()
        ' The panel shows its own group's first file; the preview resets the mapping, so it is
        ' restored after.
        If FileCsv.Count > 0 Then
            tbxInput.Text = GetSampleString(FileCsv.First)
            btnPreview_Click()
            UpdateUI()
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as the CSV button, using the TXT group's first file and settings.
    ''' </summary>
    Private Sub btnTxtFiles_Click(sender As Object, e As RoutedEventArgs) Handles btnTxtFiles.Click
        GetUI()
        ActivePage = PanelActive.Txt
        UpdateUI()
        If FileTxt.Count > 0 Then
            tbxInput.Text = GetSampleString(FileTxt.First)
            btnPreview_Click()
            UpdateUI()
        End If
    End Sub

    ''' <summary>
    ''' P1/90, CNV and LOG have no column preview, so no sample is read when switching to them.
    ''' </summary>
    Private Sub btnP190Files_Click(sender As Object, e As RoutedEventArgs) Handles btnP190Files.Click
        GetUI()
        ActivePage = PanelActive.P190
        UpdateUI()
    End Sub

    Private Sub btnCnvFiles_Click(sender As Object, e As RoutedEventArgs) Handles btnCnvFiles.Click
        GetUI()
        ActivePage = PanelActive.Cnv
        UpdateUI()
    End Sub

    Private Sub btnLogFiles_Click(sender As Object, e As RoutedEventArgs) Handles btnLogFiles.Click
        GetUI()
        ActivePage = PanelActive.Log
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Shows the raw time text of the first preview row for the chosen columns, joined by a space
    ''' when both are set, so the format can be checked against it.
    ''' </summary>
    Private Sub cbxTime_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles cbxTime1.SelectionChanged, cbxTime2.SelectionChanged
        Dim Timestring As String
        ' Selection changes raised while the page is still being built are ignored.
        If Me.IsLoaded Then
            If btnCheckFormat IsNot Nothing Then
                ' Yellow marks that any earlier format check no longer matches the newly chosen
                ' columns.
                btnCheckFormat.Background = Media.Brushes.LightYellow
            End If
            ' Index 0 is None, so one is subtracted: Time1 set to Column 3 (index 3) reads cell 2
            ' of the row.
            If cbxTime1.SelectedIndex > 0 Then
                If cbxTime2.SelectedIndex > 0 Then
                    ' Row container 0 exists only once the grid has made its rows, which the
                    ' preview forces at its end.
                    Dim RowOne As DataGridRow = dataPreview.ItemContainerGenerator.ContainerFromIndex(0)
                    Dim DataItem As DataRowView = RowOne.Item
                    Timestring = DataItem(cbxTime1.SelectedIndex - 1).ToString
                    Timestring += " " & DataItem(cbxTime2.SelectedIndex - 1).ToString
                Else
                    Dim RowOne As DataGridRow = dataPreview.ItemContainerGenerator.ContainerFromIndex(0)
                    Dim DataItem As DataRowView = RowOne.Item
                    Timestring = DataItem(cbxTime1.SelectedIndex - 1).ToString
                End If
            Else
                Timestring = "No time selected"
            End If
            tbkSampleString.Text = Timestring
        End If
    End Sub

    ''' <summary>
    ''' Colours the check button green when the sample time parses with the format text, yellow
    ''' otherwise; the same three modes as the format field are tried in turn.
    ''' </summary>
    Private Sub btnCheckFormat_Click(sender As Object, e As RoutedEventArgs) Handles btnCheckFormat.Click
        Dim curDate As Date

        ' "unix" is matched case-insensitively; the sample must be an invariant number, which
        ' Formattings.ParsePosixTime turns into a date.
        If tbxFormatString.Text.ToLower = "unix" Then
            Dim PosixDouble As Double
            If Double.TryParse(tbkSampleString.Text, NumberStyles.Float, InvCult, PosixDouble) Then
                curDate = Formattings.ParsePosixTime(PosixDouble)
            Else
                curDate = Nothing
            End If
            ' Nothing for a Date is its default value, so green needs a parsed date later than
            ' that.
            If curDate > Nothing Then
                btnCheckFormat.Background = Media.Brushes.LightGreen
            Else
                btnCheckFormat.Background = Media.Brushes.LightYellow
            End If


        ElseIf tbxFormatString.Text.Contains("jjj") Then
            If Formattings.ParseJulianDate(tbkSampleString.Text, tbxFormatString.Text, curDate) AndAlso curDate > Nothing Then
                btnCheckFormat.Background = Media.Brushes.LightGreen
            Else
                btnCheckFormat.Background = Media.Brushes.LightYellow
            End If

        ElseIf Date.TryParseExact(tbkSampleString.Text, tbxFormatString.Text, InvCult, DateTimeStyles.None, curDate) Then
            btnCheckFormat.Background = Media.Brushes.LightGreen
        Else
            btnCheckFormat.Background = Media.Brushes.LightYellow
        End If
    End Sub

    ''' <summary>
    ''' Stores the shown panel, then checks the groups in the order CSV, TXT, P1/90, CNV, LOG and
    ''' shows the first unset one; with all set it starts the import.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click

        GetUI()

        If IsCsvSetted Then
            If IsTxtSetted Then
                If Is190Setted Then
                    If IsCnvSetted Then
                        If IsLogSetted Then
                            ' With CSV mapped and one P1/90 file, the first Apply opens the P1/90
                            ' panel; the second stores the year, marks it set and lands here.
                            GotoWork()
                        Else
                            ActivePage = PanelActive.Log
                        End If
                    Else
                        ActivePage = PanelActive.Cnv
                    End If
                Else
                    ActivePage = PanelActive.P190
                End If
            Else
                ActivePage = PanelActive.Txt
            End If
        Else
            ActivePage = PanelActive.Csv
        End If
        ' GotoWork returns here at its first Await with ActivePage already Work, so this redraw
        ' keeps the work panel shown.
        UpdateUI()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Returns to the main window with no result; nothing has been written.
        RefWindow.PageReturnEvent(PageResults.None)
    End Sub

    ''' <summary>
    ''' Guesses header lines and delimiter from the first two sample lines, then applies a fixed
    ''' column mapping.
    ''' </summary>
    Private Sub SetCnvSettings()
        Dim tmpAsc As Integer
        ' Codes 48 to 57 are the digits 0 to 9; a line starting with anything else counts as a
        ' header line, so at most two header lines are found.
        tmpAsc = Asc(sampleStrings(0).First)
        If tmpAsc > 57 Or tmpAsc < 48 Then
            FieldCnv.HeaderLines = 1
            tmpAsc = Asc(sampleStrings(1).First)
            If tmpAsc > 57 Or tmpAsc < 48 Then
                FieldCnv.HeaderLines = 2
            End If
        Else
            FieldCnv.HeaderLines = 0
        End If

        ' Ten or more tabs in the first line pick tab, else ten or more spaces pick space;
        ' otherwise the second line decides, and a tie goes to space, so 5 tabs and 5 spaces give
        ' space.
        Dim CountTab As Integer = Formattings.CountCharacter(sampleStrings(0), vbTab)
        Dim CountSpace As Integer = Formattings.CountCharacter(sampleStrings(0), " "c)
        If CountTab >= 10 Then
            FieldCnv.FieldDelimiter = vbTab
        ElseIf CountSpace >= 10 Then
            FieldCnv.FieldDelimiter = " "
        Else
            CountTab = Formattings.CountCharacter(sampleStrings(1), vbTab)
            CountSpace = Formattings.CountCharacter(sampleStrings(1), " "c)
            FieldCnv.FieldDelimiter = If(CountTab > CountSpace, vbTab, " "c)
        End If

        ' Column numbers use the same scheme as the lists, where 0 is None, so 3 means the third
        ' column.
        FieldCnv.FieldX = 3
        FieldCnv.FieldY = 4
        FieldCnv.FieldZ = 11
        FieldCnv.InvertZ = True
        FieldCnv.FieldName = 0
        FieldCnv.FieldTime1 = 1
        FieldCnv.FieldTime2 = 0
        FieldCnv.TimeFormat = "unix"
        FieldCnv.FieldEvent = 2
        FieldCnv.FieldKP = 6
        FieldCnv.IsKpMetric = False
        FieldCnv.FieldDCC = 7
        FieldCnv.FieldHeading = 5
        FieldCnv.FieldFishLayback = 8
        FieldCnv.FieldFishOffset = 9
        FieldCnv.FieldFishHeight = 10
    End Sub

    ''' <summary>
    ''' LOG settings are fixed and nothing is read from the file: four header lines, comma
    ''' delimiter, and time spread over two columns with one format.
    ''' </summary>
    Private Sub SetLogSettings()
        FieldLog.HeaderLines = 4
        FieldLog.FieldDelimiter = ","c
        FieldLog.FieldX = 2
        FieldLog.FieldY = 3
        FieldLog.FieldZ = 0
        FieldLog.InvertZ = False
        FieldLog.FieldName = 0
        FieldLog.FieldTime1 = 7
        FieldLog.FieldTime2 = 8
        FieldLog.TimeFormat = "dd/MM/yyyy HH:mm:ss"
        FieldLog.FieldEvent = 1
        FieldLog.EventFormat = ParseSettings.EventFormatings.INTEXTERIORDERELICT
        FieldLog.FieldKP = 5
        FieldLog.IsKpMetric = False
        FieldLog.FieldDCC = 0
        FieldLog.FieldHeading = 6
        FieldLog.FieldFishLayback = 0
        FieldLog.FieldFishOffset = 0
        FieldLog.FieldFishHeight = 0
    End Sub


    ''' <summary>
    ''' Sorts files by lowercase extension; any extension not listed goes to the TXT group, so
    ''' "data.dat" is imported with the TXT settings.
    ''' </summary>
    Private Sub SetFileGroups(Files As List(Of String))


        'set lists with file selction
        Dim tmpFileCsv As New List(Of String)
        Dim tmpFileTxt As New List(Of String)
        Dim tmpFileLog As New List(Of String)
        Dim tmpFileCnv As New List(Of String)
        Dim tmpFile190 As New List(Of String)

        For Each FilePath In Files
            Dim tmpFi As New FileInfo(FilePath)
            Dim tmpExt As String = tmpFi.Extension.ToLower
            ' The open dialog offers *.190;*.p1*, so every .p1* extension is P1/90.
            If tmpExt.StartsWith(".p1") Then tmpExt = ".190"
            Select Case tmpExt
                Case ".csv"
                    tmpFileCsv.Add(FilePath)
                Case ".txt"
                    tmpFileTxt.Add(FilePath)
                Case ".log"
                    tmpFileLog.Add(FilePath)
                Case ".190"
                    tmpFile190.Add(FilePath)
                Case ".cnv"
                    tmpFileCnv.Add(FilePath)
                Case Else
                    tmpFileTxt.Add(FilePath)
            End Select
        Next
        'set file lists
        FileCsv = tmpFileCsv
        FileTxt = tmpFileTxt
        File190 = tmpFile190
        FileCnv = tmpFileCnv
        FileLog = tmpFileLog

        'set setting status 
        If FileCsv Is Nothing Then
            IsCsvSetted = True
        Else
            If FileCsv.Count = 0 Then
                IsCsvSetted = True
            Else
                IsCsvSetted = False
            End If
        End If
        If FileTxt Is Nothing Then
            IsTxtSetted = True
        Else
            If FileTxt.Count = 0 Then
                IsTxtSetted = True
            Else
                IsTxtSetted = False
            End If
        End If
        If File190 Is Nothing Then
            Is190Setted = True
        Else
            If File190.Count = 0 Then
                Is190Setted = True
            Else
                Is190Setted = False
            End If
        End If
        If FileCnv Is Nothing Then
            IsCnvSetted = True
        Else
            If FileCnv.Count = 0 Then
                IsCnvSetted = True
            Else
                ' The sample must be read first, since SetCnvSettings inspects sampleStrings.
                GetSampleString(FileCnv.First)
                SetCnvSettings()
                IsCnvSetted = True
            End If
        End If
        If FileLog Is Nothing Then
            IsLogSetted = True
        Else
            If FileLog.Count = 0 Then
                IsLogSetted = True
            Else
                SetLogSettings()
                IsLogSetted = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads at most 100 lines into sampleStrings and returns them joined by CRLF for the input
    ''' box; reading stops at the end of the file, after 100 lines, or after the first empty line.
    ''' </summary>
    Private Function GetSampleString(SampleFile As String) As String
        ' Starts non-empty only so the loop's empty-line test does not stop it before the first
        ' read.
        Dim tmp As String = "0,1,2,3,4,5,6"
        ' The marker means no line yet, so the first line gets no CRLF in front of it.
        Dim tmpString As String = "§"
        sampleStrings = New List(Of String)
        Using reader As New StreamReader(SampleFile)
            Dim idx As Integer = 0
            ' Lines "a", "b", "", "c" give sampleStrings a, b and the empty line, and "c" is never
            ' read; an empty file leaves sampleStrings empty.
            Do Until tmp = "" Or reader.EndOfStream Or idx = 100
                tmp = reader.ReadLine
                If tmpString = "§" Then
                    tmpString = tmp
                Else
                    tmpString = tmpString & vbCrLf & tmp
                End If
                sampleStrings.Add(tmp)
                idx += 1
            Loop
        End Using
        Return tmpString
    End Function

    ''' <summary>
    ''' Clears the list before adding, so calling it on load and again in GotoWork gives one entry
    ''' per file rather than duplicates; entries follow the group order csv, txt, 190, cnv, log.
    ''' </summary>
    Private Sub PopulateWorkList()
        WorkProgress.Clear()
        For Each FilePath In FileCsv
            Dim tmpItem As New WorkListItem
            tmpItem.Status = "-"
            tmpItem.FileName = FilePath
            tmpItem.Count = "0"
            tmpItem.Group = "csv"
            WorkProgress.Add(tmpItem)
        Next
        For Each FilePath In FileTxt
            Dim tmpItem As New WorkListItem
            tmpItem.Status = "-"
            tmpItem.FileName = FilePath
            tmpItem.Count = "0"
            tmpItem.Group = "txt"
            WorkProgress.Add(tmpItem)
        Next
        For Each FilePath In File190
            Dim tmpItem As New WorkListItem
            tmpItem.Status = "-"
            tmpItem.FileName = FilePath
            tmpItem.Count = "0"
            tmpItem.Group = "190"
            WorkProgress.Add(tmpItem)
        Next
        For Each FilePath In FileCnv
            Dim tmpItem As New WorkListItem
            tmpItem.Status = "-"
            tmpItem.FileName = FilePath
            tmpItem.Count = "0"
            tmpItem.Group = "cnv"
            WorkProgress.Add(tmpItem)
        Next
        For Each FilePath In FileLog
            Dim tmpItem As New WorkListItem
            tmpItem.Status = "-"
            tmpItem.FileName = FilePath
            tmpItem.Count = "0"
            tmpItem.Group = "log"
            WorkProgress.Add(tmpItem)
        Next


    End Sub

    ''' <summary>
    ''' As an Async Sub it runs on the UI thread up to the first Await and then resumes there after
    ''' each file, so groups and files are processed strictly one after another in the order above.
    ''' </summary>
    Private Async Sub GotoWork()
        ActivePage = PanelActive.Work
        UpdateUI()
        ' Apply, Cancel and Done stay off so the page cannot be left or restarted while files are
        ' imported.
        btnApply.IsEnabled = False
        btnCancel.IsEnabled = False
        btnDone.IsEnabled = False
        PopulateWorkList()
        WorkListBox.ItemsSource = WorkProgress

        ' Any exception from opening, importing or saving stops all remaining files and groups;
        ' tracks saved before it stay in the track folder.
        Try
            If FileCsv.Count > 0 Then
                'next, get the files for this type of settings
                For Each FilePath In FileCsv
                    Dim tmpStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    Dim tmpList As List(Of TrackLine)
                    Dim tmpAsync As New AsyncStreamImport
                    ' With no name column mapped, the source file's name is put into the settings
                    ' before each import reads them, so it changes file by file.
                    If FieldCsv.FieldName = 0 Then
                        Dim tmpDirInfo As New FileInfo(FilePath)
                        FieldCsv.FileName = tmpDirInfo.Name
                    End If

                    ' Each returned track is written as XML; two tracks with the same name end in
                    ' one file, holding whichever was saved last.
                    tmpList = Await tmpAsync.GetTrackDocumentAsync(tmpStream, FieldCsv)
                    For Each NewTrack In tmpList
                        Dim TrackPath As String = GetTrackFilePath(NewTrack.Name)
                        ' A name that resolves outside the track folder gives Nothing and that
                        ' track is skipped without a message.
                        If TrackPath IsNot Nothing Then
                            NewTrack.ToXmlDocument.Save(TrackPath)
                        End If
                    Next
                Next
            End If

            If FileTxt.Count > 0 Then
                'next, get the files for this type of settings
                For Each FilePath In FileTxt
                    Dim tmpStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    Dim tmpList As List(Of TrackLine)
                    Dim tmpAsync As New AsyncStreamImport
                    If FieldTxt.FieldName = 0 Then
                        Dim tmpDirInfo As New FileInfo(FilePath)
                        FieldTxt.FileName = tmpDirInfo.Name
                    End If

                    tmpList = Await tmpAsync.GetTrackDocumentAsync(tmpStream, FieldTxt)
                    For Each NewTrack In tmpList
                        Dim TrackPath As String = GetTrackFilePath(NewTrack.Name)
                        If TrackPath IsNot Nothing Then
                            NewTrack.ToXmlDocument.Save(TrackPath)
                        End If
                    Next
                Next
            End If

            If File190.Count > 0 Then
                'next, get the files for this type of settings
                For Each FilePath In File190
                    Dim tmpStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    Dim tmpList As List(Of TrackLine)
                    Dim tmpAsync As New AsyncStreamImport
                    ' P1/90 uses the overload that takes the year instead of ParseSettings.
                    tmpList = Await tmpAsync.GetTrackDocumentAsync(tmpStream, YearP190)
                    For Each NewTrack In tmpList
                        Dim TrackPath As String = GetTrackFilePath(NewTrack.Name)
                        If TrackPath IsNot Nothing Then
                            NewTrack.ToXmlDocument.Save(TrackPath)
                        End If
                    Next
                Next
            End If

            If FileCnv.Count > 0 Then
                'next, get the files for this type of settings
                For Each FilePath In FileCnv
                    Dim tmpStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    Dim tmpList As List(Of TrackLine)
                    Dim tmpAsync As New AsyncStreamImport
                    If FieldCnv.FieldName = 0 Then
                        Dim tmpDirInfo As New FileInfo(FilePath)
                        FieldCnv.FileName = tmpDirInfo.Name
                    End If
                    tmpList = Await tmpAsync.GetTrackDocumentAsync(tmpStream, FieldCnv)
                    For Each NewTrack In tmpList
                        Dim TrackPath As String = GetTrackFilePath(NewTrack.Name)
                        If TrackPath IsNot Nothing Then
                            NewTrack.ToXmlDocument.Save(TrackPath)
                        End If
                    Next
                Next
            End If

            If FileLog.Count > 0 Then
                'next, get the files for this type of settings
                For Each FilePath In FileLog
                    Dim tmpStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                    Dim tmpList As List(Of TrackLine)
                    Dim tmpAsync As New AsyncStreamImport
                    If FieldLog.FieldName = 0 Then
                        Dim tmpDirInfo As New FileInfo(FilePath)
                        FieldLog.FileName = tmpDirInfo.Name
                    End If

                    tmpList = Await tmpAsync.GetTrackDocumentAsync(tmpStream, FieldLog)
                    For Each NewTrack In tmpList
                        Dim TrackPath As String = GetTrackFilePath(NewTrack.Name)
                        If TrackPath IsNot Nothing Then
                            NewTrack.ToXmlDocument.Save(TrackPath)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ' A file that does not match the settings (a text field in a number column, a
            ' time in another format) ends the import, and the user may leave with Done.
            MessageBox.Show("Import failed: " & ex.Message)
        End Try
        ' Reaching here means every group was processed or the import failed; only now may the
        ' user leave with Done.
        pgbWork.Visibility = Visibility.Hidden
        btnDone.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Builds the full path of TrackFolder\name.xnav and returns it only when the resolved path
    ''' still lies inside the track folder; otherwise returns Nothing.
    ''' </summary>
    Private Function GetTrackFilePath(TrackName As String) As String
        ' The trailing separator keeps a sibling folder from matching: with folder Tracks, a name
        ' "..\Tracks2\a" resolves into Tracks2, which does not start with "Tracks\" and so is
        ' refused.
        Dim BaseFolder As String = Path.GetFullPath(RefProj.TrackFolder & "\")
        Dim TrackPath As String = Path.GetFullPath(RefProj.TrackFolder & "\" & TrackName & ".xnav")
        ' The prefix test ignores case, as Windows paths do.
        If TrackPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase) Then
            Return TrackPath
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports new files to the main window; the button is enabled only after GotoWork has
    ''' finished, whether the import succeeded or failed.
    ''' </summary>
    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        RefWindow.PageReturnEvent(PageResults.NewFiles)
    End Sub

    ''' <summary>
    ''' Panels the page can show; Work is the import progress panel and is set only by GotoWork.
    ''' </summary>
    Private Enum PanelActive
        Csv = 0
        Txt = 1
        P190 = 2
        Cnv = 3
        Log = 4
        Work = 5
    End Enum

End Class

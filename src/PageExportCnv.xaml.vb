' Exports the active project's track files as CNV text files, one per track the user leaves
' checked. Loading the page fills Tracks with every xnav name, all checked, and resets the field
' check boxes to their defaults. The export button asks for a folder and reads the field check
' boxes once. It then converts each checked track through FileToCoda and writes the result, with
' the controls locked until the loop ends. The Done button hands control back to the owning
' MainWindow.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports NavManagerCommons

Public Class PageExportCnv
    Private RefProj As NavProject
    Private RefWindow As MainWindow
    ''' <summary>
    ''' Registered as a dependency property so bindings are notified when Loaded replaces the whole
    ''' collection; it stays Nothing until then.
    ''' </summary>
    Public Shared ReadOnly TracksProperty As DependencyProperty = DependencyProperty.Register("Tracks", GetType(ObservableCollection(Of CheckBoxItem)), GetType(PageExportCnv), New PropertyMetadata(Nothing))
    Public Property Tracks As ObservableCollection(Of CheckBoxItem)
        Get
            Return GetValue(TracksProperty)
        End Get
        Set(value As ObservableCollection(Of CheckBoxItem))
            SetValue(TracksProperty, value)
        End Set
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' The project is read once here, so the page keeps using whatever project was active when it
    ''' was created.
    ''' </summary>
    Public Sub New(ByVal BaseWindow As MainWindow)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
    End Sub

    ''' <summary>
    ''' Runs on every load, so each visit rebuilds the track list with all tracks checked and
    ''' restores the default field selection; with no project the list is empty but the controls are
    ''' still enabled.
    ''' </summary>
    Private Sub PageExportCnv_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Tracks = New ObservableCollection(Of CheckBoxItem)
        If IsNothing(RefProj) = False Then
            For Each Nm As String In FileFunctions.GetXnavNames(RefProj)
                Dim aI As New CheckBoxItem
                aI.Checked = True
                aI.Name = Nm
                Tracks.Add(aI)
            Next
        End If
        EnableAll()
        chkHeadLine.IsChecked = True
        chkEvent.IsChecked = True
        chkPosX.IsChecked = True
        chkPosY.IsChecked = True
        chkPosZ.IsChecked = False
        chkHeading.IsChecked = False
        chkKP.IsChecked = False
        chkDCC.IsChecked = False
        chkFishHeight.IsChecked = False
        chkFishLayback.IsChecked = False
        chkFishOffset.IsChecked = False
        ' Pointing DataContext at the page lets XAML bindings resolve against its own properties
        ' such as Tracks.
        Me.DataContext = Me
    End Sub


    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        RefWindow.PageReturnEvent(PageResults.ExportDone)
    End Sub

    ''' <summary>
    ''' DisableAll and EnableAll must stay mirror images: a control added to one but not the other
    ''' stays locked, or stays usable, during an export.
    ''' </summary>
    Private Sub DisableAll()
        chkHeadLine.IsEnabled = False
        chkEvent.IsEnabled = False
        chkPosX.IsEnabled = False
        chkPosY.IsEnabled = False
        chkPosZ.IsEnabled = False
        chkHeading.IsEnabled = False
        chkKP.IsEnabled = False
        chkDCC.IsEnabled = False
        chkFishHeight.IsEnabled = False
        chkFishLayback.IsEnabled = False
        chkFishOffset.IsEnabled = False
        lbXnav.IsEnabled = False
        btnExport.IsEnabled = False
        btnDone.IsEnabled = False
        pgbExport.Visibility = Visibility.Visible
    End Sub
    Private Sub EnableAll()
        chkHeadLine.IsEnabled = True
        chkEvent.IsEnabled = True
        chkPosX.IsEnabled = True
        chkPosY.IsEnabled = True
        chkPosZ.IsEnabled = True
        chkHeading.IsEnabled = True
        chkKP.IsEnabled = True
        chkDCC.IsEnabled = True
        chkFishHeight.IsEnabled = True
        chkFishLayback.IsEnabled = True
        chkFishOffset.IsEnabled = True
        lbXnav.IsEnabled = True
        btnExport.IsEnabled = True
        btnDone.IsEnabled = True
        pgbExport.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Async so the window stays responsive while each track is converted and written. Controls
    ''' stay disabled until every checked track is done or the export has failed, so nothing can
    ''' be changed or restarted mid-export.
    ''' </summary>
    Private Async Sub btnExport_Click(sender As Object, e As RoutedEventArgs) Handles btnExport.Click
        Dim aF As New Forms.FolderBrowserDialog
        aF.Description = "Select the export folder..."
        aF.RootFolder = Environment.SpecialFolder.CommonDocuments
        aF.ShowNewFolderButton = True
        Dim dR As System.Windows.Forms.DialogResult = aF.ShowDialog
        ' Cancelling the dialog leaves the page exactly as it was.
        If dR = Forms.DialogResult.OK Then
            DisableAll()
            Dim ExpDir As String = aF.SelectedPath
            Dim RefCoda As New FileToCoda
            Dim aArgs As New FileToCoda.ExportArguments
            ' The field flags are taken once before the loop, so every exported track gets the
            ' same columns.
            Dim aDataFields As New FileToCoda.FieldStatus
            aDataFields.HeaderLine = chkHeadLine.IsChecked
            aDataFields.EventNumber = chkEvent.IsChecked
            aDataFields.PositionX = chkPosX.IsChecked
            aDataFields.PositionY = chkPosY.IsChecked
            aDataFields.PositionZ = chkPosZ.IsChecked
            aDataFields.Heading = chkHeading.IsChecked
            aDataFields.KP = chkKP.IsChecked
            aDataFields.DCC = chkDCC.IsChecked
            aDataFields.FishHeight = chkFishHeight.IsChecked
            aDataFields.FishLayback = chkFishLayback.IsChecked
            aDataFields.FishOffset = chkFishOffset.IsChecked
            aArgs.Fields = aDataFields
            Try
                ' Walks the list box items rather than Tracks, casting each to CheckBoxItem; an
                ' item of another type throws and ends the export through the Catch below.
                For Each aT As Object In lbXnav.Items
                    Dim aC As NavManagerCommons.CheckBoxItem = aT
                    If aC.Checked = True Then
                        ' aArgs is reused and only TrackFile changes per track; for a checked name
                        ' "L01" this reads TrackFolder\L01.xnav and writes ExpDir\L01.cnv.
                        aArgs.TrackFile = FileFunctions.GetXDocumentFromFileName(RefProj.TrackFolder & "\" & aC.Name & ".xnav")
                        Dim aExp As String
                        aExp = Await RefCoda.GetCodaDocumentAsync(aArgs)
                        Dim OutPath As String = ExpDir & "\" & aC.Name & ".cnv"
                        ' False overwrites any existing file; the Using block closes each file
                        ' before the next track starts, and files written before a failure are
                        ' kept.
                        Using objWriter As New System.IO.StreamWriter(OutPath, False, System.Text.Encoding.UTF8)
                            Await objWriter.WriteAsync(aExp)
                        End Using
                    End If
                Next
            Catch ex As Exception
                ' A track that cannot be read or a file that cannot be written ends the export; the
                ' controls come back either way.
                MessageBox.Show("CNV export failed: " & ex.Message)
            End Try

            ' Reached after success or a caught failure, but only when a folder was chosen.
            EnableAll()
        End If
    End Sub
End Class

' Imports terrain files into the active project. Each file is read asynchronously into a terrain
' grid and saved as .xdtm XML in the project's DtmFolder, with no reprojection step. Setup follows
' the route import page: the Loaded handler fills and binds the work list with "dtm" items,
' disables Done and starts the import. A failure on one file is shown in a message box and the
' loop moves on. Done is therefore enabled after the last file whether or not any import
' succeeded.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports NavManagerCommons
Imports System.IO
Imports ValrelioTerrain
Imports OxyPlot
Imports ValrelioMathLib
Imports ValrelioRoute
Imports ValrelioStringFormats

Public Class PageImportTerrain
    Private RefProj As NavProject
    Private RefWindow As MainWindow
    Private FileRoute As List(Of String)


    ' WorkingProgress is needed to display the correct progress bar
    Public Shared ReadOnly WorkProgressProperty As DependencyProperty = DependencyProperty.Register("WorkProgress", GetType(ObservableCollection(Of WorkListItem)), GetType(PageImportTerrain), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Starts as Nothing from the registered metadata; the constructor assigns a fresh collection,
    ''' which PopulateWorkList clears and refills with one item per file.
    ''' </summary>
    Public Property WorkProgress() As ObservableCollection(Of WorkListItem)
        Get
            Return CType(GetValue(WorkProgressProperty), ObservableCollection(Of WorkListItem))
        End Get
        Set(value As ObservableCollection(Of WorkListItem))
            SetValue(WorkProgressProperty, value)
        End Set
    End Property

    Public Sub New(BaseWindow As MainWindow, Files As List(Of String))
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
        FileRoute = Files
        WorkProgress = New ObservableCollection(Of WorkListItem)
    End Sub

    Private Sub PageImportTerrain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PopulateWorkList()
        WorkListBox.ItemsSource = WorkProgress
        DataContext = Me
        btnDone.IsEnabled = False

        ' Not awaited: Loaded returns at the first Await, and pgbWork and btnDone are changed
        ' after the loop, once the method has resumed on the UI thread.
        GotoWork()

    End Sub

    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        RefWindow.PageReturnEvent(PageResults.NewFiles)
    End Sub

    Private Sub PopulateWorkList()
        WorkProgress.Clear()
        For Each rteFile As String In FileRoute
            Dim wl As New WorkListItem
            wl.Status = "-"
            wl.FileName = rteFile
            wl.Count = "0"
            wl.Group = "dtm"
            WorkProgress.Add(wl)
        Next
    End Sub



    Private Async Sub GotoWork()

        For Each fn As String In FileRoute
            Try
                Dim fs As New FileStream(fn, FileMode.Open, FileAccess.Read)
                Dim import As New AsyncStreamImport
                Dim fi As New FileInfo(fn)
                ' The key is the file name minus its last four characters, e.g. "site.tin" gives
                ' "site". A name shorter than four characters makes Substring throw inside the
                ' Try, so it is reported like a read failure.
                Dim key As String = fi.Name.Substring(0, fi.Name.Length - 4)
                Dim grd As ValrelioTerrain.Grid = Await import.GetTerrainDocumentAsync(fs, key)
                Dim doc As XDocument = grd.ToXmlDocument
                ' The output name comes from the grid's Name, not the input file. It is saved as
                ' .xdtm in the project's DtmFolder, so grids with equal names overwrite each other.
                doc.Save(RefProj.DtmFolder & "\" & Path.GetFileName(grd.Name) & ".xdtm")
            Catch ex As Exception
                ' A file that cannot be read, such as a GeoPak lattice, is reported and skipped.
                MessageBox.Show("Terrain import failed: " & fn & vbCrLf & ex.Message)
            End Try
        Next
        pgbWork.Visibility = Visibility.Collapsed
        btnDone.IsEnabled = True
    End Sub
End Class

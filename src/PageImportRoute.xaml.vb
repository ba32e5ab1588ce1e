' Imports route files into the active project. Each listed file is read asynchronously into a
' Route, reprojected to the project's coordinate system and saved as .xrte XML in the project's
' route folder. The constructor captures the window, project and file list. The Loaded handler
' fills and binds the work list, disables Done and starts the import. The import re-enables Done
' once the loop ends.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports NavManagerCommons
Imports System.IO
Imports OxyPlot
Imports ValrelioMathLib
Imports ValrelioRoute
Imports ValrelioStringFormats

Public Class PageImportRoute
    Private RefProj As NavProject
    Private RefWindow As MainWindow
    Private FileRoute As List(Of String)


    ' WorkingProgress is needed to display the correct progress bar
    Public Shared ReadOnly WorkProgressProperty As DependencyProperty = DependencyProperty.Register("WorkProgress", GetType(ObservableCollection(Of WorkListItem)), GetType(PageImportRoute), New PropertyMetadata(Nothing))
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

    Private Sub PageImportRoute_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PopulateWorkList()
        WorkListBox.ItemsSource = WorkProgress
        ' The page is its own DataContext so XAML bindings to WorkProgress resolve against this
        ' instance.
        DataContext = Me
        btnDone.IsEnabled = False
        ' GotoWork is an Async Sub and is not awaited, so Loaded returns at its first Await and
        ' the page stays responsive; each file is finished before the next one starts.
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
            wl.Group = "rte"
            WorkProgress.Add(wl)
        Next
    End Sub

    Private Async Sub GotoWork()


        For Each fn As String In FileRoute
            Dim fs As New FileStream(fn, FileMode.Open, FileAccess.Read)
            Dim import As New AsyncStreamImport
            Dim fi As New FileInfo(fn)
            ' Drops the last four characters of the file name to form the key, e.g. "Main.rte"
            ' gives "Main".
            Dim key As String = fi.Name.Substring(0, fi.Name.Length - 4)
            Dim rte As Route = Await import.GetRouteDocumentAsync(fs, key)
            rte.ApplyProjection(RefProj.ProjectCRS)
            Dim doc As XDocument = rte.ToXmlDocument
            ' Path.GetFileName keeps only the last segment of the route's Name, so a Name of
            ' "C:\a\Main" is saved as "Main.xrte".
            doc.Save(RefProj.RouteFolder & "\" & Path.GetFileName(rte.Name) & ".xrte")
        Next
        pgbWork.Visibility = Visibility.Collapsed
        btnDone.IsEnabled = True
    End Sub
End Class

' Rewrites existing route XML files. Each file is loaded as an XDocument, turned into a Route,
' reprojected to the project's coordinate system and saved as .xrte in the project's route folder.
' Unlike the import pages, the work runs synchronously inside the Loaded handler. It ends by
' calling PageReturnEvent itself, so control goes back to the main window without the user
' pressing Done.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports NavManagerCommons
Imports System.IO
Imports OxyPlot
Imports ValrelioMathLib
Imports ValrelioRoute
Imports ValrelioStringFormats

Public Class PageUpdateRoute
    Private RefProj As NavProject
    Private RefWindow As MainWindow
    Private FileRoute As List(Of String)


    ' WorkingProgress is needed to display the correct progress bar
    Public Shared ReadOnly WorkProgressProperty As DependencyProperty = DependencyProperty.Register("WorkProgress", GetType(ObservableCollection(Of WorkListItem)), GetType(PageUpdateRoute), New PropertyMetadata(Nothing))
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

    Private Sub PageUpdateRoute_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PopulateWorkList()
        WorkListBox.ItemsSource = WorkProgress
        DataContext = Me
        ' Nothing in this class sets btnDone back to enabled; the page is left through the
        ' PageReturnEvent call at the end of GotoWork.
        btnDone.IsEnabled = False
        GotoWork()

    End Sub

    Private Sub GotoWork()

        For Each fn As String In FileRoute
            Dim doc As XDocument = GetXDocumentFromFileName(fn)
            Dim rte As New Route(doc)
            rte.ApplyProjection(RefProj.ProjectCRS)
            ' doc is reused: it first held the source document and now holds the XML regenerated
            ' from the reprojected route.
            doc = rte.ToXmlDocument
            ' The file is named after the route's Name, not the input file, so saving a route
            ' whose Name matches an existing .xrte in RouteFolder replaces that file.
            doc.Save(RefProj.RouteFolder & "\" & Path.GetFileName(rte.Name) & ".xrte")
        Next
        pgbWork.Visibility = Visibility.Collapsed
        RefWindow.PageReturnEvent(PageResults.NewFiles)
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
End Class

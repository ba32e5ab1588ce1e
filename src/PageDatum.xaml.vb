' Lets the user view and change the coordinate reference system of the main window's active
' project. The constructor takes the project from the window, and Loaded hands the CRS to the
' prjSet control, which holds the edited value from then on. Apply writes it back to the project,
' saves the project as XML and reports NewProjection to the window; Cancel reports None.
' Projections can also be loaded from or saved to .xpr files. Before applying or saving,
' SelectedCRS is refreshed from prjSet so that edits made in the control are not lost.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Public Class PageDatum
    Property SelectedCRS As ValrelioDatum.Projections

    Dim RefProj As NavManagerCommons.NavProject
    Dim RefWindow As MainWindow
    Public Sub New()
        ' Questa chiamata è richiesta dalla finestra di progettazione.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' RefWindow and RefProj are set only by this overload, so Apply and Cancel depend on the page
    ''' being built with it.
    ''' </summary>
    Public Sub New(ByVal BaseWindow As MainWindow)
        ' Questa chiamata è richiesta dalla finestra di progettazione.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject
        SelectedCRS = RefProj.ProjectCRS
    End Sub

    Private Sub PageDatum_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Bindings resolve against the CRS object, while prjSet is given the same object directly.
        Me.DataContext = SelectedCRS
        prjSet.ActiveProjection = SelectedCRS
    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnApply.Click
        SelectedCRS = prjSet.ActiveProjection    'workaround with validation issue
        RefProj.ProjectCRS = SelectedCRS

        ' With ProjectPath "D:\Work" and Name "Survey", the project is saved to
        ' "D:\Work\Survey.navproj", overwriting any existing file.
        Dim Fname As String = RefProj.ProjectPath & "\" & RefProj.Name & ".navproj"
        Dim WXML As System.Xml.XmlDocument = RefProj.ToXmlDocument
        WXML.Save(Fname)
        ' Returns control to the main window only after the save has succeeded.
        RefWindow.PageReturnEvent(NavManager.PageResults.NewProjection)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        RefWindow.PageReturnEvent(NavManager.PageResults.None)
    End Sub

    Private Sub btnOpenCRS_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOpenCRS.Click
        Dim openDialog As New System.Windows.Forms.OpenFileDialog()
        openDialog.Filter = "Projection definition file (*.xpr)|*.xpr"
        openDialog.FilterIndex = 1
        openDialog.CheckFileExists = False
        openDialog.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) & "\NavManager\CommonFiles\Projections\"

        openDialog.AddExtension = True
        openDialog.DefaultExt = "xpr"
        openDialog.Multiselect = False

        'manages results
        If openDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim newxml As System.Xml.Linq.XDocument = FileFunctions.GetXDocumentFromFileName(openDialog.FileName)
            Try
                ' If the file's root element cannot be parsed as a projection, the control's
                ' current projection is kept.
                SelectedCRS = ValrelioDatum.Projections.FromXml(newxml.Root)
            Catch ex As Exception
                SelectedCRS = prjSet.ActiveProjection   'in case of error go back to keep old projection
            End Try

            ' Pushes the loaded or kept CRS back into the control so the page shows it.
            prjSet.ActiveProjection = SelectedCRS
        End If
    End Sub

    Private Sub btnSaveCRS_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSaveCRS.Click
        SelectedCRS = prjSet.ActiveProjection    'workaround with validation issue
        Dim saveDialog As New System.Windows.Forms.SaveFileDialog()
        saveDialog.Filter = "Projection definition file (*.xpr)|*.xpr"
        saveDialog.FilterIndex = 1
        saveDialog.CheckFileExists = False
        saveDialog.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments) & "\NavManager\CommonFiles\Projections\"
        saveDialog.AddExtension = True
        saveDialog.DefaultExt = "xpr"

        'manages results
        If saveDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim newxml As New System.Xml.Linq.XDocument
            ' The projection's XML element becomes the document root, which is the shape FromXml
            ' reads back.
            newxml.Add(SelectedCRS.ToXml())
            newxml.Save(saveDialog.FileName)
        End If
    End Sub

End Class

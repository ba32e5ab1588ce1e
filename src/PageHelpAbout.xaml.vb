Imports System.Windows
Imports System.Windows.Controls

Public Class PageHelpAbout

    ''' <summary>
    ''' Plain holder for one row of name, version and author. It raises no change notifications, so
    ''' bindings see only the values present when they are evaluated.
    ''' </summary>
    Public Class DllInfos
        Public Property Name As String
        Public Property Version As String
        Public Property Author As String
    End Class

    Private RefWindow As MainWindow

    ''' <summary>
    ''' Registered as dependency properties so that the page's XAML can bind to them; both
    ''' constructors replace the default of Nothing.
    ''' </summary>
    Public Shared ReadOnly AppVersionProperty As DependencyProperty =
        DependencyProperty.Register("AppVersion", GetType(DllInfos), GetType(PageHelpAbout), New PropertyMetadata(Nothing))
    Public Property AppVersion As DllInfos
        Get
            Return GetValue(AppVersionProperty)
        End Get
        Set(value As DllInfos)
            SetValue(AppVersionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AppDescriptionProperty As DependencyProperty =
        DependencyProperty.Register("AppDescription", GetType(String), GetType(PageHelpAbout), New PropertyMetadata(Nothing))
    Public Property AppDescription As String
        Get
            Return GetValue(AppDescriptionProperty)
        End Get
        Set(value As String)
            SetValue(AppDescriptionProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DllDependeciesProperty As DependencyProperty =
            DependencyProperty.Register("DllDependecies", GetType(Collections.ObjectModel.ObservableCollection(Of DllInfos)), GetType(PageHelpAbout), New PropertyMetadata(Nothing))
    Public Property DllDependecies As Collections.ObjectModel.ObservableCollection(Of DllInfos)
        Get
            Return GetValue(DllDependeciesProperty)
        End Get
        Set(value As Collections.ObjectModel.ObservableCollection(Of DllInfos))
            SetValue(DllDependeciesProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Creates the same empty collection and AppVersion as the other constructor but keeps no
    ''' window reference.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DllDependecies = New Collections.ObjectModel.ObservableCollection(Of DllInfos)
        AppVersion = New DllInfos
    End Sub

    Public Sub New(ByVal BaseWindow As MainWindow)
        InitializeComponent()
        RefWindow = BaseWindow
        DllDependecies = New Collections.ObjectModel.ObservableCollection(Of DllInfos)
        AppVersion = New DllInfos
    End Sub

    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        RefWindow.PageReturnEvent(PageResults.None)
    End Sub

    Private Sub PageHelpAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' These fields are set on the existing DllInfos object, so no property change is raised.
        ' They appear on screen because DataContext is assigned only at the end of this handler.
        AppVersion.Version = My.Application.Info.Version.ToString
        AppVersion.Name = My.Application.Info.ProductName
        AppVersion.Author = My.Application.Info.Copyright
        AppDescription = "This app is a compilation of tools to manage tracks and the associated routes."

        ' Each block below reads the version resource of one file next to the executable.
        ' ProductName, ProductVersion and LegalCopyright come from that file's own version data. A
        ' missing file makes GetVersionInfo throw, which ends the handler before DataContext is
        ' set.
        Dim Info As FileVersionInfo
        Dim DllInfo As DllInfos
        Info = FileVersionInfo.GetVersionInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "ValrelioMathLib.dll"))
        DllInfo = New DllInfos
        DllInfo.Name = Info.ProductName
        DllInfo.Version = Info.ProductVersion
        DllInfo.Author = Info.LegalCopyright
        ' The collection keeps the order in which the files are read here.
        DllDependecies.Add(DllInfo)

        Info = FileVersionInfo.GetVersionInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "ValrelioStringFormats.dll"))
        DllInfo = New DllInfos
        DllInfo.Name = Info.ProductName
        DllInfo.Version = Info.ProductVersion
        DllInfo.Author = Info.LegalCopyright
        DllDependecies.Add(DllInfo)

        Info = FileVersionInfo.GetVersionInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "ValrelioDatum.dll"))
        DllInfo = New DllInfos
        DllInfo.Name = Info.ProductName
        DllInfo.Version = Info.ProductVersion
        DllInfo.Author = Info.LegalCopyright
        DllDependecies.Add(DllInfo)

        Info = FileVersionInfo.GetVersionInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "ValrelioRoute.dll"))
        DllInfo = New DllInfos
        DllInfo.Name = Info.ProductName
        DllInfo.Version = Info.ProductVersion
        DllInfo.Author = Info.LegalCopyright
        DllDependecies.Add(DllInfo)

        Info = FileVersionInfo.GetVersionInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "ValrelioTerrain.dll"))
        DllInfo = New DllInfos
        DllInfo.Name = Info.ProductName
        DllInfo.Version = Info.ProductVersion
        DllInfo.Author = Info.LegalCopyright
        DllDependecies.Add(DllInfo)

        Info = FileVersionInfo.GetVersionInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "netDxf.dll"))
        DllInfo = New DllInfos
        DllInfo.Name = Info.ProductName
        DllInfo.Version = Info.ProductVersion
        DllInfo.Author = Info.LegalCopyright
        DllDependecies.Add(DllInfo)

        Info = FileVersionInfo.GetVersionInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "OxyPlot.dll"))
        DllInfo = New DllInfos
        DllInfo.Name = Info.ProductName
        DllInfo.Version = Info.ProductVersion
        DllInfo.Author = Info.LegalCopyright
        DllDependecies.Add(DllInfo)

        ' Set last so that bindings are first evaluated once every value above is in place; the
        ' page itself is the source for AppVersion, AppDescription and DllDependecies.
        DataContext = Me

    End Sub


End Class

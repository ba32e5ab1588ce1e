' Provides a WPF page that edits a route held as two parallel lists: points, and the segments
' between neighbouring points, where segment k runs from point k to point k+1. The lists are kept
' one segment shorter than the points. The page starts either with two blank points and one
' segment or with the points and segments of a route file. Each change to the lists rebuilds the
' RouteList rows that lstRoute shows. Selecting a row stores its index in IdToChange, Edit fills
' the value panel from that point or segment, and the Apply-point button checks the panel and
' writes it back. The page Apply button builds a Route from the lists, saves it to the project's
' route folder and returns control to the main window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ValrelioRoute
Imports NavManagerCommons
Public Class PageRouteEdit
    ''' <summary>
    ''' Registered with no default list, so RouteList is Nothing until the Loaded handler assigns
    ''' the first rebuilt rows.
    ''' </summary>
    Public Shared ReadOnly RouteListProperty As DependencyProperty =
        DependencyProperty.Register("RouteList",
            GetType(List(Of RouteListEntry)), GetType(PageRouteEdit), New PropertyMetadata(Nothing))

    Public Property RouteList As List(Of RouteListEntry)
        Get
            Return GetValue(RouteListProperty)
        End Get
        Set(ByVal Value As List(Of RouteListEntry))
            SetValue(RouteListProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Project whose ProjectCRS and RouteFolder are used on save, taken from the main window's
    ''' ActiveProject at construction.
    ''' </summary>
    Dim RefProj As NavProject
    ''' <summary>
    ''' Window that receives PageReturnEvent when the page is applied or cancelled.
    ''' </summary>
    Dim RefWindow As MainWindow

    ''' <summary>
    ''' Route being edited; on load it supplies the name shown in txtRouteName, and Apply replaces
    ''' it with one rebuilt from the lists.
    ''' </summary>
    Dim rte As Route
    ''' <summary>
    ''' Point or segment index of the selected row, copied from its Info03b, or -1 when nothing is
    ''' selected; Apply-point and Delete index the lists with it rather than with the row position.
    ''' </summary>
    Dim IdToChange As Integer
    ''' <summary>
    ''' Creates the page with the same two starting points and one segment as the window
    ''' constructor, but leaves RefWindow, RefProj and rte unset.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()

        'these must be at the begining of the list so this is just to initialize the listbox and select the first point and create the first segment object i hope
        RouteDefinitionPoints.Add(New MasterPoint)
        RouteDefinitionPoints.Add(New MasterPoint)
        ' One segment for the two points, so segment 0 joins point 0 and point 1.
        RouteDefinitionSegments.Add(New MasterSegment)
    End Sub
    Public Sub New(ByVal BaseWindow As MainWindow)
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject

        'these must be at the begining of the list so this is just to initialize the listbox and select the first point and create the first segment object i hope
        RouteDefinitionPoints.Add(New MasterPoint)
        RouteDefinitionPoints.Add(New MasterPoint)
        RouteDefinitionSegments.Add(New MasterSegment)

        ' The Route is built from the starting lists here so the Loaded handler has a name to
        ' show.
        rte = New Route(RouteDefinitionPoints, RouteDefinitionSegments)
    End Sub
    Public Sub New(ByVal BaseWindow As MainWindow, ByVal routeFileName As String)
        InitializeComponent()
        RefWindow = BaseWindow
        RefProj = BaseWindow.ActiveProject

        ' The file is read into an XDocument and parsed by Route, and the page then edits the
        ' points and segments the Route reports instead of the blank starting pair.
        rte = New Route(FileFunctions.GetXDocumentFromFileName(routeFileName))
        RouteDefinitionPoints = rte.GetMasterPoints()
        RouteDefinitionSegments = rte.GetMasterSegments()
    End Sub
    Private Sub PageRouteEdit_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Binds the first rows, then enables only Add and hides the value panel until a row is
        ' picked and Edit is pressed.
        RouteList = UpdatedRouteList()
        lstRoute.ItemsSource = RouteList

        txtRouteName.Text = rte.Name

        btnAddPoint.IsEnabled = True
        btnApplyPoint.IsEnabled = False
        btnDelPoint.IsEnabled = False
        btnEditPoint.IsEnabled = False

        grdValues.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click
        ' A fresh Route is built from the current lists, so every edit made in the lists reaches
        ' the saved file.
        rte = New Route(RouteDefinitionPoints, RouteDefinitionSegments)
        rte.Name = txtRouteName.Text
        ' The lists hold project grid coordinates: this records the project CRS in the file, so a
        ' later projection change re-projects the route.
        rte.ApplyProjection(RefProj.ProjectCRS)
        ' The file is RouteFolder\name.xrte, so the typed route name becomes the file name and
        ' saving writes over any file already there with that name.
        rte.ToXmlDocument().Save(RefProj.RouteFolder & "\" & rte.Name & ".xrte")
        ' NewFiles tells the main window a route file was written; Cancel reports None and writes
        ' nothing.
        RefWindow.PageReturnEvent(PageResults.NewFiles)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        RefWindow.PageReturnEvent(PageResults.None)
    End Sub

    ''' <summary>
    ''' Builds the display rows: the first point, then for each later point i a segment row for
    ''' segment i-1 followed by a point row for point i. Example: points Vertex, Vertex, then one of
    ''' another type give four rows: point 0, point 1, segment 1, point 2. Segment 0 is hidden
    ''' because both of its ends are vertices. Point 2 sits at row 3 but carries 2 in Info03b.
    ''' </summary>
    Private Function UpdatedRouteList() As List(Of RouteListEntry)
        Dim ans As New List(Of RouteListEntry)
        ' An empty point list gives an empty row list.
        If RouteDefinitionPoints.Count >= 1 Then
            Dim tmp As RouteListEntry

            tmp = New RouteListEntry
            tmp.Info01Title = "Point:"
            tmp.Info01a = RouteDefinitionPoints(0).Type.ToString
            tmp.Info01b = RouteDefinitionPoints(0).Name.ToString
            tmp.Info02Title = "Coordinates:"
            tmp.Info02a = RouteDefinitionPoints(0).Easting.ToString
            tmp.Info02b = RouteDefinitionPoints(0).Northing.ToString
            tmp.Info03Title = "Radious:"
            tmp.Info03a = RouteDefinitionPoints(0).Radious.ToString
            ' The first point row carries index 0 in Info03b, which selection and edit code read
            ' back as the point index.
            tmp.Info03b = 0.ToString
            ans.Add(tmp)

            Dim tmp2 As RouteListEntry
            ' Point i reads segment i-1, so the segment list must hold at least one entry fewer
            ' than the point list.
            If RouteDefinitionSegments.Count >= 1 Then
                For i As Integer = 1 To RouteDefinitionPoints.Count - 1
                    tmp = New RouteListEntry
                    tmp.Info01Title = "Segment:"
                    tmp.Info01a = If(RouteDefinitionSegments(i - 1).IsArc, "Arc", "Line")
                    tmp.Info01b = ""
                    tmp.Info02Title = "Direction:"
                    tmp.Info02a = If(RouteDefinitionSegments(i - 1).IsArcClockwise, "Clockwise", "CounterClockwise")
                    tmp.Info02b = ""
                    tmp.Info03Title = "Radious:"
                    tmp.Info03a = RouteDefinitionSegments(i - 1).Radious.ToString
                    ' Segment rows carry the segment index i-1 and point rows the point index i,
                    ' so Info03b means a different list depending on Info01Title.
                    tmp.Info03b = CStr(i - 1)

                    tmp2 = New RouteListEntry
                    tmp2.Info01Title = "Point:"
                    tmp2.Info01a = RouteDefinitionPoints(i).Type.ToString
                    tmp2.Info01b = RouteDefinitionPoints(i).Name.ToString
                    tmp2.Info02Title = "Coordinates:"
                    tmp2.Info02a = RouteDefinitionPoints(i).Easting.ToString
                    tmp2.Info02b = RouteDefinitionPoints(i).Northing.ToString
                    tmp2.Info03Title = "Radious:"
                    tmp2.Info03a = RouteDefinitionPoints(i).Radious.ToString
                    tmp2.Info03b = CStr(i)
                    ' The segment row is added only when at least one of its two end points is not
                    ' a Vertex; the point row is always added.
                    If Not ((RouteDefinitionPoints(i).Type = MasterPoint.PointType.Vertex) And (RouteDefinitionPoints(i - 1).Type = MasterPoint.PointType.Vertex)) Then
                        ans.Add(tmp)
                    End If
                    ans.Add(tmp2)
                Next
            End If
        End If
        Return ans
    End Function

    ''' <summary>
    ''' call the Arc or Vertex Constructor and add it to the list after the last point 
    ''' </summary>
    Private Sub btnAddPoint_Click(sender As Object, e As RoutedEventArgs) Handles btnAddPoint.Click
        ' Appends a Vertex at 0,0 with radius 0 after the last point, plus a straight clockwise
        ' segment leading into it, which keeps the segment count one below the point count.
        Dim segp As New MasterPoint
        segp.Easting = 0.0
        segp.Northing = 0.0
        segp.Type = MasterPoint.PointType.Vertex
        segp.Radious = 0.0
        segp.Name = "New Vertex"
        RouteDefinitionPoints.Add(segp)

        Dim segv As New MasterSegment
        segv.IsArc = False
        segv.Radious = 0.0
        segv.IsArcClockwise = True
        RouteDefinitionSegments.Add(segv)

        RouteList = UpdatedRouteList()
        lstRoute.ItemsSource = RouteList
    End Sub

    Private Sub btnApplyPoint_Click(sender As Object, e As RoutedEventArgs) Handles btnApplyPoint.Click
        ' hasError becomes True when any field fails to parse, and nothing is changed unless it
        ' stays False. The point fields are checked only for a point row; a segment edit uses the
        ' radius alone.
        Dim hasError As Boolean = False
        ' The row kind is read from the title text, so "Point:" here must match what
        ' UpdatedRouteList writes. A row is selected here, because the panel opens only through
        ' Edit, which needs a selection.
        Dim isPointRow As Boolean = CType(lstRoute.SelectedItem, RouteListEntry).Info01Title = "Point:"
        'check values before doing anything
        Dim eastValue As Double
        If isPointRow AndAlso Not Double.TryParse(txtPointEast.Text, eastValue) Then
            hasError = True
            txtPointEast.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HBE, &H8C))
        Else
            txtPointEast.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HFF, &HFF))
        End If
        Dim northValue As Double
        If isPointRow AndAlso Not Double.TryParse(txtPointNorth.Text, northValue) Then
            hasError = True
            txtPointNorth.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HBE, &H8C))
        Else
            txtPointNorth.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HFF, &HFF))
        End If
        Dim radiusValue As Double
        ' The radius box is parsed for every row kind, so a segment being set to a line still
        ' needs a number there.
        If Not Double.TryParse(txtRadious.Text, radiusValue) Then
            hasError = True
            txtRadious.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HBE, &H8C))
        Else
            txtRadious.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HFF, &HFF))
        End If

        If hasError = False Then
            ' The first row's point always gets radius 0, whatever the box holds.
            If lstRoute.SelectedIndex = 0 Then
                ' Type is set from the combo position, so the cbxPointType items must follow the
                ' PointType order.
                RouteDefinitionPoints(0).Type = cbxPointType.SelectedIndex
                RouteDefinitionPoints(0).Name = txtPointName.Text
                RouteDefinitionPoints(0).Easting = eastValue
                RouteDefinitionPoints(0).Northing = northValue
                RouteDefinitionPoints(0).Radious = 0.0
            ElseIf CType(lstRoute.SelectedItem, RouteListEntry).Info01Title = "Point:" Then
                RouteDefinitionPoints(IdToChange).Type = cbxPointType.SelectedIndex
                RouteDefinitionPoints(IdToChange).Name = txtPointName.Text
                RouteDefinitionPoints(IdToChange).Easting = eastValue
                RouteDefinitionPoints(IdToChange).Northing = northValue
                ' The last point also has its radius forced to 0; other points take the parsed
                ' radius.
                If IdToChange = RouteDefinitionPoints.Count - 1 Then
                    RouteDefinitionPoints(IdToChange).Radious = 0.0
                Else
                    RouteDefinitionPoints(IdToChange).Radious = radiusValue
                End If
            Else
                ' Index 0 means line: only IsArc is cleared, and the stored radius and direction
                ' are left as they were.
                If cbxSegmentType.SelectedIndex = 0 Then
                    RouteDefinitionSegments(IdToChange).IsArc = False
                Else
                    ' The segment joins points IdToChange and IdToChange+1. Only chords shorter
                    ' than twice the radius are accepted, so points 10 apart need a radius above
                    ' 5. When the check fails, the radius box is marked and the sub exits with the
                    ' panel still open and the list unchanged.
                    If ValrelioMathLib.Geometry.Distance2D(RouteDefinitionPoints(IdToChange).Easting, RouteDefinitionPoints(IdToChange).Northing,
                       RouteDefinitionPoints(IdToChange + 1).Easting, RouteDefinitionPoints(IdToChange + 1).Northing) >= (radiusValue * 2.0) Then
                        hasError = True
                        txtRadious.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HBE, &H8C))
                        Exit Sub
                    End If
                    RouteDefinitionSegments(IdToChange).IsArc = True
                    RouteDefinitionSegments(IdToChange).Radious = If(cbxSegmentType.SelectedIndex = 0, 0, radiusValue)
                    ' Direction index 0 is clockwise, the same mapping Edit uses to fill
                    ' cbxArcDirection.
                    RouteDefinitionSegments(IdToChange).IsArcClockwise = (cbxArcDirection.SelectedIndex = 0)
                End If
            End If

            ' Only after a successful write is the panel hidden and the rows rebuilt; on a parse
            ' error it stays open with the failing boxes marked.
            grdValues.Visibility = System.Windows.Visibility.Collapsed
            btnApplyPoint.IsEnabled = False

            RouteList = UpdatedRouteList()
            lstRoute.ItemsSource = RouteList
        End If

    End Sub

    Private Sub btnDelPoint_Click(sender As Object, e As RoutedEventArgs) Handles btnDelPoint.Click
        'if the id selected is the first in the list just delete the first point
        If lstRoute.SelectedIndex = 0 Then
            RouteDefinitionPoints.RemoveAt(0)
            ' Removing the first point also removes the segment leaving it, keeping one segment
            ' fewer than points (none is left when it was the only point).
            If RouteDefinitionSegments.Count > 0 Then RouteDefinitionSegments.RemoveAt(0)
            RouteList = UpdatedRouteList()
            lstRoute.ItemsSource = RouteList
        Else
            'if a point row is selected then delete its point and the segment leading into it
            If CType(lstRoute.SelectedItem, RouteListEntry).Info01Title = "Point:" Then
                ' IdToChange is the point index the row carries (Info03b), which stays right when
                ' segment rows between vertices are hidden; segment id-1 is the one leading into it.
                Dim id As Integer = IdToChange
                ' Example with points 0 to 3: deleting point 2 removes segment 1. The segment that
                ' ran from point 2 to point 3 becomes segment 1 and now joins the former points 1
                ' and 3.
                RouteDefinitionPoints.RemoveAt(id)
                RouteDefinitionSegments.RemoveAt(id - 1)
                RouteList = UpdatedRouteList()
                lstRoute.ItemsSource = RouteList
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the value panel and shows either the point fields or the segment fields, depending on
    ''' the selected row, filled from the list entry that row stands for.
    ''' </summary>
    Private Sub btnEditPoint_Click(sender As Object, e As RoutedEventArgs) Handles btnEditPoint.Click
        grdValues.Visibility = System.Windows.Visibility.Visible
        btnApplyPoint.IsEnabled = True

        If lstRoute.SelectedIndex = 0 Then
            lblPointType.Visibility = System.Windows.Visibility.Visible
            lblPointName.Visibility = System.Windows.Visibility.Visible
            lblPointEast.Visibility = System.Windows.Visibility.Visible
            lblPointNorth.Visibility = System.Windows.Visibility.Visible
            lblSegmentType.Visibility = System.Windows.Visibility.Collapsed
            lblRadious.Visibility = System.Windows.Visibility.Visible
            lblSegmentDirection.Visibility = System.Windows.Visibility.Collapsed

            cbxPointType.Visibility = System.Windows.Visibility.Visible
            txtPointName.Visibility = System.Windows.Visibility.Visible
            txtPointEast.Visibility = System.Windows.Visibility.Visible
            txtPointNorth.Visibility = System.Windows.Visibility.Visible
            cbxSegmentType.Visibility = System.Windows.Visibility.Collapsed
            txtRadious.Visibility = System.Windows.Visibility.Visible
            cbxArcDirection.Visibility = System.Windows.Visibility.Collapsed

            ' The radius box is shown and filled for the first point even though Apply-point
            ' always stores 0 for it.
            cbxPointType.SelectedIndex = RouteDefinitionPoints(0).Type
            txtPointName.Text = RouteDefinitionPoints(0).Name
            txtPointEast.Text = RouteDefinitionPoints(0).Easting.ToString()
            txtPointNorth.Text = RouteDefinitionPoints(0).Northing.ToString()
            txtRadious.Text = RouteDefinitionPoints(0).Radious.ToString()
        Else
            Dim RLE As RouteListEntry = CType(lstRoute.SelectedItem, RouteListEntry)
            ' Info03b holds the index as text and is converted back here. The row position would
            ' be wrong once segment rows between vertices are hidden.
            Dim id As Integer = CType(RLE.Info03b, Integer)
            If RLE.Info01Title = "Point:" Then
                lblPointType.Visibility = System.Windows.Visibility.Visible
                lblPointName.Visibility = System.Windows.Visibility.Visible
                lblPointEast.Visibility = System.Windows.Visibility.Visible
                lblPointNorth.Visibility = System.Windows.Visibility.Visible
                lblSegmentType.Visibility = System.Windows.Visibility.Collapsed
                lblRadious.Visibility = System.Windows.Visibility.Visible
                lblSegmentDirection.Visibility = System.Windows.Visibility.Collapsed

                cbxPointType.Visibility = System.Windows.Visibility.Visible
                txtPointName.Visibility = System.Windows.Visibility.Visible
                txtPointEast.Visibility = System.Windows.Visibility.Visible
                txtPointNorth.Visibility = System.Windows.Visibility.Visible
                cbxSegmentType.Visibility = System.Windows.Visibility.Collapsed
                txtRadious.Visibility = System.Windows.Visibility.Visible
                cbxArcDirection.Visibility = System.Windows.Visibility.Collapsed

                cbxPointType.SelectedIndex = RouteDefinitionPoints(id).Type
                txtPointName.Text = RouteDefinitionPoints(id).Name
                txtPointEast.Text = RouteDefinitionPoints(id).Easting.ToString()
                txtPointNorth.Text = RouteDefinitionPoints(id).Northing.ToString()
                txtRadious.Text = RouteDefinitionPoints(id).Radious.ToString()
            Else
                lblPointType.Visibility = System.Windows.Visibility.Collapsed
                lblPointName.Visibility = System.Windows.Visibility.Collapsed
                lblPointEast.Visibility = System.Windows.Visibility.Collapsed
                lblPointNorth.Visibility = System.Windows.Visibility.Collapsed
                lblSegmentType.Visibility = System.Windows.Visibility.Visible
                lblRadious.Visibility = System.Windows.Visibility.Visible
                lblSegmentDirection.Visibility = System.Windows.Visibility.Visible

                cbxPointType.Visibility = System.Windows.Visibility.Collapsed
                txtPointName.Visibility = System.Windows.Visibility.Collapsed
                txtPointEast.Visibility = System.Windows.Visibility.Collapsed
                txtPointNorth.Visibility = System.Windows.Visibility.Collapsed
                cbxSegmentType.Visibility = System.Windows.Visibility.Visible
                txtRadious.Visibility = System.Windows.Visibility.Visible
                cbxArcDirection.Visibility = System.Windows.Visibility.Visible

                ' Line shows as index 0 and arc as 1; clockwise shows as 0 and counterclockwise as
                ' 1. Apply-point reads these positions back the same way.
                cbxSegmentType.SelectedIndex = If(RouteDefinitionSegments(id).IsArc, 1, 0)
                txtRadious.Text = RouteDefinitionSegments(id).Radious.ToString()
                cbxArcDirection.SelectedIndex = If(RouteDefinitionSegments(id).IsArcClockwise, 0, 1)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps IdToChange and the buttons in step with the selection, and hides the value panel on
    ''' any change so an open edit is dropped.
    ''' </summary>
    Private Sub lstRoute_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstRoute.SelectionChanged
        If lstRoute.SelectedIndex >= 0 Then
            Dim ce As RouteListEntry = CType(lstRoute.SelectedItem, RouteListEntry)
            IdToChange = CInt(ce.Info03b)
            btnAddPoint.IsEnabled = True
            btnApplyPoint.IsEnabled = False
            ' Delete is offered for point rows only; a segment goes away only together with its
            ' end point.
            btnDelPoint.IsEnabled = (ce.Info01Title = "Point:")
            btnEditPoint.IsEnabled = True

            grdValues.Visibility = System.Windows.Visibility.Collapsed
        Else
            ' Set to -1 when the selection is cleared, for example after ItemsSource is replaced
            ' with a rebuilt list.
            IdToChange = -1

            btnAddPoint.IsEnabled = True
            btnApplyPoint.IsEnabled = False
            btnDelPoint.IsEnabled = False
            btnEditPoint.IsEnabled = False

            grdValues.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Points in route order. The setter swaps in a whole list, which the file constructor uses.
    ''' </summary>
    Private _RouteDefinitionPoints As List(Of MasterPoint) = New List(Of MasterPoint)
    Property RouteDefinitionPoints As List(Of MasterPoint)
        Get
            Return _RouteDefinitionPoints
        End Get
        Set(ByVal Value As List(Of MasterPoint))
            _RouteDefinitionPoints = Value
        End Set
    End Property

    ''' <summary>
    ''' Segments, where entry k joins point k to point k+1.
    ''' </summary>
    Private _RouteDefinitionSegments As List(Of MasterSegment) = New List(Of MasterSegment)
    Property RouteDefinitionSegments As List(Of MasterSegment)
        Get
            Return _RouteDefinitionSegments
        End Get
        Set(ByVal Value As List(Of MasterSegment))
            _RouteDefinitionSegments = Value
        End Set
    End Property

End Class

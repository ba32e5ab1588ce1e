' Shows a DXF drawing as a pan-and-zoom plan view in WPF. A netDxf document is held in memory and
' its extent is measured. Each redraw paints the visible solids, lines, polylines, circles,
' ellipses and texts into a single DrawingVisual child. ScreenOffset and ScreenScale are the
' shared view state: DataToScreen reads them for every vertex, and fitting, wheel zoom and drag
' panning change them before calling DrawData. UpdateDataRange must run before ScaleToFit, because
' the fit and the initial offset both read the bounds it leaves in dataMin and dataMax.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports ValrelioMathLib
Imports netDxf
Public Class NetDxfViewModel
  Inherits FrameworkElement

  ''' <summary>
  ''' Lower-left and upper-right corners of the data extent, in drawing units, as filled by
  ''' UpdateDataRange.
  ''' </summary>
  Private dataMin As Point
  Private dataMax As Point
  ''' <summary>
  ''' Screen position where a left or middle press began; PanEnd measures the drag from here.
  ''' </summary>
  Private startPoint As Point
  ''' <summary>
  ''' Holds the single DrawingVisual that DrawData rebuilds on each redraw.
  ''' </summary>
  Private children As VisualCollection
  Private internalDxf As DxfDocument
  ''' <summary>
  ''' Data units per screen pixel, so larger values zoom out. It stays 0 until Loaded or a fit in
  ''' UpdateData sets it.
  ''' </summary>
  Private _ScreenScale As Double
  Public Property ScreenScale As Double
    Get
      Return _ScreenScale
    End Get
    Set(value As Double)
      _ScreenScale = value
    End Set
  End Property
  ''' <summary>
  ''' Data coordinate that maps to the control's top-left pixel.
  ''' </summary>
  Private _ScreenOffset As Point
  Public Property ScreenOffset() As Point
    Get
      Return _ScreenOffset
    End Get
    Set(value As Point)
      _ScreenOffset = value
    End Set
  End Property
  ''' <summary>
  ''' Size of the background rectangle painted by DrawData, kept in step with ActualHeight and
  ''' ActualWidth on load and resize.
  ''' </summary>
  Private _ControlHeight As Double
  Public Property ControlHeight() As Double
    Get
      Return _ControlHeight
    End Get
    Set(value As Double)
      _ControlHeight = value
    End Set
  End Property
  Private _ControlWidth As Double
  Public Property ControlWidth() As Double
    Get
      Return _ControlWidth
    End Get
    Set(value As Double)
      _ControlWidth = value
    End Set
  End Property
  Private _BackgroundColor As Color
  Public Property BackgroundColor() As Color
    Get
      Return _BackgroundColor
    End Get
    Set(value As Color)
      _BackgroundColor = value
    End Set
  End Property

  ''' <summary>
  ''' WPF asks for the visual children through this count and GetVisualChild, so the DrawingVisual
  ''' in children is what appears on screen.
  ''' </summary>
  Protected Overrides ReadOnly Property VisualChildrenCount As Integer
    Get
      Return children.Count
    End Get
  End Property
  Protected Overrides Function GetVisualChild(index As Integer) As Visual
    If index < 0 Or index >= children.Count Then
      Throw New ArgumentOutOfRangeException
    End If
    Return children(index)
  End Function
  ''' <summary>
  ''' Data Y grows upward, so the top-left corner pairs the minimum X with the maximum Y.
  ''' </summary>
  Public ReadOnly Property DataTopLeft As Point
    Get
      Return New Point(dataMin.X, dataMax.Y)
    End Get
  End Property
  ''' <summary>
  ''' Starts with a document holding only two coloured lines through the origin, each joining points
  ''' computed at range 1 and at opposite bearings. It keeps 100 by 100 and a black background until
  ''' Loaded supplies the real size.
  ''' </summary>
  Public Sub New()
    children = New VisualCollection(Me)
    internalDxf = New DxfDocument
    ' Drawing variables set the units to meters, angles to decimal degrees and the linear and
    ' angular display precisions.
    internalDxf.DrawingVariables.InsUnits = netDxf.Units.DrawingUnits.Meters
    internalDxf.DrawingVariables.LastSavedBy = "NavManager"
    internalDxf.DrawingVariables.TdCreate = Date.Now
    internalDxf.DrawingVariables.AUprec = 8
    internalDxf.DrawingVariables.LUprec = 4
    internalDxf.DrawingVariables.AUnits = netDxf.Units.AngleUnitType.DecimalDegrees
    Dim cLineX As New netDxf.Entities.Line
    Dim cLineY As New netDxf.Entities.Line
    Dim pX1 As Point3D = ValrelioMathLib.Geometry.RangeBearing(New Point3D(0, 0, 0), 1, Angles.DegRad(45))
    Dim pX2 As Point3D = ValrelioMathLib.Geometry.RangeBearing(New Point3D(0, 0, 0), 1, Angles.DegRad(-135))
    Dim pY1 As Point3D = ValrelioMathLib.Geometry.RangeBearing(New Point3D(0, 0, 0), 1, Angles.DegRad(-45))
    Dim pY2 As Point3D = ValrelioMathLib.Geometry.RangeBearing(New Point3D(0, 0, 0), 1, Angles.DegRad(135))
    cLineX.Color = New AciColor(Colors.Blue.R, Colors.Blue.G, Colors.Blue.B)
    cLineX.StartPoint = New Vector3(pX1.X, pX1.Y, pX1.Z)
    cLineX.EndPoint = New Vector3(pX2.X, pX2.Y, pX2.Z)
    cLineY.Color = New AciColor(Colors.Red.R, Colors.Red.G, Colors.Red.B)
    cLineY.StartPoint = New Vector3(pY1.X, pY1.Y, pY1.Z)
    cLineY.EndPoint = New Vector3(pY2.X, pY2.Y, pY2.Z)
    Dim crossList As New List(Of netDxf.Entities.EntityObject)
    crossList.Add(cLineX)
    crossList.Add(cLineY)
    internalDxf.AddEntity(crossList)
    dataMax = New Point
    dataMin = New Point
    startPoint = New Point
    ControlHeight = 100
    ControlWidth = 100
    BackgroundColor = Colors.Black
    ' Registers the layers of the two marker lines so their Layer.IsVisible checks in DrawData
    ' have a layer in the table.
    UpdateLayers()
  End Sub

  ''' <summary>
  ''' Throws away the old visual and draws everything again with the current offset and scale.
  ''' Entities on hidden layers are skipped, and entities too small on screen are culled: a line
  ''' must be longer than 1 pixel, a circle radius over 1 pixel, an ellipse's larger axis over 2
  ''' pixels, and a text height over 3 pixels.
  ''' </summary>
  Public Sub DrawData()
    If children IsNot Nothing Then children.Clear()
    children = New VisualCollection(Me)
    Dim dv As New DrawingVisual
    children.Add(dv)
    Using dc As DrawingContext = dv.RenderOpen()
      ' Paints the background first so every entity drawn afterwards sits on top of it.
      dc.DrawRectangle(New SolidColorBrush(BackgroundColor), Nothing, New Rect(0, 0, ControlWidth, ControlHeight))
      Dim col As SolidColorBrush
      For Each cSolid As netDxf.Entities.Solid In internalDxf.Solids
        If cSolid.Layer.IsVisible Then
          col = AciColorToSolidColorBrush(cSolid.Color)
          Dim lineSegCol As New List(Of LineSegment)
          ' The outline goes first, second, fourth, third and back to first, following the DXF
          ' solid corner order in which the third and fourth corners are swapped relative to a
          ' plain loop.
          lineSegCol.Add(New LineSegment(DataToScreen(cSolid.SecondVertex), True))
          lineSegCol.Add(New LineSegment(DataToScreen(cSolid.FourthVertex), True))
          lineSegCol.Add(New LineSegment(DataToScreen(cSolid.ThirdVertex), True))
          lineSegCol.Add(New LineSegment(DataToScreen(cSolid.FirstVertex), True))
          Dim pathFig As New PathFigure(DataToScreen(cSolid.FirstVertex), lineSegCol, True)
          Dim pathFigCol As New List(Of PathFigure)
          pathFigCol.Add(pathFig)
          Dim pathGeo As New PathGeometry(pathFigCol)
          ' The zero-width pen leaves the fill alone to show the solid.
          dc.DrawGeometry(col, New Pen(col, 0), pathGeo)
        End If
      Next
      For Each cLine As netDxf.Entities.Line In internalDxf.Lines
        If cLine.Layer.IsVisible Then
          If ValrelioMathLib.Geometry.Distance2D(cLine.StartPoint.X, cLine.StartPoint.Y, cLine.EndPoint.X, cLine.EndPoint.Y) / ScreenScale > 1 Then
            col = AciColorToSolidColorBrush(cLine.Color)
            dc.DrawLine(New Pen(col, 1), DataToScreen(cLine.StartPoint), DataToScreen(cLine.EndPoint))
          End If
        End If
      Next
      For Each cPolyline As netDxf.Entities.Polyline In internalDxf.Polylines
        If cPolyline.Layer.IsVisible Then
          col = AciColorToSolidColorBrush(cPolyline.Color)
          ' Draws each segment between consecutive vertices; with fewer than two vertices the loop
          ' runs zero times.
          For i As Integer = 0 To cPolyline.Vertexes.Count - 2
            dc.DrawLine(New Pen(col, 1), DataToScreen(cPolyline.Vertexes(i).Position), DataToScreen(cPolyline.Vertexes(i + 1).Position))
          Next
        End If
      Next
      For Each cCircle As netDxf.Entities.Circle In internalDxf.Circles
        If cCircle.Layer.IsVisible Then
          If cCircle.Radius / ScreenScale > 1 Then
            col = AciColorToSolidColorBrush(cCircle.Color)
            ' The screen radius is the data radius divided by the scale, so a radius of 5 at scale
            ' 0.5 is drawn 10 pixels wide.
            dc.DrawEllipse(Nothing, New Pen(col, 1), DataToScreen(cCircle.Center), cCircle.Radius / ScreenScale, cCircle.Radius / ScreenScale)
          End If
        End If
      Next
      For Each cEllipse As netDxf.Entities.Ellipse In internalDxf.Ellipses
        If cEllipse.Layer.IsVisible Then
          If Math.Max(cEllipse.MajorAxis, cEllipse.MinorAxis) / ScreenScale > 2 Then
            col = AciColorToSolidColorBrush(cEllipse.Color)
            ' The angle works out to minus the DXF rotation because screen Y points down: a
            ' counter-clockwise data rotation becomes clockwise on screen, where WPF's positive
            ' angles turn. The turn is about the ellipse's screen centre.
            dc.PushTransform(New RotateTransform(Angles.RadDeg(Angles.AngleFit1Pi(Angles.DegRad(90 - cEllipse.Rotation - 90))), DataToScreen(cEllipse.Center).X, DataToScreen(cEllipse.Center).Y))
            ' The axis values are halved to get the WPF radii, then divided by the scale to give
            ' pixels.
            dc.DrawEllipse(Nothing, New Pen(col, 1), DataToScreen(cEllipse.Center), cEllipse.MajorAxis / 2 / ScreenScale, cEllipse.MinorAxis / 2 / ScreenScale)
            ' Pop undoes the rotation so later entities are drawn unrotated.
            dc.Pop()
          End If
        End If
      Next
      For Each cText As netDxf.Entities.Text In internalDxf.Texts
        If cText.Layer.IsVisible Then
          If cText.Height / ScreenScale > 3 Then
            ' The text style's font family name is the only font information passed to WPF.
            Dim typeFace As New Typeface(cText.Style.FontFamilyName)
            Dim fcol As SolidColorBrush = AciColorToSolidColorBrush(cText.Color)
            ' The em size is the DXF text height converted to pixels, so a height of 2 at scale
            ' 0.5 renders at 4 pixels.
            Dim ftext As New FormattedText(cText.Value, Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, typeFace, cText.Height / ScreenScale, fcol)
            ' The text geometry is built at the origin only to measure its ink bounds; the
            ' alignment offsets below come from those bounds.
            Dim ftextGeo As Media.Geometry = ftext.BuildGeometry(New Point(0, 0))
            Dim scaleText As New ScaleTransform(cText.WidthFactor, 1)
            Dim translateText As New TranslateTransform
            ' Each case moves the text so its named anchor lands on the insertion point. Bottom
            ' and baseline cases lift the text by the ink's bottom edge (Top plus Height), middle
            ' cases by its vertical centre, and top cases by its top edge. Widths are multiplied
            ' by WidthFactor because this translation is applied after the horizontal scale. Any
            ' other alignment leaves the text's layout top-left at the insertion point.
            Select Case cText.Alignment
              Case netDxf.Entities.TextAlignment.BottomLeft, netDxf.Entities.TextAlignment.BaselineLeft
                translateText.X = 0
                translateText.Y = -(ftextGeo.Bounds.Height + ftextGeo.Bounds.Top)
              Case netDxf.Entities.TextAlignment.BottomCenter, netDxf.Entities.TextAlignment.BaselineCenter
                translateText.X = -(ftextGeo.Bounds.Width / 2) * cText.WidthFactor
                translateText.Y = -(ftextGeo.Bounds.Height + ftextGeo.Bounds.Top)
              Case netDxf.Entities.TextAlignment.BottomRight, netDxf.Entities.TextAlignment.BaselineRight
                translateText.X = -ftextGeo.Bounds.Width * cText.WidthFactor
                translateText.Y = -(ftextGeo.Bounds.Height + ftextGeo.Bounds.Top)
              Case netDxf.Entities.TextAlignment.MiddleLeft
                translateText.X = 0
                translateText.Y = -(ftextGeo.Bounds.Height / 2 + ftextGeo.Bounds.Top)
              Case netDxf.Entities.TextAlignment.MiddleCenter
                translateText.X = -(ftextGeo.Bounds.Width / 2) * cText.WidthFactor
                translateText.Y = -(ftextGeo.Bounds.Height / 2 + ftextGeo.Bounds.Top)
              Case netDxf.Entities.TextAlignment.MiddleRight
                translateText.X = -ftextGeo.Bounds.Width * cText.WidthFactor
                translateText.Y = -(ftextGeo.Bounds.Height / 2 + ftextGeo.Bounds.Top)
              Case netDxf.Entities.TextAlignment.TopLeft
                translateText.X = 0
                translateText.Y = -ftextGeo.Bounds.Top
              Case netDxf.Entities.TextAlignment.TopCenter
                translateText.X = -(ftextGeo.Bounds.Width / 2) * cText.WidthFactor
                translateText.Y = -ftextGeo.Bounds.Top
              Case netDxf.Entities.TextAlignment.TopRight
                translateText.X = -ftextGeo.Bounds.Width * cText.WidthFactor
                translateText.Y = -ftextGeo.Bounds.Top
              Case Else
                translateText.X = 0
                translateText.Y = 0
            End Select
            ' The transforms nest as rotate(translate(scale(point))): scale stretches the glyphs
            ' horizontally, translate applies the alignment shift, and rotate turns the text about
            ' its insertion point.
            dc.PushTransform(New RotateTransform(Angles.RadDeg(Angles.AngleFit1Pi(Angles.DegRad(90 - cText.Rotation - 90))), DataToScreen(cText.Position).X, DataToScreen(cText.Position).Y))
            dc.PushTransform(translateText)
            dc.PushTransform(scaleText)
            ' X is divided by WidthFactor because the innermost scale multiplies it back. With a
            ' factor of 2 and a screen X of 100, text drawn at 50 lands at 100.
            dc.DrawText(ftext, New Point(DataToScreen(cText.Position).X / cText.WidthFactor, DataToScreen(cText.Position).Y))
            dc.Pop()
            dc.Pop()
            ' Three pops balance the three pushes, so the next text starts from an untransformed
            ' context.
            dc.Pop()
          End If
        End If
      Next
    End Using
  End Sub

  ''' <summary>
  ''' Swaps in a new document, recomputes its extent and layer table and redraws. With FitToView
  ''' set, it first picks the scale that fits the whole extent and puts the data top-left at the
  ''' control's top-left. Otherwise the current view is kept.
  ''' </summary>
  Public Sub UpdateData(ByVal DxfDocument As DxfDocument, ByVal FitToView As Boolean)
    internalDxf = DxfDocument
    UpdateDataRange()
    UpdateLayers()
    If FitToView Then
      ScreenScale = ScaleToFit()
      ScreenOffset = New Point(dataMin.X, dataMax.Y)
    End If
    DrawData()
  End Sub
  ''' <summary>
  ''' Shifts by the offset, flips Y and divides by the scale. With offset (100, 200) and scale 0.5,
  ''' the data point (110, 190) maps to pixel (20, 20).
  ''' </summary>
  Private Function DataToScreen(dataPoint As Vector3) As Point
    Dim retPoint As New Point
    retPoint.X = (dataPoint.X - ScreenOffset.X) / ScreenScale
    retPoint.Y = (ScreenOffset.Y - dataPoint.Y) / ScreenScale
    Return retPoint
  End Function
  Private Function DataToScreen(dataPoint As Vector2) As Point
    Dim retPoint As New Point
    retPoint.X = (dataPoint.X - ScreenOffset.X) / ScreenScale
    retPoint.Y = (ScreenOffset.Y - dataPoint.Y) / ScreenScale
    Return retPoint
  End Function
  ''' <summary>
  ''' Inverse of DataToScreen: pixel (20, 20) with offset (100, 200) and scale 0.5 gives data point
  ''' (110, 190).
  ''' </summary>
  Private Function ScreenToData(screenPoint As Point) As Point
    Dim retPoint As New Point
    retPoint.X = screenPoint.X * ScreenScale + ScreenOffset.X
    retPoint.Y = ScreenOffset.Y - screenPoint.Y * ScreenScale
    Return retPoint
  End Function

  ''' <summary>
  ''' Returns data units per pixel large enough for both axes to fit. Data 500 by 100 in a 250 by
  ''' 200 control gives 2 and 0.5, and the larger value, 2, is chosen. Sizes below 1 pixel are
  ''' raised to 1 so an unmeasured control doesn't cause a division by zero.
  ''' </summary>
  Private Function ScaleToFit() As Double
    Dim screenSize As New Point
    Dim dataSize As New Point
    screenSize.X = If(RenderSize.Width < 1, 1, RenderSize.Width)
    screenSize.Y = If(RenderSize.Height < 1, 1, RenderSize.Height)
    dataSize.X = (dataMax.X - dataMin.X) / screenSize.X
    dataSize.Y = (dataMax.Y - dataMin.Y) / screenSize.Y
    Return Math.Max(dataSize.X, dataSize.Y)
  End Function
  ''' <summary>
  ''' NaN marks "no point yet": the first contribution seeds the box and later ones widen it. The
  ''' seed branch is needed because Math.Max and Math.Min return NaN when either argument is NaN. A
  ''' document with none of the six entity kinds leaves all four bounds NaN.
  ''' </summary>
  Private Sub UpdateDataRange()
    dataMax.X = Double.NaN
    dataMax.Y = Double.NaN
    dataMin.X = Double.NaN
    dataMin.Y = Double.NaN
    For Each cSolid As netDxf.Entities.Solid In internalDxf.Solids
      If Double.IsNaN(dataMax.X) Then
        dataMax.X = Math.Max(cSolid.FirstVertex.X, cSolid.SecondVertex.X)
        dataMax.X = Math.Max(dataMax.X, cSolid.ThirdVertex.X)
        dataMax.X = Math.Max(dataMax.X, cSolid.FourthVertex.X)
        dataMax.Y = Math.Max(cSolid.FirstVertex.Y, cSolid.SecondVertex.Y)
        dataMax.Y = Math.Max(dataMax.Y, cSolid.ThirdVertex.Y)
        dataMax.Y = Math.Max(dataMax.Y, cSolid.FourthVertex.Y)

        dataMin.X = Math.Min(cSolid.FirstVertex.X, cSolid.SecondVertex.X)
        dataMin.X = Math.Min(dataMin.X, cSolid.ThirdVertex.X)
        dataMin.X = Math.Min(dataMin.X, cSolid.FourthVertex.X)
        dataMin.Y = Math.Min(cSolid.FirstVertex.Y, cSolid.SecondVertex.Y)
        dataMin.Y = Math.Min(dataMin.Y, cSolid.ThirdVertex.Y)
        dataMin.Y = Math.Min(dataMin.Y, cSolid.FourthVertex.Y)
      Else
        dataMax.X = Math.Max(dataMax.X, cSolid.FirstVertex.X)
        dataMax.X = Math.Max(dataMax.X, cSolid.SecondVertex.X)
        dataMax.X = Math.Max(dataMax.X, cSolid.ThirdVertex.X)
        dataMax.X = Math.Max(dataMax.X, cSolid.FourthVertex.X)
        dataMax.Y = Math.Max(dataMax.Y, cSolid.FirstVertex.Y)
        dataMax.Y = Math.Max(dataMax.Y, cSolid.SecondVertex.Y)
        dataMax.Y = Math.Max(dataMax.Y, cSolid.ThirdVertex.Y)
        dataMax.Y = Math.Max(dataMax.Y, cSolid.FourthVertex.Y)
        dataMin.X = Math.Min(dataMin.X, cSolid.FirstVertex.X)
        dataMin.X = Math.Min(dataMin.X, cSolid.SecondVertex.X)
        dataMin.X = Math.Min(dataMin.X, cSolid.ThirdVertex.X)
        dataMin.X = Math.Min(dataMin.X, cSolid.FourthVertex.X)
        dataMin.Y = Math.Min(dataMin.Y, cSolid.FirstVertex.Y)
        dataMin.Y = Math.Min(dataMin.Y, cSolid.SecondVertex.Y)
        dataMin.Y = Math.Min(dataMin.Y, cSolid.ThirdVertex.Y)
        dataMin.Y = Math.Min(dataMin.Y, cSolid.FourthVertex.Y)
      End If
    Next
    For Each cLine As netDxf.Entities.Line In internalDxf.Lines
      If Double.IsNaN(dataMax.X) Then
        dataMax.X = Math.Max(cLine.StartPoint.X, cLine.EndPoint.X)
        dataMax.Y = Math.Max(cLine.StartPoint.Y, cLine.EndPoint.Y)
        dataMin.X = Math.Min(cLine.StartPoint.X, cLine.EndPoint.X)
        dataMin.Y = Math.Min(cLine.StartPoint.Y, cLine.EndPoint.Y)
      Else
        dataMax.X = Math.Max(dataMax.X, cLine.StartPoint.X)
        dataMax.X = Math.Max(dataMax.X, cLine.EndPoint.X)
        dataMax.Y = Math.Max(dataMax.Y, cLine.StartPoint.Y)
        dataMax.Y = Math.Max(dataMax.Y, cLine.EndPoint.Y)
        dataMin.X = Math.Min(dataMin.X, cLine.StartPoint.X)
        dataMin.X = Math.Min(dataMin.X, cLine.EndPoint.X)
        dataMin.Y = Math.Min(dataMin.Y, cLine.StartPoint.Y)
        dataMin.Y = Math.Min(dataMin.Y, cLine.EndPoint.Y)
      End If
    Next
    For Each cPolyline As netDxf.Entities.Polyline In internalDxf.Polylines
      For i As Integer = 0 To cPolyline.Vertexes.Count - 1
        If Double.IsNaN(dataMax.X) Then
          dataMax.X = cPolyline.Vertexes(i).Position.X
          dataMax.Y = cPolyline.Vertexes(i).Position.Y
          dataMin.X = cPolyline.Vertexes(i).Position.X
          dataMin.Y = cPolyline.Vertexes(i).Position.Y
        Else
          dataMax.X = Math.Max(dataMax.X, cPolyline.Vertexes(i).Position.X)
          dataMax.Y = Math.Max(dataMax.Y, cPolyline.Vertexes(i).Position.Y)
          dataMin.X = Math.Min(dataMin.X, cPolyline.Vertexes(i).Position.X)
          dataMin.Y = Math.Min(dataMin.Y, cPolyline.Vertexes(i).Position.Y)
        End If
      Next
    Next
    For Each cCircle As netDxf.Entities.Circle In internalDxf.Circles
      If Double.IsNaN(dataMax.X) Then
        dataMax.X = cCircle.Center.X + cCircle.Radius
        dataMax.Y = cCircle.Center.Y + cCircle.Radius
        dataMin.X = cCircle.Center.X - cCircle.Radius
        dataMin.Y = cCircle.Center.Y - cCircle.Radius
      Else
        dataMax.X = Math.Max(dataMax.X, cCircle.Center.X + cCircle.Radius)
        dataMax.Y = Math.Max(dataMax.Y, cCircle.Center.Y + cCircle.Radius)
        dataMin.X = Math.Min(dataMin.X, cCircle.Center.X - cCircle.Radius)
        dataMin.Y = Math.Min(dataMin.Y, cCircle.Center.Y - cCircle.Radius)
      End If
    Next
    For Each cEllipse As netDxf.Entities.Ellipse In internalDxf.Ellipses
      ' The ellipse reaches out by its larger axis value in every direction from its centre.
      Dim rad As Double = Math.Max(cEllipse.MajorAxis, cEllipse.MinorAxis)
      If Double.IsNaN(dataMax.X) Then
        dataMax.X = cEllipse.Center.X + rad
        dataMax.Y = cEllipse.Center.Y + rad
        dataMin.X = cEllipse.Center.X - rad
        dataMin.Y = cEllipse.Center.Y - rad
      Else
        dataMax.X = Math.Max(dataMax.X, cEllipse.Center.X + rad)
        dataMax.Y = Math.Max(dataMax.Y, cEllipse.Center.Y + rad)
        dataMin.X = Math.Min(dataMin.X, cEllipse.Center.X - rad)
        dataMin.Y = Math.Min(dataMin.Y, cEllipse.Center.Y - rad)
      End If
    Next
    For Each cText As netDxf.Entities.Text In internalDxf.Texts
      ' Text extent is estimated as height times character count in every direction, so height 2
      ' with three characters reaches 6 units around the insertion point.
      Dim rad As Double = cText.Height * cText.Value.Count
      If Double.IsNaN(dataMax.X) Then
        dataMax.X = cText.Position.X + rad
        dataMax.Y = cText.Position.Y + rad
        dataMin.X = cText.Position.X - rad
        dataMin.Y = cText.Position.Y - rad
      Else
        dataMax.X = Math.Max(dataMax.X, cText.Position.X + rad)
        dataMax.Y = Math.Max(dataMax.Y, cText.Position.Y + rad)
        dataMin.X = Math.Min(dataMin.X, cText.Position.X - rad)
        dataMin.Y = Math.Min(dataMin.Y, cText.Position.Y - rad)
      End If
    Next
  End Sub
  ''' <summary>
  ''' On first load, takes the real size, measures the data and fits it into view before the first
  ''' real draw.
  ''' </summary>
  Private Sub PlanViewDxf_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    ControlHeight = Me.ActualHeight
    ControlWidth = Me.ActualWidth
    UpdateDataRange()
    UpdateLayers()
    ScreenScale = ScaleToFit()
    ScreenOffset = New Point(dataMin.X, dataMax.Y)

    DrawData()
  End Sub
  ''' <summary>
  ''' Resizing only updates the background size and redraws. Scale and offset are unchanged, so the
  ''' view shows more or less of the drawing rather than refitting.
  ''' </summary>
  Private Sub DxfViewModel_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    ControlHeight = Me.ActualHeight
    ControlWidth = Me.ActualWidth
    DrawData()
  End Sub
  ''' <summary>
  ''' The default ACI colour is drawn white on an exactly black background and black otherwise, so
  ''' it stays visible. Every other colour uses its RGB values.
  ''' </summary>
  Private Function AciColorToSolidColorBrush(ByVal value As AciColor) As SolidColorBrush
    Dim retBrush As SolidColorBrush
    If value.Equals(netDxf.AciColor.Default) Then
      If Me.BackgroundColor = Colors.Black Then
        retBrush = New SolidColorBrush(Colors.White)
      Else
        retBrush = New SolidColorBrush(Colors.Black)
      End If
    Else
      retBrush = New SolidColorBrush(Color.FromRgb(value.R, value.G, value.B))
    End If
    Return retBrush
  End Function
  ''' <summary>
  ''' Adds each entity's layer to the document's layer table if it is not already there, covering
  ''' the six entity kinds that DrawData renders.
  ''' </summary>
  Private Sub UpdateLayers()
    For Each cSolid As netDxf.Entities.Solid In internalDxf.Solids
      If Not internalDxf.Layers.Contains(cSolid.Layer) Then internalDxf.Layers.Add(cSolid.Layer)
    Next

    For Each cLine As netDxf.Entities.Line In internalDxf.Lines
      If Not internalDxf.Layers.Contains(cLine.Layer) Then internalDxf.Layers.Add(cLine.Layer)
    Next

    For Each cPolyine As netDxf.Entities.Polyline In internalDxf.Polylines
      If Not internalDxf.Layers.Contains(cPolyine.Layer) Then internalDxf.Layers.Add(cPolyine.Layer)
    Next

    For Each cCircle As netDxf.Entities.Circle In internalDxf.Circles
      If Not internalDxf.Layers.Contains(cCircle.Layer) Then internalDxf.Layers.Add(cCircle.Layer)
    Next

    For Each cEllipse As netDxf.Entities.Ellipse In internalDxf.Ellipses
      If Not internalDxf.Layers.Contains(cEllipse.Layer) Then internalDxf.Layers.Add(cEllipse.Layer)
    Next

    For Each cText As netDxf.Entities.Text In internalDxf.Texts
      If Not internalDxf.Layers.Contains(cText.Layer) Then internalDxf.Layers.Add(cText.Layer)
    Next
  End Sub
  ''' <summary>
  ''' Wheel up multiplies the scale by 0.75 to zoom in; wheel down divides by 0.75 to zoom out. The
  ''' offset is moved by the cursor position times the scale change, so the data point under the
  ''' cursor stays put. At cursor (100, 50) with the scale going from 1 to 0.75, offset X grows by
  ''' 25 and offset Y shrinks by 12.5.
  ''' </summary>
  Private Sub PlanViewDxf_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.MouseWheel
    Dim newScreenScale As Double
    If e.Delta > 0 Then
      newScreenScale = ScreenScale * 0.75
    Else
      newScreenScale = ScreenScale / 0.75
    End If

    Dim mouseWheelPosition As New Point
    Dim oldSPos As New Point
    Dim newSPos As New Point
    Dim newScreenOffset As New Point
    mouseWheelPosition = e.GetPosition(Me)
    oldSPos.X = mouseWheelPosition.X * ScreenScale
    oldSPos.Y = mouseWheelPosition.Y * ScreenScale
    newSPos.X = mouseWheelPosition.X * newScreenScale
    newSPos.Y = mouseWheelPosition.Y * newScreenScale
    newScreenOffset.X = ScreenOffset.X - (newSPos.X - oldSPos.X)
    newScreenOffset.Y = ScreenOffset.Y + (newSPos.Y - oldSPos.Y)
    ScreenOffset = newScreenOffset
    ScreenScale = newScreenScale
    DrawData()
  End Sub
  ''' <summary>
  ''' Only left and middle presses start a pan; other buttons are ignored.
  ''' </summary>
  Private Sub PlanViewDxf_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
    If e.ChangedButton = MouseButton.Middle Or e.ChangedButton = MouseButton.Left Then
      startPoint = e.GetPosition(Me)
    End If
  End Sub
  ''' <summary>
  ''' The pan is applied once, on release. Mouse moves during the drag don't redraw.
  ''' </summary>
  Private Sub PlanViewDxf_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
    If e.ChangedButton = MouseButton.Middle Or e.ChangedButton = MouseButton.Left Then
      PanEnd(startPoint, e.GetPosition(Me))
    End If
  End Sub
  Private Sub PlanViewDxf_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
    If e.MiddleButton = MouseButtonState.Pressed Or e.LeftButton = MouseButtonState.Pressed Then
      PanEnd(startPoint, e.GetPosition(Me))
      ' The pan so far is applied, so a release after coming back in pans only from here.
      startPoint = e.GetPosition(Me)
    End If
  End Sub
  ''' <summary>
  ''' Moves the offset against the drag, measured in data units, so the drawing follows the cursor.
  ''' A 10-pixel drag to the right at scale 2 lowers offset X by 20. A downward drag raises offset Y
  ''' because screen Y is flipped.
  ''' </summary>
  Private Sub PanEnd(ByVal FromPoint As Point, ByVal ToPoint As Point)
    Dim newScreenOffset As New Point
    newScreenOffset.X = ScreenOffset.X - (ToPoint.X - FromPoint.X) * ScreenScale
    newScreenOffset.Y = ScreenOffset.Y + (ToPoint.Y - FromPoint.Y) * ScreenScale
    ScreenOffset = newScreenOffset
    DrawData()
  End Sub
End Class

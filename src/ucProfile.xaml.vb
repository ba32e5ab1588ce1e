''' <summary>
''' Chart model for a profile: each value is plotted against its position in the list, starting at
''' 0.
''' </summary>
Public Class ProfileViewModel

    Property Model As OxyPlot.PlotModel

    ''' <summary>
    ''' Fixed sample points let the chart show something before UpdateSeries is first called.
    ''' </summary>
    Public Sub New()
        ' Create the model and set it to the 
        ' Model property
        Me.Model = New OxyPlot.PlotModel()

        ' Create a line series and add some sample data points
        Dim lineSeries As New OxyPlot.Series.LineSeries()
        lineSeries.MarkerType = OxyPlot.MarkerType.None
        lineSeries.Points.Add(New OxyPlot.DataPoint(0, 0))
        lineSeries.Points.Add(New OxyPlot.DataPoint(10, 18))
        lineSeries.Points.Add(New OxyPlot.DataPoint(20, 12))
        lineSeries.Points.Add(New OxyPlot.DataPoint(30, 8))
        lineSeries.Points.Add(New OxyPlot.DataPoint(40, 15))
        lineSeries.Color = OxyPlot.OxyColors.Blue


        ' Add the series to the model's Series Collection
        Me.Model.Series.Add(lineSeries)
    End Sub

    ''' <summary>
    ''' A new model replaces the old one, so earlier series and axes are dropped rather than
    ''' appended to.
    ''' </summary>
    Public Sub UpdateSeries(ByVal Values As List(Of Double), ByVal axisDecimal As Integer)
        ' Create the model and set it to the 
        ' Model property
        Me.Model = New OxyPlot.PlotModel()
        ' Example: axisDecimal 3 gives "0.000"; 0 or a negative number gives "0".
        Dim axisFormat As String = "0"
        If axisDecimal > 0 Then
            axisFormat &= "."
            For i As Integer = 1 To axisDecimal
                axisFormat &= "0"
            Next
        End If

        ' This axis sits on the left, so it formats the values; the horizontal axis stays the list
        ' index.
        Dim xAxis As New OxyPlot.Axes.LinearAxis()
        xAxis.Position = OxyPlot.Axes.AxisPosition.Left
        xAxis.StringFormat = axisFormat


        ' Create a line series and add the data points
        Dim lineSeries As New OxyPlot.Series.LineSeries()
        lineSeries.MarkerType = OxyPlot.MarkerType.None
        ' The tracker snaps to real samples instead of showing values between them.
        lineSeries.CanTrackerInterpolatePoints = False
        lineSeries.Color = OxyPlot.OxyColors.Blue

        ' An empty list yields the axis with no points.
        For i As Integer = 0 To Values.Count - 1
            lineSeries.Points.Add(New OxyPlot.DataPoint(i, Values(i)))
        Next

        ' Add the series to the model's Series Collection
        Me.Model.Axes.Add(xAxis)
        Me.Model.Series.Add(lineSeries)
    End Sub

    Public Sub UpdateSeries(ByVal Values As List(Of Date))
        ' Create the model and set it to the 
        ' Model property
        Me.Model = New OxyPlot.PlotModel()
        
        Dim xAxis As New OxyPlot.Axes.DateTimeAxis()
        xAxis.Position = OxyPlot.Axes.AxisPosition.Left
        xAxis.StringFormat = "yyyy-MM-dd HH:mm:ss"

        ' Create a line series and add the data points
        Dim lineSeries As New OxyPlot.Series.LineSeries()
        lineSeries.MarkerType = OxyPlot.MarkerType.None
        lineSeries.CanTrackerInterpolatePoints = False
        lineSeries.Color = OxyPlot.OxyColors.Blue

        For i As Integer = 0 To Values.Count - 1
            ' Dates are converted to OxyPlot's numeric form so the left DateTimeAxis can label
            ' them as timestamps.
            lineSeries.Points.Add(New OxyPlot.DataPoint(i, OxyPlot.Axes.DateTimeAxis.ToDouble(Values(i))))
        Next

        ' Add the series to the model's Series Collection
        Me.Model.Axes.Add(xAxis)
        Me.Model.Series.Add(lineSeries)
    End Sub

End Class

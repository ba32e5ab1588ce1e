Imports System.Globalization
Imports System.Text

''' <summary>Writes tracks as one CSV text: a row per fix, the chosen columns in order.</summary>
Public Class FilesToCsv
    Private Shared ReadOnly InvCult As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>The values a column can hold.</summary>
    Public Enum AvailableValues
        ''' <summary>The track's name.</summary>
        TrackName
        ''' <summary>The fix time, formatted by a date pattern.</summary>
        Time
        EventNumber
        ''' <summary>Grid easting (Position X).</summary>
        PosX
        ''' <summary>Grid northing (Position Y).</summary>
        PosY
        ''' <summary>Elevation (Position Z).</summary>
        PosZ
        ''' <summary>KP: metres when IsMetric, else kilometres.</summary>
        Kp
        ''' <summary>DCC, the distance across the route.</summary>
        Dcc
        ''' <summary>Heading in degrees.</summary>
        Heading
        ''' <summary>Towed fish offset across the track.</summary>
        FishOffset
        ''' <summary>Towed fish layback.</summary>
        FishLayback
        ''' <summary>Towed fish height.</summary>
        FishHeight
    End Enum

    ''' <summary>One column: its value, its .NET format and, for KP, the unit.</summary>
    Public Class FormattedField
        Public Property FormatString As String
        ''' <summary>True gives KP in metres, False in kilometres; other columns ignore it.</summary>
        Public Property IsMetric As Boolean
        Public Property Value As AvailableValues
    End Class

    Public Class ExportArguments
        Public Property FieldSeparator As Char
        Public Property AddHeaderLine As Boolean
        ''' <summary>The .xnav documents, written in this order.</summary>
        Public Property TrackFiles As List(Of XDocument)
        Public Property Fields As List(Of FormattedField)
    End Class

    ''' <summary>The whole CSV text, lines ended by CR LF, numbers in the invariant culture.</summary>
    Public Function GetCsvDocumentsAsync(args As ExportArguments) As Task(Of String)
        Return Task.Run(Function() GetCsvDocument(args))
    End Function

    Private Function GetCsvDocument(args As ExportArguments) As String
        Dim sb As New StringBuilder
        Dim sep As String = args.FieldSeparator
        If args.AddHeaderLine Then
            sb.Append(String.Join(sep, args.Fields.Select(Function(f) Caption(f)))).Append(vbCrLf)
        End If
        For Each doc As XDocument In args.TrackFiles
            Dim track As New TrackLine(doc)
            For Each p As TrackPoint In track.Points
                sb.Append(String.Join(sep, args.Fields.Select(Function(f) FieldText(f, track, p)))).Append(vbCrLf)
            Next
        Next
        Return sb.ToString
    End Function

    Private Shared Function Caption(f As FormattedField) As String
        Select Case f.Value
            Case AvailableValues.TrackName : Return "Track name"
            Case AvailableValues.Time : Return "Time"
            Case AvailableValues.EventNumber : Return "Event number"
            Case AvailableValues.PosX : Return "Position X"
            Case AvailableValues.PosY : Return "Position Y"
            Case AvailableValues.PosZ : Return "Position Z"
            Case AvailableValues.Kp : Return If(f.IsMetric, "KP (m)", "KP (km)")
            Case AvailableValues.Dcc : Return "DCC"
            Case AvailableValues.Heading : Return "Heading"
            Case AvailableValues.FishOffset : Return "Fish offset"
            Case AvailableValues.FishLayback : Return "Fish layback"
            Case Else : Return "Fish height"
        End Select
    End Function

    Private Shared Function FieldText(f As FormattedField, track As TrackLine, p As TrackPoint) As String
        Dim number As Double
        Select Case f.Value
            Case AvailableValues.TrackName : Return track.Name
            Case AvailableValues.Time : Return p.Time.ToString(f.FormatString, InvCult)
            Case AvailableValues.EventNumber : number = p.EventNumber
            Case AvailableValues.PosX : number = p.Position.X
            Case AvailableValues.PosY : number = p.Position.Y
            Case AvailableValues.PosZ : number = p.Position.Z
            Case AvailableValues.Kp : number = If(f.IsMetric, p.MetricKP, p.MetricKP / 1000)
            Case AvailableValues.Dcc : number = p.DCC
            Case AvailableValues.Heading : number = p.Heading
            Case AvailableValues.FishOffset : number = p.FishOffset
            Case AvailableValues.FishLayback : number = p.FishLayback
            Case Else : number = p.FishHeight
        End Select
        Return number.ToString(f.FormatString, InvCult)
    End Function
End Class

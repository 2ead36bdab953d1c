' Stand-in for System.Windows.Forms.DataVisualization.Charting, written for this project: Mono's own
' DataVisualization throws NotImplementedException when a Series or ChartArea is added, and no
' package served for net48 brings a chart. It holds only the members that Form1 uses and draws each
' series as a line, all series on one pair of axes, with the series names above the plot.

''' <summary>A control that draws its series as lines over the first chart area's axes.</summary>
Public Class Chart
    Inherits Control

    Private Shared ReadOnly Colours As Color() = {Color.RoyalBlue, Color.DarkOrange, Color.ForestGreen, Color.Crimson, Color.MediumPurple, Color.Teal}

    Public ReadOnly Property Series As SeriesCollection
    Public ReadOnly Property ChartAreas As New Collection(Of ChartArea)

    Public Sub New()
        Series = New SeriesCollection(Me)
        DoubleBuffered = True
        BackColor = Color.White
        ResizeRedraw = True
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        Dim plot As New Rectangle(60, 24, Width - 80, Height - 48)
        If plot.Width < 10 OrElse plot.Height < 10 Then Return

        ' Legend: each series name in its colour, across the top.
        Dim x As Single = plot.Left
        For i As Integer = 0 To Series.Count - 1
            Using b As New SolidBrush(Colours(i Mod Colours.Length))
                g.DrawString(Series(i).Name, Font, b, x, 4)
            End Using
            x += g.MeasureString(Series(i).Name, Font).Width + 12
        Next

        ' Axis ranges: X from AxisX.Minimum where it is set, else from the data; Y from the data and 0.
        Dim xMin As Double = Double.MaxValue, xMax As Double = Double.MinValue
        Dim yMin As Double = 0, yMax As Double = 0
        For Each s As Series In Series
            For Each p As DataPoint In s.Points
                If p.IsEmpty Then Continue For
                xMin = Math.Min(xMin, p.XValue) : xMax = Math.Max(xMax, p.XValue)
                yMin = Math.Min(yMin, p.YValues(0)) : yMax = Math.Max(yMax, p.YValues(0))
            Next
        Next
        If ChartAreas.Count > 0 AndAlso Not Double.IsNaN(ChartAreas(0).AxisX.Minimum) Then xMin = ChartAreas(0).AxisX.Minimum
        If xMax < xMin Then xMin = 0 : xMax = 1
        If xMax = xMin Then xMax = xMin + 1
        If yMax = yMin Then yMax = yMin + 1

        g.DrawRectangle(Pens.Gray, plot)
        g.DrawString(yMax.ToString("0.#"), Font, Brushes.Black, 2, plot.Top)
        g.DrawString(yMin.ToString("0.#"), Font, Brushes.Black, 2, plot.Bottom - Font.Height)
        g.DrawString(xMin.ToString("0.#"), Font, Brushes.Black, plot.Left, plot.Bottom + 2)
        g.DrawString(xMax.ToString("0.#"), Font, Brushes.Black, plot.Right - 30, plot.Bottom + 2)

        ' Each series is a line; an empty point breaks it.
        For i As Integer = 0 To Series.Count - 1
            Using pen As New Pen(Colours(i Mod Colours.Length), 2)
                Dim last As PointF? = Nothing
                For Each p As DataPoint In Series(i).Points
                    If p.IsEmpty Then
                        last = Nothing
                        Continue For
                    End If
                    Dim pt As New PointF(CSng(plot.Left + (p.XValue - xMin) / (xMax - xMin) * plot.Width),
                                         CSng(plot.Bottom - (p.YValues(0) - yMin) / (yMax - yMin) * plot.Height))
                    If last.HasValue Then g.DrawLine(pen, last.Value, pt)
                    last = pt
                Next
            End Using
        Next
    End Sub
End Class

Public Class SeriesCollection
    Inherits Collection(Of Series)

    Private ReadOnly owner As Chart

    Friend Sub New(owner As Chart)
        Me.owner = owner
    End Sub

    Default Public Overloads ReadOnly Property Item(name As String) As Series
        Get
            For Each s As Series In Me
                If s.Name = name Then Return s
            Next
            Throw New ArgumentException("No series named " & name)
        End Get
    End Property

    Protected Overrides Sub InsertItem(index As Integer, item As Series)
        item.Points.Owner = owner
        MyBase.InsertItem(index, item)
        owner.Invalidate()
    End Sub
End Class

Public Class Series
    Public Property Name As String
    Public ReadOnly Property Points As New DataPointCollection

    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class

''' <summary>A series' points; every change redraws the chart that holds the series.</summary>
Public Class DataPointCollection
    Inherits Collection(Of DataPoint)

    Friend Owner As Chart

    Public Sub AddXY(xValue As Double, yValue As Double)
        Add(New DataPoint(xValue, yValue))
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As DataPoint)
        MyBase.InsertItem(index, item)
        Owner?.Invalidate()
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        MyBase.RemoveItem(index)
        Owner?.Invalidate()
    End Sub

    Protected Overrides Sub ClearItems()
        MyBase.ClearItems()
        Owner?.Invalidate()
    End Sub
End Class

Public Class DataPoint
    Public Property XValue As Double
    Public Property YValues As Double()
    Public Property IsEmpty As Boolean

    Public Sub New(xValue As Double, yValue As Double)
        Me.XValue = xValue
        YValues = {yValue}
    End Sub
End Class

Public Class ChartArea
    Public ReadOnly Property AxisX As New Axis

    ''' <summary>
    ''' The axes are worked out from the points at each drawing, and every change of the points
    ''' redraws, so there is nothing left to do here.
    ''' </summary>
    Public Sub RecalculateAxesScale()
    End Sub
End Class

Public Class Axis
    ''' <summary>NaN while automatic: the axis then starts at the smallest X value.</summary>
    Public Property Minimum As Double = Double.NaN
End Class

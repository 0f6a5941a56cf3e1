' STAND-IN: a small replacement for the framework's System.Windows.Forms.DataVisualization chart,
' whose Chart throws NotImplementedException under Mono. Built and referenced instead of the
' framework assembly only where the build is not on Windows. It holds just the members that
' MonitorPC's Form1 uses, and paints the series (area and line) against the axis ranges, with the
' legend at the top, the Y title and the X labels.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace System.Windows.Forms.DataVisualization.Charting

    Public Enum SeriesChartType
        Line = 3
        Area = 13
    End Enum

    Public Enum ChartValueType
        Auto = 0
        DateTime = 8
    End Enum

    Public Enum DateTimeIntervalType
        Auto = 0
        Seconds = 8
    End Enum

    Public Enum Docking
        Top = 0
        Right = 1
    End Enum

    ''' <summary>Collection whose elements can also be found by name.</summary>
    Public Class NamedCollection(Of T As Class)
        Inherits Collection(Of T)

        Friend Proprietario As Chart

        Default Public Overloads ReadOnly Property Item(name As String) As T
            Get
                Dim nome = GetType(T).GetProperty("Name")
                For Each elemento In Me
                    If CStr(nome.GetValue(elemento)) = name Then Return elemento
                Next
                Throw New ArgumentException("No element named '" & name & "'.")
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            Dim serie = TryCast(item, Series)
            If serie IsNot Nothing Then serie.Points.Proprietario = Proprietario
            Proprietario?.Invalidate()
        End Sub
    End Class

    Public Class Grid
        Public Property LineColor As Color = Color.Black
    End Class

    Public Class LabelStyle
        Public Property Format As String = ""
    End Class

    Public Class Axis
        Public Property Minimum As Double = Double.NaN
        ''' <summary>NaN means automatic: up to the largest point.</summary>
        Public Property Maximum As Double = Double.NaN
        Public Property Interval As Double
        Public Property IntervalType As DateTimeIntervalType = DateTimeIntervalType.Auto
        Public Property Title As String = ""
        Public ReadOnly Property LabelStyle As New LabelStyle()
        Public ReadOnly Property MajorGrid As New Grid()
    End Class

    Public Class ChartArea
        Public Property Name As String = ""
        Public ReadOnly Property AxisX As New Axis()
        Public ReadOnly Property AxisY As New Axis()
    End Class

    Public Class Legend
        Public Property Name As String = ""
        Public Property Docking As Docking = Docking.Right
    End Class

    Public Class DataPointCollection
        Friend ReadOnly Valori As New List(Of Double())
        Friend Proprietario As Chart
        Private _sospensioni As Integer

        Public Sub AddXY(xValue As Object, ParamArray yValue As Object())
            Dim x = If(TypeOf xValue Is Date, CDate(xValue).ToOADate(), Convert.ToDouble(xValue))
            ' Only the first Y value is stored and any extra ones are dropped, and this AddXY
            ' returns nothing, unlike the library, which keeps every Y value and returns the new
            ' point's index.
            Valori.Add({x, Convert.ToDouble(yValue(0))})
            If _sospensioni = 0 Then Proprietario?.Invalidate()
        End Sub

        Public Sub Clear()
            Valori.Clear()
            If _sospensioni = 0 Then Proprietario?.Invalidate()
        End Sub

        Public Sub SuspendUpdates()
            _sospensioni += 1
        End Sub

        Public Sub ResumeUpdates()
            If _sospensioni > 0 Then _sospensioni -= 1
            If _sospensioni = 0 Then Proprietario?.Invalidate()
        End Sub
    End Class

    Public Class Series
        Public Property Name As String = ""
        Public Property ChartArea As String = ""
        Public Property Legend As String = ""
        Public Property ChartType As SeriesChartType = SeriesChartType.Line
        ''' <summary>
        ''' A series with no colour set is drawn steel blue here, whereas the library leaves Color
        ''' empty and takes one from the chart's palette.
        ''' </summary>
        Public Property Color As Color = Color.SteelBlue
        Public Property BorderColor As Color = Color.Empty
        Public Property BorderWidth As Integer = 1
        Public Property XValueType As ChartValueType = ChartValueType.Auto
        Public ReadOnly Property Points As New DataPointCollection()
    End Class

    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Public ReadOnly Property ChartAreas As New NamedCollection(Of ChartArea)()
        Public ReadOnly Property Legends As New NamedCollection(Of Legend)()
        Public ReadOnly Property Series As New NamedCollection(Of Series)()

        Public Sub New()
            ChartAreas.Proprietario = Me
            Legends.Proprietario = Me
            Series.Proprietario = Me
            BackColor = Color.White
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If ChartAreas.Count = 0 Then Return
            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Only the first chart area is painted, and every series goes into it whatever its
            ' ChartArea says, whereas the library draws each area with the series assigned to it
            ' by name.
            Dim area = ChartAreas(0)
            Dim altezzaTesto = Font.Height

            ' Legend: the series names across the top.
            Dim sopra = 4
            ' The legend always sits across the top when any legend exists: its Docking and the
            ' series' Legend names are ignored, whereas the library places each legend by its
            ' Docking.
            If Legends.Count > 0 Then
                Dim x = 60.0F
                For Each s In Series
                    Using pennello As New SolidBrush(Color.FromArgb(255, s.Color))
                        g.FillRectangle(pennello, x, sopra + 3, 12, altezzaTesto - 6)
                    End Using
                    g.DrawString(s.Name, Font, Brushes.Black, x + 16, sopra)
                    x += 24 + g.MeasureString(s.Name, Font).Width
                Next
                sopra += altezzaTesto + 4
            End If

            ' Axis ranges: X from the axis (or the points), Y from Minimum to Maximum or the largest
            ' point.
            Dim tutti = Series.SelectMany(Function(s) s.Points.Valori).ToList()
            Dim xMin = area.AxisX.Minimum, xMax = area.AxisX.Maximum
            If Double.IsNaN(xMin) Then xMin = If(tutti.Count > 0, tutti.Min(Function(p) p(0)), 0)
            If Double.IsNaN(xMax) Then xMax = If(tutti.Count > 0, tutti.Max(Function(p) p(0)), 1)
            Dim yMin = If(Double.IsNaN(area.AxisY.Minimum), 0, area.AxisY.Minimum)
            Dim yMax = area.AxisY.Maximum
            If Double.IsNaN(yMax) Then yMax = If(tutti.Count > 0, tutti.Max(Function(p) p(1)), 1)
            If yMax <= yMin Then yMax = yMin + 1
            If xMax <= xMin Then xMax = xMin + 1

            Dim riquadro = New RectangleF(56, sopra + 4, Width - 56 - 32, Height - sopra - 4 - altezzaTesto - 10)
            If riquadro.Width <= 0 OrElse riquadro.Height <= 0 Then Return
            Dim inX = Function(v As Double) CSng(riquadro.Left + (v - xMin) / (xMax - xMin) * riquadro.Width)
            Dim inY = Function(v As Double) CSng(riquadro.Bottom - (Math.Min(v, yMax) - yMin) / (yMax - yMin) * riquadro.Height)

            ' Y grid and labels in five steps.
            Using griglia As New Pen(area.AxisY.MajorGrid.LineColor)
                For i = 0 To 5
                    Dim v = yMin + (yMax - yMin) * i / 5
                    Dim y = inY(v)
                    g.DrawLine(griglia, riquadro.Left, y, riquadro.Right, y)
                    Dim testo = v.ToString("0.##")
                    g.DrawString(testo, Font, Brushes.Black, riquadro.Left - 4 - g.MeasureString(testo, Font).Width, y - altezzaTesto / 2.0F)
                Next
            End Using

            ' X grid and labels every Interval (in seconds for DateTime axes).
            Dim passo = area.AxisX.Interval
            If area.AxisX.IntervalType = DateTimeIntervalType.Seconds Then passo /= 86400.0
            ' With an Interval of 0, or more than 100 steps, no X grid or labels are drawn here,
            ' whereas the library treats 0 as an automatic interval and still labels the axis.
            If passo > 0 AndAlso (xMax - xMin) / passo <= 100 Then
                Using griglia As New Pen(area.AxisX.MajorGrid.LineColor)
                    Dim v = Math.Ceiling(xMin / passo) * passo
                    While v <= xMax
                        Dim x = inX(v)
                        g.DrawLine(griglia, x, riquadro.Top, x, riquadro.Bottom)
                        Dim testo = If(area.AxisX.LabelStyle.Format = "", v.ToString(),
                                       Date.FromOADate(v).ToString(area.AxisX.LabelStyle.Format))
                        g.DrawString(testo, Font, Brushes.Black, x - g.MeasureString(testo, Font).Width / 2, riquadro.Bottom + 3)
                        v += passo
                    End While
                End Using
            End If
            g.DrawRectangle(Pens.Gray, riquadro.X, riquadro.Y, riquadro.Width, riquadro.Height)

            ' Y title, written upwards along the left edge.
            If area.AxisY.Title <> "" Then
                Dim stato = g.Save()
                g.TranslateTransform(2, riquadro.Top + riquadro.Height / 2)
                g.RotateTransform(-90)
                g.DrawString(area.AxisY.Title, Font, Brushes.Black, -g.MeasureString(area.AxisY.Title, Font).Width / 2, 0)
                g.Restore(stato)
            End If

            ' Series: the area filled below its line, then the line itself.
            Dim ritaglio = g.Clip
            g.SetClip(riquadro)
            For Each s In Series
                If s.Points.Valori.Count = 0 Then Continue For
                Dim punti = s.Points.Valori.Select(Function(p) New PointF(inX(p(0)), inY(p(1)))).ToArray()
                If s.ChartType = SeriesChartType.Area Then
                    Dim poligono As New List(Of PointF)(punti)
                    poligono.Add(New PointF(punti.Last().X, riquadro.Bottom))
                    poligono.Add(New PointF(punti.First().X, riquadro.Bottom))
                    Using pennello As New SolidBrush(s.Color)
                        g.FillPolygon(pennello, poligono.ToArray())
                    End Using
                End If
                Dim colore = If(s.ChartType = SeriesChartType.Area AndAlso Not s.BorderColor.IsEmpty, s.BorderColor, s.Color)
                If punti.Length > 1 Then
                    Using penna As New Pen(colore, Math.Max(1, s.BorderWidth))
                        g.DrawLines(penna, punti)
                    End Using
                End If
            Next
            g.Clip = ritaglio
        End Sub
    End Class

End Namespace

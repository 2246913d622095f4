' Stand-in for the Chart of System.Windows.Forms.DataVisualization.Charting (Mono's assembly is an
' empty stub): a bar chart of each series' X and Y members over the rows of DataSource, painted in
' the series' chart area, so DrawToBitmap gives the picture.
Namespace System.Windows.Forms.DataVisualization.Charting

    ''' <summary>
    ''' The library's ChartColorPalette also has Bright, BrightPastel, Grayscale and other palettes;
    ''' only None and Pastel exist here.
    ''' </summary>
    Public Enum ChartColorPalette
        None
        Pastel
    End Enum

    Public Class ChartArea
        Public Property Name As String = ""
    End Class

    ''' <summary>
    ''' There is no ChartType here: every series is drawn as vertical bars, so only the library's
    ''' default Column type is matched.
    ''' </summary>
    Public Class Series
        Public Property ChartArea As String = ""
        ''' <summary>None: every bar in one color; Pastel: one pastel color a bar.</summary>
        Public Property Palette As ChartColorPalette
        Public Property XValueMember As String = ""
        ''' <summary>The first of the comma-separated members gives the bar heights.</summary>
        Public Property YValueMembers As String = ""
    End Class

    ''' <summary>
    ''' The library's Legends, Titles and DataBind are absent, and the points are read from
    ''' DataSource again at every paint.
    ''' </summary>
    Public Class Chart
        Inherits Control

        Private Shared ReadOnly PastelColors As Color() = {Color.FromArgb(135, 206, 235), Color.FromArgb(50, 205, 50),
            Color.FromArgb(186, 85, 211), Color.FromArgb(240, 128, 128), Color.FromArgb(70, 130, 180),
            Color.FromArgb(154, 205, 50), Color.FromArgb(244, 164, 96), Color.FromArgb(221, 160, 221)}

        Public ReadOnly Property ChartAreas As New List(Of ChartArea)
        Public ReadOnly Property Series As New List(Of Series)
        ''' <summary>A DataTable or any list whose items have the series' members as properties.</summary>
        Public Property DataSource As Object

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If ChartAreas.Count = 0 Then Return
            Dim h As Integer = Height \ ChartAreas.Count
            For i = 0 To ChartAreas.Count - 1
                Dim area As New Rectangle(0, i * h, Width, h)
                For Each s As Series In Series
                    If s.ChartArea = ChartAreas(i).Name OrElse (s.ChartArea = "" AndAlso i = 0) Then DrawBars(e.Graphics, area, s)
                Next
            Next
        End Sub

        Private Function Points(s As Series) As List(Of KeyValuePair(Of String, Double))
            Dim result As New List(Of KeyValuePair(Of String, Double))
            Dim list As IEnumerable = If(TypeOf DataSource Is IListSource, CType(DataSource, IListSource).GetList(), TryCast(DataSource, IEnumerable))
            If list Is Nothing Then Return result
            Dim ymember As String = s.YValueMembers.Split(","c)(0).Trim()
            For Each item In list
                Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(item)
                Dim x As Object = props(s.XValueMember)?.GetValue(item)
                Dim y As Object = props(ymember)?.GetValue(item)
                Dim v As Double = 0
                If y IsNot Nothing AndAlso Not IsDBNull(y) Then v = Convert.ToDouble(y)
                result.Add(New KeyValuePair(Of String, Double)(If(x Is Nothing OrElse IsDBNull(x), "", x.ToString()), v))
            Next
            Return result
        End Function

        ''' <summary>Y axis from 0 (or the lowest value) to a round top with grid lines, one bar per point,
        ''' the X values below the bars.</summary>
        Private Sub DrawBars(g As Graphics, area As Rectangle, s As Series)
            Dim pts = Points(s)
            If pts.Count = 0 Then Return
            Dim ymin As Double = Math.Min(0, pts.Min(Function(p) p.Value))
            Dim ymax As Double = Math.Max(0, pts.Max(Function(p) p.Value))
            If ymax = ymin Then ymax = ymin + 1
            Dim stepv As Double = NiceStep((ymax - ymin) / 5)
            ymax = Math.Ceiling(ymax / stepv) * stepv
            ymin = Math.Floor(ymin / stepv) * stepv

            Dim labelw As Integer = CInt(Math.Max(g.MeasureString(ymax.ToString("#,0.##"), Font).Width,
                                                  g.MeasureString(ymin.ToString("#,0.##"), Font).Width)) + 6
            Dim texth As Integer = Font.Height
            Dim plot As New Rectangle(area.X + labelw, area.Y + texth \ 2 + 4, area.Width - labelw - 8, area.Height - 2 * texth - 8)
            If plot.Width <= 0 OrElse plot.Height <= 0 Then Return
            Dim ypix = Function(v As Double) CSng(plot.Bottom - (v - ymin) / (ymax - ymin) * plot.Height)

            Using grid As New Pen(Color.FromArgb(200, 200, 200)), axis As New Pen(Color.Black), text As New SolidBrush(ForeColor)
                Dim v As Double = ymin
                While v <= ymax + stepv / 2
                    Dim y As Single = ypix(v)
                    g.DrawLine(grid, plot.Left, y, plot.Right, y)
                    Dim label As String = v.ToString("#,0.##")
                    Dim sz As SizeF = g.MeasureString(label, Font)
                    g.DrawString(label, Font, text, plot.Left - sz.Width - 3, y - sz.Height / 2)
                    v += stepv
                End While

                Dim slot As Single = CSng(plot.Width / pts.Count)
                Dim zero As Single = ypix(0)
                For i = 0 To pts.Count - 1
                    ' With Palette None every bar here is SteelBlue, where the library would take
                    ' the series color from the chart's own palette, BrightPastel by default.
                    Dim color As Color = If(s.Palette = ChartColorPalette.Pastel, PastelColors(i Mod PastelColors.Length), Color.SteelBlue)
                    Dim top As Single = Math.Min(zero, ypix(pts(i).Value))
                    Dim barh As Single = Math.Abs(zero - ypix(pts(i).Value))
                    Using b As New SolidBrush(color)
                        g.FillRectangle(b, plot.Left + slot * i + slot * 0.15F, top, slot * 0.7F, barh)
                    End Using
                    Dim sz As SizeF = g.MeasureString(pts(i).Key, Font)
                    g.DrawString(pts(i).Key, Font, text, plot.Left + slot * i + (slot - sz.Width) / 2, plot.Bottom + 3)
                Next
                g.DrawLine(axis, plot.Left, plot.Top, plot.Left, plot.Bottom)
                g.DrawLine(axis, plot.Left, zero, plot.Right, zero)
            End Using
        End Sub

        ''' <summary>1, 2 or 5 times a power of ten, at least raw.</summary>
        Private Shared Function NiceStep(raw As Double) As Double
            Dim p As Double = Math.Pow(10, Math.Floor(Math.Log10(raw)))
            For Each m In {1.0, 2.0, 5.0, 10.0}
                If m * p >= raw Then Return m * p
            Next
            Return 10 * p
        End Function
    End Class

End Namespace

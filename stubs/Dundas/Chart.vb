' A plain stand-in for the Dundas chart web control (Dundas.Charting.WebControl), a commercial
' renderer that no registry serves. It holds only the members that Graph_Freezer and
' Graph_UPS_Latest call. It draws a simple picture with System.Drawing: axes over the data's range
' (or the set Minimum/Maximum), each enabled series as a line or as markers, the titles and a
' legend, and shows it as the page's image input. Zoom, cursors and hover tooltips belong to the
' real renderer: they are stored and nothing is drawn for them.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Dundas.Charting.WebControl

    Public Enum SeriesChartType
        Point
        Line
    End Enum

    Public Enum MarkerStyle
        None
        Circle
    End Enum

    Public Enum ChartValueTypes
        Auto
        DateTime
    End Enum

    Public Enum DateTimeIntervalType
        Auto
        Number
        Days
    End Enum

    Public Enum CallbackStateContent
        None
        All
    End Enum

    Public Class ChartElement
        Public Property Name As String = ""
    End Class

    Public Class DataPointAttributes
        Inherits ChartElement
        Public Property Color As Color
        Public Property MarkerColor As Color
        Public Property MarkerStyle As MarkerStyle
        Public Property MarkerSize As Integer = 5
        Public Property BorderWidth As Integer = 1
        Public Property ShadowOffset As Integer
        Public Property LegendText As String = ""
        Public Property ToolTip As String = ""
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValues As Double()
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)

        ''' <summary>A DateTime X is kept as its OLE date.</summary>
        Public Sub AddXY(ByVal X As Object, ByVal Y As Object)
            Dim Point As New DataPoint
            If TypeOf X Is DateTime Then
                Point.XValue = CDate(X).ToOADate()
            Else
                Point.XValue = Convert.ToDouble(X)
            End If
            Point.YValues = New Double() {Convert.ToDouble(Y)}
            Add(Point)
        End Sub
    End Class

    Public Class Series
        Inherits DataPointAttributes
        Public Property Enabled As Boolean = True
        Public Property Type As SeriesChartType
        Public Property XValueType As ChartValueTypes
        Public ReadOnly Property Points As New DataPointCollection
    End Class

    Public Class SeriesCollection
        Inherits ChartElementCollection(Of Series)
        Private Shared ReadOnly Palette As Color() = {Color.Blue, Color.Red, Color.Green, Color.DarkOrange, Color.Purple, Color.Teal, Color.Brown, Color.Magenta}

        Public Overloads Function Add(ByVal Name As String) As Series
            Dim NewSeries As New Series With {.Name = Name, .Color = Palette(Count Mod Palette.Length)}
            Add(NewSeries)
            Return NewSeries
        End Function
    End Class

    ''' <summary>Series, chart areas and titles, by index or by name; the markup fills areas and titles.</summary>
    Public Class ChartElementCollection(Of T As ChartElement)
        Inherits Collection(Of T)

        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As T
            Get
                Return Items.First(Function(e) e.Name = Name)
            End Get
        End Property
    End Class

    Public Class Cursor
        Public Property UserEnabled As Boolean
    End Class

    Public Class AxisView
        Public Property Position As Double = Double.NaN
        Public Property Size As Double = Double.NaN
    End Class

    Public Class AxisScale
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property StartFromZero As Boolean
        Public Property IntervalType As DateTimeIntervalType
        Public ReadOnly Property View As New AxisView
    End Class

    Public Class Axis
        Inherits AxisScale
    End Class

    Public Class ChartArea
        Inherits ChartElement
        Public ReadOnly Property CursorX As New Cursor
        Public ReadOnly Property CursorY As New Cursor
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
    End Class

    Public Class Title
        Inherits ChartElement
        Public Property Text As String = ""
    End Class

    Public Class HitTestResult
        Public Property Series As Series
        Public Property PointIndex As Integer = -1
    End Class

    ''' <summary>
    ''' An image input, so that a click posts back its pixel as ImageClickEventArgs. Its view state is
    ''' off unless the markup turns it on; when on, it keeps the series across postbacks.
    ''' </summary>
    <ParseChildren(True)>
    Public Class Chart
        Inherits ImageButton

        Private Const LeftMargin As Integer = 70, RightMargin As Integer = 170, TopMargin As Integer = 50, BottomMargin As Integer = 30
        Private Plot As Rectangle
        Private MinX, MaxX, MinY, MaxY As Double

        Public Property AJAXZoomEnabled As Boolean
        Public Property CallbackStateContent As CallbackStateContent
        Public ReadOnly Property Series As New SeriesCollection
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property ChartAreas As New ChartElementCollection(Of ChartArea)
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Titles As New ChartElementCollection(Of Title)

        Public Sub New()
            EnableViewState = False
        End Sub

        ''' <summary>
        ''' The series and index of the point nearest the pixel, within 8 pixels; PointIndex -1 when
        ''' none is near.
        ''' </summary>
        Public Function HitTest(ByVal X As Integer, ByVal Y As Integer) As HitTestResult
            Layout()
            Dim Result As New HitTestResult
            Dim Nearest As Double = 8
            For Each Plotted As Series In Series.Where(Function(s) s.Enabled)
                For i As Integer = 0 To Plotted.Points.Count - 1
                    Dim Pixel As PointF = Project(Plotted.Points(i))
                    Dim Distance As Double = Math.Sqrt((Pixel.X - X) ^ 2 + (Pixel.Y - Y) ^ 2)
                    If Distance <= Nearest Then
                        Nearest = Distance
                        Result.Series = Plotted
                        Result.PointIndex = i
                    End If
                Next
            Next
            Return Result
        End Function

        ''' <summary>Writes the PNG through a managed stream, so that MONO_IOMAP maps a path with backslashes.</summary>
        Public Sub Save(ByVal Path As String)
            Using Picture As Bitmap = Draw(), Png As New FileStream(Path, FileMode.Create)
                Picture.Save(Png, ImageFormat.Png)
            End Using
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Using Picture As Bitmap = Draw(), Png As New MemoryStream()
                Picture.Save(Png, ImageFormat.Png)
                ImageUrl = "data:image/png;base64," & Convert.ToBase64String(Png.ToArray())
            End Using
            AlternateText = String.Join("; ", Titles.Select(Function(t) t.Text)) & " | Legend: " & _
                String.Join(", ", Series.Where(Function(s) s.Enabled).Select(Function(s) s.LegendText))
            MyBase.Render(writer)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim Saved As New ArrayList
            For Each Kept As Series In Series
                Saved.Add(New Object() {Kept.Name, Kept.Enabled, CInt(Kept.Type), CInt(Kept.XValueType), Kept.Color.ToArgb(), _
                    Kept.MarkerColor.ToArgb(), CInt(Kept.MarkerStyle), Kept.MarkerSize, Kept.BorderWidth, Kept.LegendText, Kept.ToolTip, _
                    Kept.Points.Select(Function(p) p.XValue).ToArray(), Kept.Points.Select(Function(p) p.YValues(0)).ToArray()})
            Next
            Return New Pair(MyBase.SaveViewState(), Saved)
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim State As Pair = CType(savedState, Pair)
            MyBase.LoadViewState(State.First)
            For Each Kept As Object() In CType(State.Second, ArrayList)
                Dim Restored As Series = Series.Add(CStr(Kept(0)))
                Restored.Enabled = CBool(Kept(1))
                Restored.Type = CType(Kept(2), SeriesChartType)
                Restored.XValueType = CType(Kept(3), ChartValueTypes)
                Restored.Color = Color.FromArgb(CInt(Kept(4)))
                Restored.MarkerColor = Color.FromArgb(CInt(Kept(5)))
                Restored.MarkerStyle = CType(Kept(6), MarkerStyle)
                Restored.MarkerSize = CInt(Kept(7))
                Restored.BorderWidth = CInt(Kept(8))
                Restored.LegendText = CStr(Kept(9))
                Restored.ToolTip = CStr(Kept(10))
                Dim Xs As Double() = CType(Kept(11), Double()), Ys As Double() = CType(Kept(12), Double())
                For i As Integer = 0 To Xs.Length - 1
                    Restored.Points.AddXY(Xs(i), Ys(i))
                Next
            Next
        End Sub

        ''' <summary>
        ''' The plot rectangle and the axis ranges: the enabled series' range, or the "Default"
        ''' area's Y Minimum/Maximum where set; a range of one value is widened by 1 each way.
        ''' </summary>
        Private Sub Layout()
            Dim PixelWidth As Integer = If(Width.IsEmpty, 640, CInt(Width.Value))
            Dim PixelHeight As Integer = If(Height.IsEmpty, 300, CInt(Height.Value))
            Plot = New Rectangle(LeftMargin, TopMargin, PixelWidth - LeftMargin - RightMargin, PixelHeight - TopMargin - BottomMargin)
            Dim Points As DataPoint() = Series.Where(Function(s) s.Enabled).SelectMany(Function(s) s.Points).ToArray()
            MinX = If(Points.Length = 0, 0, Points.Min(Function(p) p.XValue))
            MaxX = If(Points.Length = 0, 0, Points.Max(Function(p) p.XValue))
            MinY = If(Points.Length = 0, 0, Points.Min(Function(p) p.YValues(0)))
            MaxY = If(Points.Length = 0, 0, Points.Max(Function(p) p.YValues(0)))
            If ChartAreas.Count > 0 Then
                If Not Double.IsNaN(ChartAreas(0).AxisY.Minimum) Then MinY = ChartAreas(0).AxisY.Minimum
                If Not Double.IsNaN(ChartAreas(0).AxisY.Maximum) Then MaxY = ChartAreas(0).AxisY.Maximum
            End If
            If MaxX = MinX Then
                MinX -= 1
                MaxX += 1
            End If
            If MaxY = MinY Then
                MinY -= 1
                MaxY += 1
            End If
        End Sub

        Private Function Project(ByVal Point As DataPoint) As PointF
            Return New PointF(CSng(Plot.Left + (Point.XValue - MinX) / (MaxX - MinX) * Plot.Width), _
                              CSng(Plot.Bottom - (Point.YValues(0) - MinY) / (MaxY - MinY) * Plot.Height))
        End Function

        Private Function XLabel(ByVal X As Double) As String
            If Series.Any(Function(s) s.XValueType = ChartValueTypes.DateTime) Then
                Return DateTime.FromOADate(X).ToString("g")
            End If
            Return X.ToString("G6")
        End Function

        Private Function Draw() As Bitmap
            Layout()
            Dim Picture As New Bitmap(Plot.Width + LeftMargin + RightMargin, Plot.Height + TopMargin + BottomMargin)
            Using g As Graphics = Graphics.FromImage(Picture), TextFont As New Font(FontFamily.GenericSansSerif, 8), _
                  Far As New StringFormat With {.Alignment = StringAlignment.Far}
                g.Clear(Color.White)
                g.DrawRectangle(Pens.Black, Plot)
                g.DrawString(MaxY.ToString("G6"), TextFont, Brushes.Black, New RectangleF(0, Plot.Top, LeftMargin - 4, 14), Far)
                g.DrawString(MinY.ToString("G6"), TextFont, Brushes.Black, New RectangleF(0, Plot.Bottom - 12, LeftMargin - 4, 14), Far)
                g.DrawString(XLabel(MinX), TextFont, Brushes.Black, Plot.Left, Plot.Bottom + 4)
                g.DrawString(XLabel(MaxX), TextFont, Brushes.Black, New RectangleF(Plot.Left, Plot.Bottom + 4, Plot.Width, 14), Far)
                For i As Integer = 0 To Titles.Count - 1
                    g.DrawString(Titles(i).Text, TextFont, Brushes.Black, Plot.Left, 4 + 16 * i)
                Next
                Dim LegendTop As Integer = Plot.Top
                For Each Plotted As Series In Series.Where(Function(s) s.Enabled)
                    Dim Pixels As PointF() = Plotted.Points.Select(Function(p) Project(p)).ToArray()
                    Using Line As New Pen(Plotted.Color, Math.Max(1, Plotted.BorderWidth)), _
                          Marker As New SolidBrush(If(Plotted.MarkerColor.A = 0, Plotted.Color, Plotted.MarkerColor))
                        ' The clip reaches a marker's radius past the frame, so that a point on an axis end shows whole.
                        Dim Size As Single = Math.Max(5, Plotted.MarkerSize)
                        g.SetClip(RectangleF.Inflate(Plot, Size / 2 + 1, Size / 2 + 1))
                        If Plotted.Type = SeriesChartType.Line AndAlso Pixels.Length > 1 Then g.DrawLines(Line, Pixels)
                        If Plotted.Type <> SeriesChartType.Line OrElse Plotted.MarkerStyle <> MarkerStyle.None Then
                            For Each Pixel As PointF In Pixels
                                g.FillEllipse(Marker, Pixel.X - Size / 2, Pixel.Y - Size / 2, Size, Size)
                            Next
                        End If
                        g.ResetClip()
                        g.FillRectangle(Marker, Plot.Right + 10, LegendTop + 3, 10, 8)
                    End Using
                    g.DrawString(Plotted.LegendText, TextFont, Brushes.Black, Plot.Right + 24, LegendTop)
                    LegendTop += 16
                Next
            End Using
            Return Picture
        End Function
    End Class
End Namespace

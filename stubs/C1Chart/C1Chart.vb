' Stand-in for the commercial C1.Win.C1Chart charting control, with only the types and members
' that the two RptChart parts call. LoadChartFromFile reads a template of chart groups, each with
' its chart type and its series:
'     <Chart><Group ChartType="Bar|XYPlot"><Series Label="..." /></Group></Chart>
' and SaveImage draws the chart plainly with System.Drawing: the header, the axis titles and
' annotations, bars for a bar group or lines for an XY plot, the labels at their points and the
' legend when it is visible. The 3D view and tick marks are kept but not drawn.

Public Enum ShadingEnum
    Simple
    ColorLight
End Enum

Public Enum LabelCompassEnum
    North
    South
End Enum

Public Enum AttachMethodEnum
    DataIndex
End Enum

Public Enum TickMarksEnum
    None
End Enum

Public Enum TickLabelsEnum
    None
End Enum

Public Enum CompassEnum
    North
End Enum

Public Enum FormatEnum
    DateShort
    DateGeneral
End Enum

Public Class Title
    Public Text As String = ""
End Class

Public Class View3D
    Public Depth As Integer
    Public Shading As ShadingEnum
End Class

Public Class PlotArea
    Public ReadOnly View3D As New View3D
End Class

Public Class Axis
    ''' <summary>NaN until set: the range then comes from the data.</summary>
    Public Min As Double = Double.NaN
    Public Max As Double = Double.NaN
    Public TickMajor, TickMinor As TickMarksEnum
    ''' <summary>-1 until set: the annotations are drawn, as numbers unless AnnoFormat asks for dates.</summary>
    Public TickLabels As TickLabelsEnum = CType(-1, TickLabelsEnum)
    Public Text As String = ""
    ''' <summary>
    ''' SaveImage never reads AnnotationRotation, so annotations are always drawn level here, unlike
    ''' C1Chart, which rotates the axis annotations by this angle.
    ''' </summary>
    Public AnnotationRotation As Integer
    Public AnnoFormat As FormatEnum = CType(-1, FormatEnum)
End Class

Public Class ChartArea
    Public ReadOnly PlotArea As New PlotArea
    Public ReadOnly AxisX As New Axis
    Public ReadOnly AxisY As New Axis
End Class

Public Class ChartDataArray
    Public Values() As Double = New Double() {}

    ''' <summary>Dates are kept as OLE automation dates, every other value as a Double.</summary>
    Public Sub CopyDataIn(ByVal Data As Array)
        ReDim Values(Data.Length - 1)
        For i As Integer = 0 To Data.Length - 1
            If TypeOf Data.GetValue(i) Is Date Then Values(i) = CDate(Data.GetValue(i)).ToOADate() Else Values(i) = CDbl(Data.GetValue(i))
        Next
    End Sub
End Class

Public Class ChartDataSeries
    Public Label As String = ""
    Public ReadOnly X As New ChartDataArray
    Public ReadOnly Y As New ChartDataArray
End Class

Public Class ChartDataSeriesCollection
    Inherits List(Of ChartDataSeries)

    Public Function AddNewSeries() As ChartDataSeries
        Add(New ChartDataSeries)
        Return Item(Count - 1)
    End Function
End Class

Public Class ChartData
    Public ReadOnly SeriesList As New ChartDataSeriesCollection
End Class

Public Class Bar
    Public ClusterWidth As Integer = 50
End Class

Public Class ChartGroup
    Public ChartType As String
    Public ReadOnly ChartData As New ChartData
    Public ReadOnly Bar As New Bar
End Class

Public Class ChartGroups
    Public ReadOnly ChartGroupsCollection As New List(Of ChartGroup)

    Default Public ReadOnly Property Item(ByVal Index As Integer) As ChartGroup
        Get
            Return ChartGroupsCollection(Index)
        End Get
    End Property
End Class

Public Class AttachMethodData
    Public GroupIndex, SeriesIndex, PointIndex As Integer
End Class

Public Class Label
    Public Visible As Boolean
    Public Text As String = ""
    Public Compass As LabelCompassEnum
    Public AttachMethod As AttachMethodEnum
    Public ReadOnly AttachMethodData As New AttachMethodData
End Class

Public Class LabelsCollection
    Inherits List(Of Label)

    Public Function AddNewLabel() As Label
        Add(New Label)
        Return Item(Count - 1)
    End Function
End Class

Public Class ChartLabels
    Public ReadOnly LabelsCollection As New LabelsCollection
End Class

Public Class Legend
    ''' <summary>
    ''' SaveImage ignores Compass and always draws the legend as a row under the header, unlike
    ''' C1Chart, which places the legend on the side that Compass names.
    ''' </summary>
    Public Compass As CompassEnum
    Public Visible As Boolean
End Class

Public Class C1Chart
    Inherits System.ComponentModel.Component
    Public Height As Integer
    Public Width As Integer
    Public ReadOnly Header As New Title
    Public ReadOnly ChartArea As New ChartArea
    Public ReadOnly ChartGroups As New ChartGroups
    Public ReadOnly ChartLabels As New ChartLabels
    Public ReadOnly Legend As New Legend

    Private Shared ReadOnly Colors() As Color = {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Gray}

    Public Sub LoadChartFromFile(ByVal FileName As String)
        Dim Template As New Xml.XmlDocument
        Template.Load(FileName)
        ChartGroups.ChartGroupsCollection.Clear()
        For Each GroupNode As Xml.XmlElement In Template.DocumentElement.SelectNodes("Group")
            Dim Group As New ChartGroup With {.ChartType = GroupNode.GetAttribute("ChartType")}
            For Each SeriesNode As Xml.XmlElement In GroupNode.SelectNodes("Series")
                Group.ChartData.SeriesList.AddNewSeries().Label = SeriesNode.GetAttribute("Label")
            Next
            ChartGroups.ChartGroupsCollection.Add(Group)
        Next
    End Sub

    ' Lowest and highest value of an axis: its own Min and Max where set, else the data's.
    Private Shared Function Range(ByVal Axis As Axis, ByVal Values As IEnumerable(Of Double)) As Double()
        Dim Low As Double = If(Double.IsNaN(Axis.Min), If(Values.Any(), Values.Min(), 0), Axis.Min)
        Dim High As Double = If(Double.IsNaN(Axis.Max), If(Values.Any(), Values.Max(), 1), Axis.Max)
        If High <= Low Then High = Low + 1
        Return {Low, High}
    End Function

    Public Sub SaveImage(ByVal FileName As String, ByVal Format As ImageFormat)
        Using Image As New Bitmap(Width, Height), G As Graphics = Graphics.FromImage(Image), Font As New Font(FontFamily.GenericSansSerif, 8)
            G.Clear(Color.White)
            G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim Centre As New StringFormat With {.Alignment = StringAlignment.Center}
            Dim Top As Single = 8
            If Header.Text <> "" Then
                G.DrawString(Header.Text, New Font(Font, FontStyle.Bold), Brushes.Black, Width / 2.0F, Top, Centre)
                Top += 20
            End If

            Dim AllSeries As List(Of ChartDataSeries) = ChartGroups.ChartGroupsCollection.SelectMany(Function(Group) Group.ChartData.SeriesList).ToList()
            If Legend.Visible Then
                Dim Left As Single = 10
                For s As Integer = 0 To AllSeries.Count - 1
                    G.FillRectangle(New SolidBrush(Colors(s Mod Colors.Length)), Left, Top + 2, 10, 10)
                    G.DrawString(AllSeries(s).Label, Font, Brushes.Black, Left + 12, Top)
                    Left += 24 + G.MeasureString(AllSeries(s).Label, Font).Width
                Next
                Top += 20
            End If

            Dim Plot As New RectangleF(60, Top + 8, Width - 80, Height - Top - 60)
            Dim Y() As Double = Range(ChartArea.AxisY, AllSeries.SelectMany(Function(Series) Series.Y.Values))
            Dim X() As Double = Range(ChartArea.AxisX, AllSeries.SelectMany(Function(Series) Series.X.Values))
            Dim ToY = Function(Value As Double) CSng(Plot.Bottom - (Math.Min(Math.Max(Value, Y(0)), Y(1)) - Y(0)) / (Y(1) - Y(0)) * Plot.Height)
            G.DrawRectangle(Pens.Black, Plot.X, Plot.Y, Plot.Width, Plot.Height)
            For i As Integer = 0 To 4
                Dim Value As Double = Y(0) + (Y(1) - Y(0)) * i / 4
                G.DrawString(Value.ToString("0.##"), Font, Brushes.Black, Plot.Left - 4, ToY(Value) - 6, New StringFormat With {.Alignment = StringAlignment.Far})
            Next
            If ChartArea.AxisX.TickLabels <> TickLabelsEnum.None Then
                For Each Value As Double In {X(0), X(1)}
                    Dim Text As String = Value.ToString("0.##")
                    If ChartArea.AxisX.AnnoFormat = FormatEnum.DateShort Then Text = Date.FromOADate(Value).ToShortDateString()
                    If ChartArea.AxisX.AnnoFormat = FormatEnum.DateGeneral Then Text = Date.FromOADate(Value).ToString("g")
                    G.DrawString(Text, Font, Brushes.Black, If(Value = X(0), Plot.Left, Plot.Right - G.MeasureString(Text, Font).Width), Plot.Bottom + 2)
                Next
            End If
            G.DrawString(ChartArea.AxisX.Text, Font, Brushes.Black, Plot.Left + Plot.Width / 2, Height - 20, Centre)
            G.TranslateTransform(4, Plot.Top + Plot.Height / 2)
            G.RotateTransform(-90)
            G.DrawString(ChartArea.AxisY.Text, Font, Brushes.Black, 0, 0, Centre)
            G.ResetTransform()

            ' Where each point is drawn, by group, series and point.
            Dim Points As New Dictionary(Of String, PointF)
            Dim Colour As Integer = 0
            For g_ As Integer = 0 To ChartGroups.ChartGroupsCollection.Count - 1
                Dim Group As ChartGroup = ChartGroups(g_)
                Dim List As ChartDataSeriesCollection = Group.ChartData.SeriesList
                ' In a bar group the series stand side by side in each point's slot, filling ClusterWidth percent of it.
                Dim Slot As Single = Plot.Width / Math.Max(1, List.Select(Function(Series) Series.Y.Values.Length).DefaultIfEmpty(1).Max())
                Dim Cluster As Single = Slot * Group.Bar.ClusterWidth / 100
                Dim BarWidth As Single = Cluster / Math.Max(1, List.Count)
                For s As Integer = 0 To List.Count - 1
                    Dim Brush As New SolidBrush(Colors(Colour Mod Colors.Length))
                    Colour += 1
                    Dim Line As New List(Of PointF)
                    For p As Integer = 0 To List(s).Y.Values.Length - 1
                        Dim At As PointF
                        If Group.ChartType = "Bar" Then
                            At = New PointF(Plot.Left + p * Slot + (Slot - Cluster) / 2 + (s + 0.5F) * BarWidth, ToY(List(s).Y.Values(p)))
                            G.FillRectangle(Brush, At.X - BarWidth / 2, At.Y, BarWidth, ToY(Y(0)) - At.Y)
                        Else
                            At = New PointF(CSng(Plot.Left + (List(s).X.Values(p) - X(0)) / (X(1) - X(0)) * Plot.Width), ToY(List(s).Y.Values(p)))
                            G.FillEllipse(Brush, At.X - 2, At.Y - 2, 4, 4)
                        End If
                        Line.Add(At)
                        Points(g_ & "/" & s & "/" & p) = At
                    Next
                    If Group.ChartType <> "Bar" AndAlso Line.Count > 1 Then G.DrawLines(New Pen(Brush, 2), Line.ToArray())
                Next
            Next

            For Each Label As Label In ChartLabels.LabelsCollection
                Dim At As PointF
                If Label.Visible AndAlso Points.TryGetValue(Label.AttachMethodData.GroupIndex & "/" & Label.AttachMethodData.SeriesIndex & "/" & Label.AttachMethodData.PointIndex, At) Then
                    Dim Size As SizeF = G.MeasureString(Label.Text, Font)
                    G.DrawString(Label.Text, Font, Brushes.Black, At.X - Size.Width / 2, If(Label.Compass = LabelCompassEnum.South, At.Y + 2, At.Y - Size.Height - 2))
                End If
            Next

            Image.Save(FileName, Format)
        End Using
    End Sub
End Class

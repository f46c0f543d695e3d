Imports System.Math
Imports System.Drawing.Imaging

Public Class RptChart
    Implements solrero.Chart.obnetoChart

    ''' <summary>
    ''' Source rows are read from the first table only and need "Test Name" and "Execution Result"
    ''' columns.
    ''' </summary>
    Private mDataSet As DataSet
    Private mGroupName As String
    Private mChartDirectory As String
    ''' <summary>
    ''' Empty until BuildChart runs; it then holds the full path of the saved JPEG, which the
    ''' ChartName property exposes.
    ''' </summary>
    Private mChartName As String
    Private mChartHeight As Integer
    Private mChartWidth As Integer

    Public Property DataSet() As DataSet Implements solrero.Chart.obnetoChart.DataSet
        Get
            Return mDataSet
        End Get
        Set(ByVal Value As DataSet)
            mDataSet = Value
        End Set
    End Property

    Public Property GroupName() As String Implements solrero.Chart.obnetoChart.GroupName
        Get
            Return mGroupName
        End Get
        Set(ByVal Value As String)
            mGroupName = Value
        End Set
    End Property

    Public Property ChartDirectory() As String Implements solrero.Chart.obnetoChart.ChartDirectory
        Get
            Return mChartDirectory
        End Get

        Set(ByVal Value As String)
            mChartDirectory = Value
        End Set
    End Property

    Public ReadOnly Property ChartName() As String Implements solrero.Chart.obnetoChart.ChartName
        Get
            Return mChartName
        End Get
    End Property

    ''' <summary>
    ''' BuildChart may lower this value, so read it after the call to get the height actually used.
    ''' </summary>
    Public Property ChartHeight() As Integer Implements solrero.Chart.obnetoChart.ChartHeight
        Get
            Return mChartHeight
        End Get
        Set(ByVal Value As Integer)
            mChartHeight = Value
        End Set
    End Property

    Public Property ChartWidth() As Integer Implements solrero.Chart.obnetoChart.ChartWidth
        Get
            Return mChartWidth
        End Get
        Set(ByVal Value As Integer)
            mChartWidth = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function BuildChart() As Boolean Implements solrero.Chart.obnetoChart.BuildChart

        ' Starts with an empty-name placeholder, so index 0 never stands for a real test and real
        ' tests start at index 1.
        Dim CurrentTestName() As String = New String() {""}
        Dim TestMetric() As Single = Nothing
        Dim TestIndex As Integer = 0
        Dim MinY As Integer = 80

        Dim DataTable As DataTable = Me.mDataSet.Tables(0)
        Dim DataRow As DataRow

        Dim Passed As Integer = 0
        Dim Runs As Integer = 0
        For Each DataRow In DataTable.Rows
            ' Rows must be grouped by test name: a change of name closes the previous group, and a
            ' name that reappears later becomes a second bar. On the first row this stores 0 for
            ' the placeholder, because Runs is still 0.
            If (CurrentTestName(TestIndex) <> DataRow("Test Name")) Then
                ReDim Preserve TestMetric(TestIndex)
                TestMetric(TestIndex) = 0
                If (Runs > 0) Then TestMetric(TestIndex) = Passed / Runs * 100
                TestIndex = TestIndex + 1
                Passed = 0
                Runs = 0
                ReDim Preserve CurrentTestName(TestIndex)
                CurrentTestName(TestIndex) = CType(DataRow("Test Name"), String)
            End If
            Runs = Runs + 1
            ' Only the result "P" counts as passed; every other value counts as a failed run.
            If (DataRow("Execution Result") = "P") Then Passed = Passed + 1
        Next
        ' The loop only closes a group when the name changes, so the last test's percentage is
        ' stored here.
        ReDim Preserve TestMetric(TestIndex)
        TestMetric(TestIndex) = 0

        If (Runs > 0) Then TestMetric(TestIndex) = Passed / Runs * 100


        Dim Chart As New C1.Win.C1Chart.C1Chart
        ' Height is capped at 150 plus 50 per entry, and the placeholder counts as an entry: 3
        ' tests give 4 entries, so the cap is 350.
        mChartHeight = System.Math.Min(mChartHeight, 150 + CurrentTestName.Length * 50)
        Chart.Height = mChartHeight
        Chart.Width = mChartWidth
        ' Plain concatenation, so ChartDirectory must end with a path separator.
        Chart.LoadChartFromFile(mChartDirectory & "templates\charts\" & "AvailabilitySummary.chart2dxml")
        Chart.Header.Text = "Server Availability Summary"
        Chart.ChartArea.PlotArea.View3D.Depth = 4
        Chart.ChartArea.PlotArea.View3D.Shading = C1.Win.C1Chart.ShadingEnum.Simple
        Chart.ChartGroups.ChartGroupsCollection(0).ChartData.SeriesList.Clear()

        Dim i As Integer
        Dim tmpSerie As C1.Win.C1Chart.ChartDataSeries

        For i = 1 To CurrentTestName.Length - 1

            ' Rounds the metric minus one down to a multiple of ten and keeps the lowest value,
            ' never below 0. For example, 93% gives 92\10*10 = 90, so MinY stays 80, while 75%
            ' lowers it to 70.
            MinY = Max(Min(MinY, ((TestMetric(i) - 1) \ 10) * 10), 0)

            tmpSerie = Chart.ChartGroups.ChartGroupsCollection(0).ChartData.SeriesList.AddNewSeries
            tmpSerie.Label = CurrentTestName(i)
            Dim data(0) As Single
            data(0) = TestMetric(i)
            tmpSerie.Y.CopyDataIn(data)
            data(0) = 1
            tmpSerie.X.CopyDataIn(data)
            tmpSerie = Nothing

            With Chart.ChartLabels.LabelsCollection.AddNewLabel
                .Visible = True
                .Text = Format(TestMetric(i), "##0.00") & "%  "
                ' Labels for bars above 10% go south of the point and labels for lower bars go
                ' north of it.
                If TestMetric(i) > 10 Then
                    .Compass = C1.Win.C1Chart.LabelCompassEnum.South
                Else
                    .Compass = C1.Win.C1Chart.LabelCompassEnum.North
                End If
                .AttachMethod = C1.Win.C1Chart.AttachMethodEnum.DataIndex
                .AttachMethodData.GroupIndex = 0
                ' The series list was cleared before the loop and test i was added as series i-1.
                .AttachMethodData.SeriesIndex = i - 1
                .AttachMethodData.PointIndex = 0
            End With
        Next


        Chart.ChartArea.AxisY.Min = MinY
        Chart.ChartArea.AxisY.Max = 100
        Chart.ChartArea.AxisY.TickMinor = C1.Win.C1Chart.TickMarksEnum.None
        Chart.ChartArea.AxisX.TickMajor = C1.Win.C1Chart.TickMarksEnum.None
        Chart.ChartArea.AxisX.TickMinor = C1.Win.C1Chart.TickMarksEnum.None
        Chart.ChartArea.AxisX.TickLabels = C1.Win.C1Chart.TickLabelsEnum.None
        Chart.ChartArea.AxisX.Text = "Server Test"
        Chart.ChartArea.AxisY.Text = "Availability (%)"
        Chart.ChartGroups(0).Bar.ClusterWidth = 100
        Chart.Legend.Compass = C1.Win.C1Chart.CompassEnum.North
        Chart.Legend.Visible = True
        ' GetTempFileName creates an empty file, which is renamed to the .jpg path. The image is
        ' then written to that path, and ChartName returns it.
        mChartName = System.IO.Path.GetTempFileName()
        System.IO.File.Move(mChartName, mChartName & ".jpg")
        mChartName &= ".jpg"
        Chart.SaveImage(mChartName, ImageFormat.Jpeg)
        Chart.Dispose()
        Return True
    End Function
End Class

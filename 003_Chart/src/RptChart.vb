Public Class RptChart
    Implements solrero.Chart.obnetoChart
#Region "Member Properties"
    Private mDataSet As DataSet
    Public Property DataSet() As DataSet Implements solrero.Chart.obnetoChart.DataSet
        Get
            Return mDataSet
        End Get
        Set(ByVal Value As DataSet)
            mDataSet = Value
        End Set
    End Property
    Private mGroupName As String
    Public Property GroupName() As String Implements solrero.Chart.obnetoChart.GroupName
        Get
            Return mGroupName
        End Get
        Set(ByVal Value As String)
            mGroupName = Value
        End Set
    End Property
    ''' <summary>
    ''' SaveChart joins this value directly with a relative template path, so it must end with a
    ''' directory separator.
    ''' </summary>
    Private mChartDirectory As String
    Public Property ChartDirectory() As String Implements solrero.Chart.obnetoChart.ChartDirectory
        Get
            Return mChartDirectory
        End Get
        Set(ByVal Value As String)
            mChartDirectory = Value
        End Set
    End Property
    ''' <summary>
    ''' This holds the full path of the JPEG that BuildChart last wrote, and only BuildChart sets
    ''' it.
    ''' </summary>
    Private mChartName As String
    Public ReadOnly Property ChartName() As String Implements solrero.Chart.obnetoChart.ChartName
        Get
            Return mChartName
        End Get
    End Property
    Private mChartHeight As Integer
    Public Property ChartHeight() As Integer Implements solrero.Chart.obnetoChart.ChartHeight
        Get
            Return mChartHeight
        End Get
        Set(ByVal Value As Integer)
            mChartHeight = Value
        End Set
    End Property
    Private mChartWidth As Integer
    Public Property ChartWidth() As Integer Implements solrero.Chart.obnetoChart.ChartWidth
        Get
            Return mChartWidth
        End Get
        Set(ByVal Value As Integer)
            mChartWidth = Value
        End Set
    End Property
#End Region
    '*******************************************************************************
    'Function:   BuildChart
    'Purpose:    This function builds a response time chart from the data set
    '            and saves it as an image in the temp directory.
    '*******************************************************************************
    Public Function BuildChart() As Boolean Implements solrero.Chart.obnetoChart.BuildChart
        Dim C1Chart1 As C1.Win.C1Chart.C1Chart
        Dim cnt As Integer
        Dim row As DataRow
        Dim i As Integer
        Dim dt As DataTable
        Dim ln As Integer
        Dim x(0) As Date
        Dim y(0) As Single

        'loop through the data

        ' Starting at -1 means the first row lands at index 0. With an empty table, x and y keep
        ' their single default element, so one point at the default date and zero is plotted.
        ln = -1

        dt = mDataSet.Tables(0)
        For Each row In dt.Rows
            ln = ln + 1
            ' Each row grows both arrays by one while keeping earlier values. This keeps x and y
            ' the same length, with matching indexes for date and elapsed time.
            ReDim Preserve x(ln)
            ReDim Preserve y(ln)
            x(ln) = CDate(row("Log Date"))
            y(ln) = CType(row("Elapsed Time(ms)"), Single)

        Next

        'count the number of dates to plot
        cnt = 1
        ' This counts day changes between neighbouring rows rather than distinct days. For
        ' example, rows on Mon, Mon, Tue, Mon give cnt = 3, because there are two changes plus the
        ' starting day.
        For i = 1 To UBound(x)
            If x(i).ToShortDateString <> x(i - 1).ToShortDateString Then
                cnt = cnt + 1
            End If
        Next i


        C1Chart1 = New C1.Win.C1Chart.C1Chart()
        C1Chart1.Height = mChartHeight
        C1Chart1.Width = mChartWidth

        ' The template must define at least one chart group with at least one series, because
        ' SeriesList(0) of group 0 is filled below.
        C1Chart1.LoadChartFromFile(mChartDirectory & "templates\charts\RespSum.chart2dxml")
        C1Chart1.Header.Text = ""

        'set the depth of the 3D view
        C1Chart1.ChartArea.PlotArea.View3D.Depth = 2

        'set the shading
        C1Chart1.ChartArea.PlotArea.View3D.Shading = C1.Win.C1Chart.ShadingEnum.ColorLight


        Dim s As C1.Win.C1Chart.ChartDataSeries
        s = C1Chart1.ChartGroups.ChartGroupsCollection(0).ChartData.SeriesList(0)
        ' The arrays are copied into the template's first series. Y is the response time in
        ' milliseconds and X is the log timestamp.
        s.Y.CopyDataIn(y)
        s.X.CopyDataIn(x)
        s = Nothing

        C1Chart1.ChartArea.AxisY.Min = 0
        C1Chart1.ChartArea.AxisY.TickMinor = C1.Win.C1Chart.TickMarksEnum.None
        C1Chart1.ChartArea.AxisX.AnnotationRotation = 45
        ' Both branches above two day changes use short dates. With one or two days, DateGeneral
        ' is used, which keeps the time of day visible when the points are close together.
        If cnt > 5 Then
            C1Chart1.ChartArea.AxisX.AnnoFormat = C1.Win.C1Chart.FormatEnum.DateShort
        ElseIf cnt > 2 Then
            C1Chart1.ChartArea.AxisX.AnnoFormat = C1.Win.C1Chart.FormatEnum.DateShort

        Else
            C1Chart1.ChartArea.AxisX.AnnoFormat = C1.Win.C1Chart.FormatEnum.DateGeneral
        End If


        C1Chart1.ChartArea.AxisY.Text = "Response Time (ms)"
        C1Chart1.ChartArea.AxisX.Text = ""

        'save the image in the temp directory
        mChartName = IO.Path.GetTempFileName
        System.IO.File.Move(mChartName, mChartName & ".jpg")
        mChartName &= ".jpg"

        C1Chart1.SaveImage(mChartName, Drawing.Imaging.ImageFormat.Jpeg)
        C1Chart1.Dispose()
        Return True
    End Function

End Class

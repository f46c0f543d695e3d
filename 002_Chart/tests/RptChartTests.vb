''' <summary>
''' Checks that RptChart, used through obnetoChart, saves its chart as a JPEG and sets its height.
''' The BuildChart helper reads its arguments as (test name, result) pairs, so their count must be
''' even, and turns them into a two-column table. It sets width 500, the asked height and the folder
''' beside the assembly, and requires BuildChart to succeed; AssertJpeg reopens ChartName and checks
''' the format and pixel size. In the second test, three distinct names plus a placeholder give 150
''' + 4 × 50 = 350, which replaces the asked 1000.
''' </summary>
Public Class RptChartTests

    ' Builds the availability chart through obnetoChart from (test name, result) pairs.
    Private Function BuildChart(Height As Integer, ParamArray Runs() As String) As solrero.Chart.obnetoChart
        Dim Table As New DataTable
        Table.Columns.Add("Test Name")
        Table.Columns.Add("Execution Result")
        For i As Integer = 0 To Runs.Length - 1 Step 2
            Table.Rows.Add(Runs(i), Runs(i + 1))
        Next
        Dim Chart As solrero.Chart.obnetoChart = New Global.Chart.RptChart
        Chart.DataSet = New DataSet
        Chart.DataSet.Tables.Add(Table)
        Chart.ChartDirectory = IO.Path.GetDirectoryName(Chart.GetType().Assembly.Location) & IO.Path.DirectorySeparatorChar
        Chart.ChartHeight = Height
        Chart.ChartWidth = 500
        Assert.True(Chart.BuildChart())
        Return Chart
    End Function

    Private Sub AssertJpeg(Path As String, Width As Integer, Height As Integer)
        Using Image As Image = Image.FromFile(Path)
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, Image.RawFormat.Guid)
            Assert.Equal(Width, Image.Width)
            Assert.Equal(Height, Image.Height)
        End Using
    End Sub

    <Fact>
    Public Sub BuildChartSavesAJpegOfTheAskedSize()
        Dim Chart = BuildChart(250, "Login", "P", "Login", "F", "Search", "P")
        AssertJpeg(Chart.ChartName, 500, 250)
    End Sub

    <Fact>
    Public Sub HeightIsLoweredTo150Plus50PerEntryWithThePlaceholder()
        Dim Chart = BuildChart(1000, "Login", "P", "Search", "P", "Checkout", "F")
        Assert.Equal(350, Chart.ChartHeight)
        AssertJpeg(Chart.ChartName, 500, 350)
    End Sub
End Class

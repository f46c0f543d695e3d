''' <summary>
''' Feeds RptChart, through obnetoChart, a three-row table of log dates and elapsed milliseconds,
''' all as strings. It uses a 450 by 300 size and the folder beside the assembly, then requires
''' BuildChart to succeed and ChartName to be a JPEG of exactly that size.
''' </summary>
Public Class RptChartTests

    <Fact>
    Public Sub BuildChartSavesAJpegOfTheAskedSize()
        Dim Table As New DataTable
        Table.Columns.Add("Log Date")
        Table.Columns.Add("Elapsed Time(ms)")
        Table.Rows.Add("2026-12-01 09:00", "120")
        Table.Rows.Add("2026-12-01 13:00", "180")
        Table.Rows.Add("2026-12-02 09:00", "95")
        Dim Chart As solrero.Chart.obnetoChart = New Global.Chart.RptChart
        Chart.DataSet = New DataSet
        Chart.DataSet.Tables.Add(Table)
        Chart.ChartDirectory = IO.Path.GetDirectoryName(Chart.GetType().Assembly.Location) & IO.Path.DirectorySeparatorChar
        Chart.ChartHeight = 300
        Chart.ChartWidth = 450

        Assert.True(Chart.BuildChart())
        Using Image As Image = Image.FromFile(Chart.ChartName)
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, Image.RawFormat.Guid)
            Assert.Equal(450, Image.Width)
            Assert.Equal(300, Image.Height)
        End Using
    End Sub
End Class

Imports Xunit

Public Class CommonFunctionTests
    <Fact>
    Public Sub FormatsADateThreeWays()
        Dim page = PageHost.Open(Of CommonFunction)()
        Assert.Equal("05032024", page.Create_DateinSpecifiedFormat(1, "2024-03-05"))
        Assert.Equal("03052024", page.Create_DateinSpecifiedFormat(2, "2024-03-05"))
        Assert.Equal("20240305", page.Create_DateinSpecifiedFormat(3, "2024-03-05"))
        Assert.Null(page.Create_DateinSpecifiedFormat(1, ""))
    End Sub

    <Fact>
    Public Sub GivesTheLastDayOfAFinancialYearMonth()
        Dim page = PageHost.Open(Of CommonFunction)()
        Assert.Equal("20231130", page.returnEndDateString("2023-11-15"))
        Assert.Equal("20240131", page.returnEndDateString("2023-01-10"))
        Assert.Equal("20240229", page.returnEndDateString("2023-02-01"))
        Assert.Equal("20250228", page.returnEndDateString("2024-02-01"))
    End Sub
End Class

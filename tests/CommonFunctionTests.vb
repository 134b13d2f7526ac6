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

Public Class CommonFunctionDatabaseTests
    <Fact>
    Public Sub ReturnsTheSaleReportOfAnInvoice()
        Dim page = PageHost.Open(Of CommonFunction)("Company")
        Dim lines = page.ReturnData("Acme Traders", "S-1", "2", "1", "print").Tables(0)
        Assert.Equal("Acme Traders S-1 Pencil 50|Acme Traders S-1 Eraser 10", String.Join("|", lines.Rows.Cast(Of DataRow)().Select(Function(row) row("CompanyName") & " " & row("InvoiceNo") & " " & row("ItemName") & " " & row("Amount"))))
        Assert.Null(PageHost.Open(Of CommonFunction)("NoReportHere").ReturnData("Acme Traders", "S-1", "2", "1", "print"))
    End Sub

    <Fact>
    Public Sub WritesAnAmountInWords()
        Dim page = PageHost.Open(Of CommonFunction)("Company")
        Assert.Equal("One Thousand Two Hundred Thirty Four And 50/100", page.Return_Words("1234.5"))
        ' With one pooled connection, a call that keeps it makes the next one time out.
        Dim onePool = PageHost.Open(Of CommonFunction)("Company;Max Pool Size=1;Connect Timeout=1")
        Assert.Equal("Five", onePool.Return_Words("5"))
        Assert.Equal("Five", onePool.Return_Words("5"))
    End Sub

    <Fact>
    Public Sub IssuesInvoiceNumbers()
        Dim page = PageHost.Open(Of CommonFunction)("Company")
        Assert.Equal("INV-42", page.Return_InvoiceNo(2, "create"))
        Assert.Equal("INV-42", page.Return_InvoiceNo(2, "view"))
        Assert.Null(page.Return_InvoiceNo(9, "create"))
        Dim onePool = PageHost.Open(Of CommonFunction)("Company;Max Pool Size=1;Connect Timeout=1")
        Assert.Equal("INV-42", onePool.Return_InvoiceNo(2, "view"))
        Assert.Equal("INV-43", onePool.Return_InvoiceNo(2, "create"))
        ' Requests at the same time, each on its own page, get numbers of their own.
        Dim pages = Enumerable.Range(0, 8).Select(Function(i) PageHost.Open(Of CommonFunction)("Company")).ToList()
        Dim numbers = pages.AsParallel().WithDegreeOfParallelism(8).Select(Function(p) p.Return_InvoiceNo(2, "create")).ToList()
        Assert.Equal("INV-44 INV-45 INV-46 INV-47 INV-48 INV-49 INV-50 INV-51", String.Join(" ", numbers.OrderBy(Function(n) n.Length).ThenBy(Function(n) n)))
    End Sub
End Class

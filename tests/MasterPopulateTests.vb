Imports System.Web.UI.WebControls
Imports Xunit

Public Class MasterPopulateTests
    ''' <summary>The list as "text=value" items joined by "|".</summary>
    Friend Shared Function Items(ByVal list As DropDownList) As String
        Return String.Join("|", list.Items.Cast(Of ListItem)().Select(Function(item) item.Text & "=" & item.Value))
    End Function

    <Fact>
    Public Sub FillsTheFixedLists()
        Dim page = PageHost.Open(Of MasterPopulate)()
        Dim list As New DropDownList()
        page.Populate_HeadGroup(list)
        Assert.Equal("--Select Head Account --=0|ASSETS=1|LIABILITIES=2|INCOME=3|EXPENSE=4", Items(list))
        list = New DropDownList()
        page.Populate_Gender(list)
        Assert.Equal("--Select Gender--=|M=M|F=F", Items(list))
        list = New DropDownList()
        page.Populate_Martial(list)
        Assert.Equal("--Select Marital Status--=|Single=Single|Married=Married|Divorced=Divorced|Widowed=Widowed", Items(list))
        list = New DropDownList()
        page.Populate_Month(list)
        Assert.Equal("Select Month=0|April=4|May=5|June=6|July=7|August=8|September=9|October=10|November=11|December=12|January=1|February=2|March=3", Items(list))
        list = New DropDownList()
        page.Populate_Year(list)
        Assert.Equal(16, list.Items.Count)
        Assert.Equal("Select Year=0|2001=2001", Items(list).Substring(0, 23))
        Assert.Equal("2015=2015", list.Items(15).Text & "=" & list.Items(15).Value)
        list = New DropDownList()
        page.Populate_Tax_Register(list)
        Assert.Equal("-- Select Tax --=0|Tax1=0|Tax2=0|Tax3=0|Tax4=0", Items(list))
    End Sub

    <Fact>
    Public Sub FillsTheMonthsOfAFinancialYear()
        Dim page = PageHost.Open(Of MasterPopulate)()
        Dim list As New DropDownList()
        page.Populate_Month(list, "20230401", "20240331")
        Assert.Equal("Select Month=0|April 2023=4|May 2023=5|June 2023=6|July 2023=7|August 2023=8|September 2023=9|October 2023=10|November 2023=11|December 2023=12|January 2024=1|February 2024=2|March 2024=3", Items(list))
        list = New DropDownList()
        page.Populate_Month(list, "20230101", "20230331")
        Assert.Equal("Select Month=0|January 2023=1|February 2023=2|March 2023=3", Items(list))
    End Sub
End Class

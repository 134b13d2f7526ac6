Imports System.Web.UI.WebControls
Imports Xunit

Public Class MasterPopulateTests
    ''' <summary>The list that fill fills, as "text=value" items joined by "|".</summary>
    Private Shared Function Filled(ByVal fill As Action(Of DropDownList)) As String
        Dim list As New DropDownList()
        fill(list)
        ' An item with an empty value shows as "text=", so placeholders with blank values stay
        ' visible in the expected strings.
        Return String.Join("|", list.Items.Cast(Of ListItem)().Select(Function(item) item.Text & "=" & item.Value))
    End Function

    <Fact>
    Public Sub FillsTheFixedLists()
        Dim page = PageHost.Open(Of MasterPopulate)()
        ' These lists are built without the database. Some placeholders carry the value 0 and
        ' others an empty value, and each test pins which one applies.
        Assert.Equal("--Select Head Account --=0|ASSETS=1|LIABILITIES=2|INCOME=3|EXPENSE=4", Filled(AddressOf page.Populate_HeadGroup))
        Assert.Equal("--Select Gender--=|M=M|F=F", Filled(AddressOf page.Populate_Gender))
        Assert.Equal("--Select Marital Status--=|Single=Single|Married=Married|Divorced=Divorced|Widowed=Widowed", Filled(AddressOf page.Populate_Martial))
        ' With no range given, the months run from April and wrap round to March, and each value
        ' is the calendar month number.
        Assert.Equal("Select Month=0|April=4|May=5|June=6|July=7|August=8|September=9|October=10|November=11|December=12|January=1|February=2|March=3", Filled(Sub(list) page.Populate_Month(list)))
        Dim years = Filled(AddressOf page.Populate_Year)
        Assert.StartsWith("Select Year=0|2001=2001|2002=2002|", years)
        Assert.EndsWith("|2014=2014|2015=2015", years)
        ' The placeholder plus the years from 2001 to 2015 make 16 items, so only the two ends and
        ' the count are checked.
        Assert.Equal(16, years.Split("|"c).Length)
        ' Every tax item carries the value 0, the same value as the placeholder.
        Assert.Equal("-- Select Tax --=0|Tax1=0|Tax2=0|Tax3=0|Tax4=0", Filled(AddressOf page.Populate_Tax_Register))
    End Sub

    <Fact>
    Public Sub FillsTheMonthsOfAFinancialYear()
        Dim page = PageHost.Open(Of MasterPopulate)()
        ' When start and end are given in yyyyMMdd form, each month in the range gets its own
        ' year, which changes correctly after December. A three-month range yields just those
        ' three months.
        Assert.Equal("Select Month=0|April 2023=4|May 2023=5|June 2023=6|July 2023=7|August 2023=8|September 2023=9|October 2023=10|November 2023=11|December 2023=12|January 2024=1|February 2024=2|March 2024=3",
                     Filled(Sub(list) page.Populate_Month(list, "20230401", "20240331")))
        Assert.Equal("Select Month=0|January 2023=1|February 2023=2|March 2023=3", Filled(Sub(list) page.Populate_Month(list, "20230101", "20230331")))
    End Sub

    <Fact>
    Public Sub FillsTheMasterLists()
        Dim page = PageHost.Open(Of MasterPopulate)("Company")
        ' The account types are filtered by the head group's text; this list has no placeholder.
        Assert.Equal("Sundry Debtors=1|Bank=2", Filled(Sub(list) page.Populate_AccType(list, "ASSETS")))
        Assert.Equal("5%=5|12.5%=12.5", Filled(AddressOf page.Populate_VatRate))
        Assert.Equal("--Financial Year--=0|01/04/2022-31/03/2023=1|01/04/2023-31/03/2024=2|01/04/2024-31/03/2025=3", Filled(AddressOf page.Populate_FinancialYear))
        ' Years whose flag is 1 or NULL are left out.
        Assert.Equal("--Select Year--=0|01/04/2023=2", Filled(AddressOf page.Populate_FinYear))
        ' Countries are ordered by name rather than by id. Passing SQL text replaces the default
        ' query, and the placeholder is still added.
        Assert.Equal("--Select Country--=|Bhutan=2|India=1", Filled(Sub(list) page.Populate_Country(list)))
        Assert.Equal("--Select Country--=|India=1", Filled(Sub(list) page.Populate_Country(list, "SELECT CountryId, Country FROM Country WHERE CountryId = 1")))
        Assert.Equal("--Select Country--=|Nepal=7", Filled(AddressOf page.Populate_CompanyCountry))
        Assert.Equal("--Select Type--=|Proprietor=1|Partnership=2", Filled(AddressOf page.Populate_ConcernType))
        Assert.Equal("--Select Industry--=|Dairy=1|Textiles=2", Filled(AddressOf page.Populate_IndustriesType))
        ' This list reads the same industries as the list above, but uses a different order and
        ' gives its placeholder the value 0.
        Assert.Equal("--Select Industry--=0|Textiles=2|Dairy=1", Filled(AddressOf page.PopulateTemplate))
        Assert.Equal("--Select Designation--=|Manager=1|Clerk=2", Filled(Sub(list) page.Populate_Designation(list)))
        Assert.Equal("--Select Designation--=|Clerk=2", Filled(Sub(list) page.Populate_Designation(list, "SELECT DesignationId, Designation FROM Designation WHERE DesignationId = 2")))
        Assert.Equal("--Select NILetter--=|A=1|B=2", Filled(Sub(list) page.Populate_NILetter(list)))
        Assert.Equal("--Select NILetter--=|B=2", Filled(Sub(list) page.Populate_NILetter(list, "SELECT NIId, NILetter FROM NILetter WHERE NIId = 2")))
        Assert.Equal("--Select Nationality--=|Resident=1|Non-Resident=2", Filled(AddressOf page.Populate_Nationality))
        Assert.Equal("--Select Unit--=0|Box=2|Kg=1", Filled(AddressOf page.Populate_Unit))
        ' Item values here are text ids rather than numbers, and items are ordered by name.
        Assert.Equal("-- Select Item --=0|Eraser=I2|Pencil=I1", Filled(Sub(list) page.Populate_Item(list, 2)))
        Assert.Equal("-- Select Client --=0|Alpha Co=2|Zen Ltd=1", Filled(AddressOf page.Populate_Clients))
    End Sub

    <Fact>
    Public Sub FillsTheAccountListsOfAYear()
        Dim page = PageHost.Open(Of MasterPopulate)("Company")
        ' Every account list is for year 2, and each method picks its own subset. For example, the
        ' payment and receipt list has Rounding but not Petty Cash, and the bank list holds a
        ' single account.
        Assert.Equal("-- Select Account --=0|Petty Cash=12|Ravi=13|Sales=10|Supplier Co=14", Filled(Sub(list) page.Populate_Account(list, 2)))
        Assert.Equal("-- Select Account --=|Ravi=13|Rounding=82|Sales=10|Supplier Co=14", Filled(Sub(list) page.Populate_AccountForPmtRcpt(list, 2)))
        Assert.Equal("-- Select Account --=|Cash=5|HDFC Bank=11|Petty Cash=12", Filled(Sub(list) page.Populate_PrBankAccount(list, 2)))
        Assert.Equal("-- Select Account --=|HDFC Bank=11", Filled(Sub(list) page.Populate_BankAccount(list, 2)))
        Assert.Equal("-- Select Account --=|Cash=5|Petty Cash=12", Filled(Sub(list) page.Populate_CashAccount(list, 2)))
        ' Despite its placeholder text, this list holds seven accounts of the year and leaves out
        ' Cash.
        Assert.Equal("--Select Cash Account--=0|Discount=83|HDFC Bank=11|Petty Cash=12|Ravi=13|Rounding=82|Sales=10|Supplier Co=14", Filled(Sub(list) page.PopulateAllAccount(list, 2)))
        ' The customer and supplier lists use an ALL placeholder with value 0 and hold one account
        ' each.
        Assert.Equal("--ALL--=0|Ravi=13", Filled(Sub(list) page.populateCustomerAccountType(list, 2)))
        Assert.Equal("--ALL--=0|Supplier Co=14", Filled(Sub(list) page.populateSuppliersAccountType(list, 2)))
    End Sub

    <Fact>
    Public Sub FillsSubAccountsFromTheCallersProcedure()
        Dim page = PageHost.Open(Of MasterPopulate)("Company")
        ' The caller names the procedure, and the resulting list gets no placeholder item.
        Assert.Equal("Assets group=20", Filled(Sub(list) page.Populate_SubAccount("SubAccounts", list, 1, "2")))
    End Sub

    <Fact>
    Public Sub ListWithNoRowsGetsOnlyItsPlaceholder()
        Dim page = PageHost.Open(Of MasterPopulate)("Empty")
        ' With a database that returns no rows, each list still gets its placeholder, each with
        ' the same value it has when rows exist.
        Assert.Equal("--Select Country--=", Filled(Sub(list) page.Populate_Country(list)))
        Assert.Equal("-- Select Item --=0", Filled(Sub(list) page.Populate_Item(list, 2)))
    End Sub

    <Fact>
    Public Sub QueriesTheRmcsDatabase()
        Dim page = PageHost.Open(Of MasterPopulate)("Company")
        ' useRMCS returns a DataSet, and the test reads the first cell of its first table, which
        ' holds the member name.
        Assert.Equal("RMCS member", page.useRMCS("SELECT MemberName FROM Member").Tables(0).Rows(0)(0))
    End Sub
End Class

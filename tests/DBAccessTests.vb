Imports System.Data.SqlClient
Imports Xunit

Public Class DBAccessTests
    ''' <summary>
    ''' Reads the Name column of every row into one comma-joined string, in the order the reader
    ''' returns rows. It then closes the reader, so callers can pass a reader straight from a page
    ''' call; a result with no rows gives an empty string.
    ''' </summary>
    Private Shared Function Names(ByVal reader As SqlDataReader) As String
        Dim found As New List(Of String)
        While reader.Read()
            found.Add(reader("Name"))
        End While
        reader.Close()
        Return String.Join(",", found)
    End Function

    ''' <summary>
    ''' Counts Visit rows with the given note through the page's count method. The note is placed
    ''' between single quotes in the SQL text, so every note the tests pass is a plain word.
    ''' </summary>
    Private Shared Function Visits(ByVal page As DBAccess, ByVal note As String) As Integer
        Return page.RunSQLReturnRecordCount("SELECT COUNT(*) FROM Visit WHERE Note = '" & note & "'")
    End Function

    <Fact>
    Public Sub OpensTheSessionsDatabaseAndClosesIt()
        ' PageHost.Open stores "Company" in the session, and the assertion below checks that the
        ' opened connection points at that database.
        Dim page = PageHost.Open(Of DBAccess)("Company")
        Dim connection = page.OpenConnection()
        Assert.Equal(ConnectionState.Open, connection.State)
        Assert.Equal("Company", connection.Database)
        page.CloseConnection(connection)
        Assert.Equal(ConnectionState.Closed, connection.State)
    End Sub

    <Fact>
    Public Sub RunsStoredProcedures()
        Dim page = PageHost.Open(Of DBAccess)("Company")
        ' The same page runs procedures both with and without parameters, and rows come back in
        ' the order each procedure returns them.
        Assert.Equal("Asha Traders,Bala Stores,Chand Mills", Names(page.RunSPReturnDR("AllCustomers")))
        Assert.Equal("Asha Traders,Chand Mills", Names(page.RunSPReturnDR("CustomersIn", New SqlParameter("@City", "Pune"))))
        Dim table = page.RunSPReturnDataSet("CustomersIn", New SqlParameter("@City", "Chennai")).Tables(0)
        Assert.Equal("2 Bala Stores", table.Rows(0)("CustomerId") & " " & table.Rows(0)("Name"))
        ' The count is taken first, so the check after LogVisit needs exactly one new row, however
        ' many the table already holds.
        Dim before = Visits(page, "visit")
        page.RunSP("LogVisit")
        Assert.Equal(before + 1, Visits(page, "visit"))
        page.RunSP("LogVisitBy", New SqlParameter("@Note", "audit"))
        Assert.Equal(1, Visits(page, "audit"))
    End Sub

    <Fact>
    Public Sub ReadsAProceduresSuccessOutput()
        Dim page = PageHost.Open(Of DBAccess)("Company")
        ' The typed helpers give back the procedure's value directly: 2 customers in Pune, and the
        ' name stored for id 2.
        Assert.Equal(2, page.RunSPReturnInteger("CountCustomersIn", New SqlParameter("@City", "Pune")))
        Assert.Equal("Bala Stores", page.RunSPReturnString("CustomerName", New SqlParameter("@CustomerId", 2)))
    End Sub

    <Fact>
    Public Sub RunsSqlText()
        Dim page = PageHost.Open(Of DBAccess)("Company")
        Assert.Equal("Chand Mills", Names(page.RunSQLReturnDR("SELECT Name FROM Customer WHERE CustomerId = 3")))
        Assert.Equal("Asha Traders", Names(page.RunPassSQL("SELECT Name FROM Customer WHERE CustomerId = 1")))
        Dim data = page.RunSQLReturnDS("SELECT Name FROM Customer WHERE City = 'Pune'")
        ' The filled table is looked up by the name dsIdentity, so the DataSet method must give
        ' its table that name.
        Assert.Equal(2, data.Tables("dsIdentity").Rows.Count)
        page.RunSQL("INSERT INTO Visit (Note) VALUES ('text')")
        Assert.Equal(1, Visits(page, "text"))
    End Sub

    <Fact>
    Public Sub InsertsAndUpdatesFromNameValueArguments()
        Dim page = PageHost.Open(Of DBAccess)("Company")
        ' Each argument is an object with Name and Value; the lookup below checks that an
        ' apostrophe and an ampersand in a value are stored unchanged.
        page.RunSQLInsert("Customer", New ArrayList From {New With {.Name = "CustomerId", .Value = 9}, New With {.Name = "Name", .Value = "O'Brien & Co"}, New With {.Name = "City", .Value = "Goa"}})
        Assert.Equal("O'Brien & Co", Names(page.RunSQLReturnDR("SELECT Name FROM Customer WHERE CustomerId = 9 AND City = 'Goa'")))
        ' The second list holds the columns to set and the third the conditions, so only the row
        ' matching both id and name moves to Delhi.
        page.RunSQLUpdate("Customer", New ArrayList From {New With {.Name = "City", .Value = "Delhi"}}, New ArrayList From {New With {.Name = "CustomerId", .Value = 9}, New With {.Name = "Name", .Value = "O'Brien & Co"}})
        Assert.Equal(1, page.RunSQLReturnRecordCount("SELECT COUNT(*) FROM Customer WHERE CustomerId = 9 AND City = 'Delhi'"))
        ' A column the table lacks makes the server reject the statement, and the SqlException
        ' reaches the caller for insert and update alike.
        Assert.Throws(Of SqlException)(Sub() page.RunSQLInsert("Customer", New ArrayList From {New With {.Name = "Town", .Value = "Goa"}}))
        Assert.Throws(Of SqlException)(Sub() page.RunSQLUpdate("Customer", New ArrayList From {New With {.Name = "Town", .Value = "Goa"}}, New ArrayList From {New With {.Name = "CustomerId", .Value = 9}}))
    End Sub

    <Fact>
    Public Sub FailingSqlReachesTheCaller()
        Dim page = PageHost.Open(Of DBAccess)("Company")
        ' The page does not swallow the error: the server's message, which names the bad column,
        ' arrives intact.
        Dim failure = Assert.Throws(Of SqlException)(Sub() page.RunSQL("SELECT NoSuchColumn FROM Customer"))
        Assert.Contains("NoSuchColumn", failure.Message)
    End Sub
End Class

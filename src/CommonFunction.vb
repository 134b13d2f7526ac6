' Wraps database calls and string formatting for reports and invoices, built on the data-access
' helpers inherited from MasterPopulate. ReturnData fetches a report dataset through one stored
' procedure. Return_Words and Return_InvoiceNo run inline SQL, read the first row of a data reader
' and close it before returning. The two date methods are independent string builders that parse
' their input with Convert.ToDateTime and zero-pad day and month to two digits.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class CommonFunction
    Inherits MasterPopulate

    Public Function ReturnData(ByVal CompanyName As String, ByVal InvoiceNo As String, ByVal finYearId As String, ByVal Cmp_Id As String, ByVal callType As String) As DataSet

        Try
            Return RunSPReturnDataSet("SALEREPORT", New SqlParameter("@choice", callType), _
         New SqlParameter("@_CompanyName", CompanyName), _
         New SqlParameter("@PassInvoiceNo", InvoiceNo), _
         New SqlParameter("@DocType", "0"), _
         New SqlParameter("@_finYearId", finYearId), _
         New SqlParameter("@_Cmp_Id", Cmp_Id))
        Catch ex As Exception

        End Try

    End Function

    Public Function Return_Words(ByVal tot As String) As String
        Dim drw As SqlDataReader
        ' The total goes through CDec, which throws on non-numeric text. It is rendered with the
        ' invariant culture so the SQL always gets a period as the decimal separator: "1234.5"
        ' becomes fn_Number_To_Words(1234.5 ).
        Dim sql As String = "SELECT dbo.fn_Proper_Case(dbo.fn_Number_To_Words(" & CDec(tot).ToString(System.Globalization.CultureInfo.InvariantCulture) & " ))"
        Dim words As String = ""
        drw = RunSQLReturnDR(sql)
        ' Only the first column of the first row is used, and with no row the result stays the
        ' empty string.
        If drw.Read() Then
            words = drw.Item(0).ToString()
        End If
        drw.Close()
        Return words
    End Function

    Public Function Return_InvoiceNo(ByVal pintFinYrId As Integer, ByVal pstrMode As String) As String
        Dim lstrSQL As String
        Dim lstrInvoiceNo As String
        Dim ldrInvoice As SqlDataReader

        ' "create" returns the stored number plus one and saves that value. Any other mode returns
        ' the last number issued. With stored 41, create gives suffix "-42" and stores 42. The one
        ' UPDATE advances the counter and returns the new number, so no two calls get the same one.
        If pstrMode = "create" Then
            lstrSQL = "UPDATE INVNUMBER SET invIncreamentNo = ISNULL(invIncreamentNo,0)+1 " & _
                   "OUTPUT ISNULL(inserted.invSuffix,'') AS invSuffix , inserted.invIncreamentNo " & _
                   "WHERE invFinYearNofk = " & pintFinYrId
            ldrInvoice = RunSQLReturnDR(lstrSQL)

            If ldrInvoice.Read() Then
                lstrInvoiceNo = ldrInvoice.Item("invSuffix") & "-"
                lstrInvoiceNo = lstrInvoiceNo & Convert.ToString(ldrInvoice.Item("invIncreamentNo"))
            End If

        Else
            ' This mode leaves the counter unchanged and maps NULLs to '' and 0, so a row with
            ' neither value yields "-0".
            lstrSQL = "SELECT ISNULL(invSuffix,'') AS invSuffix , ISNULL(invIncreamentNo,0) AS invIncreamentNo " & _
               "FROM INVNUMBER WHERE invFinYearNofk = " & pintFinYrId
            ldrInvoice = RunSQLReturnDR(lstrSQL)

            If ldrInvoice.Read() Then
                lstrInvoiceNo = ldrInvoice.Item("invSuffix") & "-"
                lstrInvoiceNo = lstrInvoiceNo & Convert.ToString(ldrInvoice.Item("invIncreamentNo"))
            End If
        End If
        ' Closing here covers the reader opened in either branch.
        ldrInvoice.Close()

        Return lstrInvoiceNo
    End Function

    ''' <summary>
    ''' Format 1 gives ddMMyyyy, 2 gives MMddyyyy and 3 gives yyyyMMdd, so under format 1 day 5 of
    ''' month 3 becomes "0503" followed by the year. An empty string or any other Format value
    ''' leaves the result unassigned, and Nothing is returned. A parse failure writes the exception
    ''' to the current HTTP response and also returns Nothing.
    ''' </summary>
    Public Function Create_DateinSpecifiedFormat(ByVal Format As Integer, ByVal strDate As String) As String
        Try
            If strDate = "" Then
            Else
                Dim newDate As Date = Convert.ToDateTime(strDate)
                Dim Day As String
                Dim Month As String
                Dim Year As String
                If DateAndTime.Day(newDate) < 10 Then
                    Day = "0" & DateAndTime.Day(newDate)
                Else
                    Day = DateAndTime.Day(newDate)
                End If
                If DateAndTime.Month(newDate) < 10 Then
                    Month = "0" & DateAndTime.Month(newDate)
                Else
                    Month = DateAndTime.Month(newDate)
                End If
                Year = DateAndTime.Year(newDate)
                If Format = 1 Then
                    Create_DateinSpecifiedFormat = Day & Month & Year
                ElseIf Format = 2 Then
                    Create_DateinSpecifiedFormat = Month & Day & Year
                ElseIf Format = 3 Then
                    Create_DateinSpecifiedFormat = Year & Month & Day
                End If
            End If
        Catch ex As Exception
            HttpContext.Current.Response.Write("At Create_DateinSpecifiedFormat " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds a yyyyMMdd string for the last day of the input's month. May to December keep the
    ''' input's year, while January to March use the following year. February gets day 29 when that
    ''' following year is divisible by 4, otherwise 28. An empty input returns Nothing.
    ''' </summary>
    Public Function returnEndDateString(ByVal strDate As String) As String
        Dim endDate As String
        Dim newDate As Date
        Dim mm As String
        If strDate = "" Then
        Else
            newDate = Convert.ToDateTime(strDate)
            Dim dd As String
            Dim yy As String
            If DateAndTime.Day(newDate) < 10 Then
                dd = "0" & DateAndTime.Day(newDate)
            Else
                dd = DateAndTime.Day(newDate)
            End If
            If DateAndTime.Month(newDate) < 10 Then
                mm = "0" & DateAndTime.Month(newDate)
            Else
                mm = DateAndTime.Month(newDate)
            End If
            yy = DateAndTime.Year(newDate)
            If mm = "05" Or mm = "07" Or mm = "08" Or mm = "10" Or mm = "12" Then
                endDate = yy & mm & "31"
            ElseIf mm = "04" Or mm = "06" Or mm = "09" Or mm = "11" Then
                endDate = yy & mm & "30"
            ElseIf mm = "01" Or mm = "03" Then
                endDate = (Int(yy) + 1) & mm & "31"
            ElseIf mm = "02" Then
                If ((Int(yy) + 1) Mod 4 = 0) Then
                    endDate = (Int(yy) + 1) & mm & "29"
                Else
                    endDate = (Int(yy) + 1) & mm & "28"
                End If
            End If

            returnEndDateString = endDate
        End If
    End Function
End Class

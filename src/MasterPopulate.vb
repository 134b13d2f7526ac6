' Fills ASP.NET DropDownList controls with choice lists, either fixed in code or read from the
' database through query helpers inherited from DBAccess. Most database methods follow the same
' steps: build a SQL string, run it into a DataSet or data reader, bind a text column and a value
' column, then insert a placeholder item at index 0. The placeholder goes in after binding because
' DataBind replaces the list's items. The class-level sql, ds and dr fields are overwritten by
' whichever method runs, so a value left in them should not be relied on by the next call. Each
' method catches its own exceptions and none rethrows, so a caller gets a partly filled or
' unchanged list rather than an exception.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports System.Configuration

Public Class MasterPopulate : Inherits DBAccess
    ''' <summary>
    ''' Query text shared by most methods; each one assigns it fresh before running.
    ''' </summary>
    Private sql As String
    ''' <summary>
    ''' DataSet shared by most query methods; several methods declare a local ds that hides this
    ''' field.
    ''' </summary>
    Private ds As DataSet
    ''' <summary>
    ''' Reader shared by Populate_FinYear; Populate_Item and PopulateTemplate use their own local
    ''' readers instead.
    ''' </summary>
    Private dr As SqlDataReader

    ''' <summary>
    ''' Binds LedgerTypeMaster rows whose ParentGrpType contains acc_type. It inserts no
    ''' placeholder, and as a Function with no Return it hands back Nothing.
    ''' </summary>
    Public Function Populate_AccType(ByVal genericDropDown As DropDownList, ByVal acc_type as string)
        Dim ds As DataSet
        Dim strSql as String

        Try
            ' Doubling each single quote keeps the value inside the string literal, so Owner's is
            ' sent as Owner''s. With an empty acc_type the pattern is '%%', which matches every
            ' non-null ParentGrpType.
            strSql = "select * from LedgerTypeMaster where ParentGrpType like '%" & Replace(acc_type, "'", "''") & "%' "
            ds = Me.RunSQLReturnDS(strSql)
            ' With no rows the bind is skipped and whatever items the list already had are left as
            ' they are.
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "LadgerType"
                    .DataValueField = "LadgerID"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Dispose
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Error inPopulate_AccType <br>" & ex.ToString())
        End Try
    End Function

    Public Sub Populate_HeadGroup(ByVal genericDropDown As DropDownList)
        Try
            ' The integer values 0 to 4 are converted to the strings "0" to "4". Fixed insert
            ' positions push any existing items below these five.
            genericDropDown.Items.Insert(0, New ListItem("--Select Head Account --", 0))
            genericDropDown.Items.Insert(1, New ListItem("ASSETS", 1))
            genericDropDown.Items.Insert(2, New ListItem("LIABILITIES", 2))
            genericDropDown.Items.Insert(3, New ListItem("INCOME", 3))
            genericDropDown.Items.Insert(4, New ListItem("EXPENSE", 4))
        Catch ex As Exception
            Response.Write("Populate_HeadGroup - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Runs the stored procedure named by the caller with three fixed parameter names. The result
    ''' must expose t_GrpName and t_grpCode columns, and no placeholder is added.
    ''' </summary>
    Public Sub Populate_SubAccount(ByVal strProcedure As String, ByVal genericDropDown As DropDownList, ByVal intHeadGroupId As Integer, Optional ByVal strFinId As String = "0", Optional ByVal strTempIad As String = "0")
        Try
            Dim prmArray(2) As SqlParameter
            prmArray(0) = New SqlParameter("@PassAccCode", intHeadGroupId)
            prmArray(1) = New SqlParameter("@finYearId", strFinId)
            prmArray(2) = New SqlParameter("@tempId", strTempIad)

            ' strFinId and strTempIad default to "0" and are passed to the procedure as strings.
            ds = RunSPReturnDataSet(strProcedure, prmArray)
            ' Only the table count is checked, not the row count. An empty first table is still
            ' bound, which empties the list.
            If ds.Tables.Count > 0 Then
                With genericDropDown
                    .DataTextField = "t_GrpName"
                    .DataValueField = "t_grpCode"
                    ' The whole DataSet is bound with no DataMember, so the list takes its rows
                    ' from the first table.
                    .DataSource = ds
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Error in Populate_SubAccount - " & ex.ToString())
        End Try
    End Sub


    Public Sub Populate_VatRate(ByVal genericDropDown As DropDownList)
        Try
            ' ISNULL(vatRate,0) <> 0 drops both null and zero rates. The display text is the rate
            ' followed by a percent sign, while the value stays the bare rate.
            sql = " SELECT vatRate, CONVERT(VARCHAR,vatRate)+'%' AS Rate  FROM  VATRATE WHERE ISNULL(vatRate,0) <> 0 "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "Rate"
                    .DataValueField = "vatRate"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Populate_Country - " & ex.ToString())
        End Try
    End Sub

    Public Sub Populate_FinancialYear(ByVal genericDropDown As DropDownList)
        Try
            ' Each eight-character year/month/day value is cut into day, month and year and
            ' rejoined as DD/MM/YYYY. The start and end dates are joined with a dash into one
            ' display string per FINMST row.
            sql = " SELECT finmst_FinYearNoPk,  RIGHT(finmst_StartFinYear,2) +'/'+RIGHT(LEFT(finmst_StartFinYear,6),2) +'/'+LEFT(finmst_StartFinYear,4) + '-' +  RIGHT(finmst_EndFinYear,2) +'/'+RIGHT(LEFT(finmst_EndFinYear,6),2) +'/'+LEFT(finmst_EndFinYear,4)  AS FIN_YEAR FROM FINMST "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "FIN_YEAR"
                    .DataValueField = "finmst_FinYearNoPk"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            ' The placeholder's value is "0", while the country and similar lists below use "". A
            ' caller testing for "nothing chosen" must match the value used by the list it reads.
            genericDropDown.Items.Insert(0, New ListItem("--Financial Year--", 0))
        Catch ex As Exception
            Response.Write("Populate_Country - " & ex.ToString())
        End Try
    End Sub

    Public Sub Populate_Country(ByVal genericDropDown As DropDownList)
        Try
            ' Sorted by name so the list reads alphabetically. The placeholder is added after the
            ' bind even when there are no rows.
            sql = " select CountryId,Country from Country order by Country "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "Country"
                    .DataValueField = "CountryId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Country--", ""))
        Catch ex As Exception
            Response.Write("Populate_Country - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Runs caller-supplied SQL. Its result must contain Country and CountryId columns or DataBind
    ''' fails and the error is written out.
    ''' </summary>
    Public Sub Populate_Country(ByVal genericDropDown As DropDownList, ByVal sql as String)

        Try
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "Country"
                    .DataValueField = "CountryId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Country--", ""))
        Catch ex As Exception
            Response.Write("Populate_Country - " & ex.ToString())
        End Try
    End Sub

    Public Sub Populate_ConcernType(ByVal genericDropDown As DropDownList)
        Try
            ' Ordered by ConcernId rather than by name, so the list keeps the table's key order.
            sql = " select ConcernId,ConcernType from OACS_ConcernType order by ConcernId "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "ConcernType"
                    .DataValueField = "ConcernId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Type--", ""))
        Catch ex As Exception
            Response.Write("Populate_ConcernType - " & ex.ToString())
        End Try
    End Sub

    Public Sub Populate_IndustriesType(ByVal genericDropDown As DropDownList)
        Try
            ' Same OACS_TypeIndustry columns as PopulateTemplate, but sorted by tmp_ID and with an
            ' empty-string placeholder value.
            sql = " select tmp_ID,tmp_Name from OACS_TypeIndustry order by tmp_ID "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "tmp_Name"
                    .DataValueField = "tmp_ID"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Industry--", ""))
        Catch ex As Exception
            Response.Write("Populate_IndustriesType - " & ex.ToString())
        End Try
    End Sub

#Region "Populate Designation"
    Public Sub Populate_Designation(ByVal genericDropDown As DropDownList)
        Try
            ' No ORDER BY, so the row order is whatever the database returns.
            sql = "select DesignationId,Designation from Designation"
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "Designation"
                    .DataValueField = "DesignationId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Designation--", ""))
        Catch ex As Exception
            Response.Write("Populate_Designation - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Caller-supplied SQL must return Designation and DesignationId columns.
    ''' </summary>
    Public Sub Populate_Designation(ByVal genericDropDown As DropDownList, ByVal sql as String)
        Try
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "Designation"
                    .DataValueField = "DesignationId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Designation--", ""))
        Catch ex As Exception
            Response.Write("Populate_Designation - " & ex.ToString())
        End Try
    End Sub
#End Region

#Region "NILetter"
    Public Sub Populate_NILetter(ByVal genericDropDown As DropDownList)
        Try
            ' The query selects NIId while the bind uses NIID as the value field, so it relies on
            ' the column lookup matching those two spellings.
            sql = "select NIId, NILetter from NILetter"

            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "NILetter"
                    .DataValueField = "NIID"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select NILetter--", ""))
        Catch ex As Exception
            Response.Write("Populate_NILetter-" & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Caller-supplied SQL must return NILetter and NIID columns, as in the overload above.
    ''' </summary>
    Public Sub Populate_NILetter(ByVal genericDropDown As DropDownList, ByVal SQL As String)
        Try
            ds = RunSQLReturnDS(SQL)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "NILetter"
                    .DataValueField = "NIID"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select NILetter--", ""))
        Catch ex As Exception
            Response.Write("Populate_NILetter-" & ex.ToString())
        End Try
    End Sub
#end Region

    Public Sub Populate_Gender(ByVal genericDropDown As DropDownList)
        Try
            ' Text and value are the same single letter, so SelectedValue is "M" or "F", or "" for
            ' the placeholder.
            genericDropDown.Items.Insert(0, New ListItem("--Select Gender--", ""))
            genericDropDown.Items.Insert(1, New ListItem("M", "M"))
            genericDropDown.Items.Insert(2, New ListItem("F", "F"))
        Catch ex As Exception
            Response.Write("Populate_Designation - " & ex.ToString())
        End Try
    End Sub

    Public Sub Populate_Martial(ByVal genericDropDown As DropDownList)
        Try
            ' Each status's text is also its value, so stored values are these exact words.
            genericDropDown.Items.Insert(0, New ListItem("--Select Marital Status--", ""))
            genericDropDown.Items.Insert(1, New ListItem("Single", "Single"))
            genericDropDown.Items.Insert(2, New ListItem("Married", "Married"))
            genericDropDown.Items.Insert(3, New ListItem("Divorced", "Divorced"))
            genericDropDown.Items.Insert(4, New ListItem("Widowed", "Widowed"))
        Catch ex As Exception
            Response.Write("Populate_Designation - " & ex.ToString())
        End Try
    End Sub

    Public Sub Populate_Nationality(ByVal genericDropDown As DropDownList)
        Try
            ' The three-part name reads the table from the oacs database's default schema,
            ' whichever database the connection opens on.
            sql = "select ResStatusId,ResStatus from oacs..AS_ResidentialStatus "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "ResStatus"
                    .DataValueField = "ResStatusId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Nationality--", ""))
        Catch ex As Exception
            Response.Write("Populate_Nationality - " & ex.ToString())
        End Try
    End Sub

    Public Sub Populate_FinYear(ByVal genericDropDown As DropDownList)
        Try
            ' finmst_ActivatFlag <> 1 also drops rows where the flag is NULL, since a comparison
            ' with NULL is never true. Only the start date is shown, as DD/MM/YYYY, newest first.
            sql = "select Right(finmst_StartFinYear,2)+'/'+Left(Right(finmst_StartFinYear,4),2)+'/'+Left(finmst_StartFinYear,4) as FinDate, finmst_FinYearNoPk from finmst where finmst_ActivatFlag <>1 order by finmst_StartFinYear desc"
            ' A reader is forward-only, so DataBind can consume it just once. It is closed right
            ' after the bind.
            dr = RunSQLReturnDR(sql)
            If dr.HasRows Then
                With genericDropDown
                    .DataTextField = "FinDate"
                    .DataValueField = "finmst_FinYearNoPk"
                    .DataSource = dr
                    .DataBind()
                End With
            End If
            dr.Close()
            dr = Nothing
            ' This placeholder is inserted after the reader is closed and still uses value "0".
            genericDropDown.Items.Insert(0, New ListItem("--Select Year--", 0))
        Catch ex As Exception
            Response.Write("Populate_Country - " & ex.ToString())
        End Try
    End Sub

#Region "Pupulate Unit"

    Public Sub Populate_Unit(ByVal genericDropDown As DropDownList)
        Try
            sql = "SELECT UnitId, unitName FROM UnitMaster order by unitName "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "unitName"
                    .DataValueField = "UnitId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ' Here the placeholder goes in before the DataSet is released; the order does not
            ' matter because the items are already copied into the list.
            genericDropDown.Items.Insert(0, New ListItem("--Select Unit--", 0))
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Populate_Unit - " & ex.ToString())
        End Try
    End Sub

#End Region

    Public Sub Populate_Tax_Register(ByVal genericDropDown As DropDownList)
        Try
            ' All five entries, placeholder included, carry the value "0". A selection can only be
            ' told apart by SelectedIndex or by its text.
            genericDropDown.Items.Insert(0, New ListItem("-- Select Tax --", 0))
            genericDropDown.Items.Insert(1, New ListItem("Tax1", 0))
            genericDropDown.Items.Insert(2, New ListItem("Tax2", 0))
            genericDropDown.Items.Insert(3, New ListItem("Tax3", 0))
            genericDropDown.Items.Insert(4, New ListItem("Tax4", 0))
        Catch ex As Exception
            Response.Write("Populate_Tax_Register - " & ex.ToString())
        End Try
    End Sub

#Region "Populate Account."

    Public Sub Populate_Account(ByVal genericDropDown As DropDownList, ByVal FinYrId as Integer)
        Try
            ' Only rows flagged 'A', not of ledger type 'B', outside the listed account numbers,
            ' and in the given financial year. FinYrId is an Integer, so it enters the SQL text as
            ' plain digits.
            sql = "SELECT accmst_sAccName, accmst_nAccNo FROM ACCMST " & _
                    " WHERE accmst_cAccGrpFlg = 'A' and accmst_clDgType <> 'B' and " & _
                    " accmst_nAccNo not in(5,6,7,83,82) and " & _
                    " accmst_nFinYearNoFk=" & FinYrId & " order by accmst_sAccName "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "accmst_sAccName"
                    .DataValueField = "accmst_nAccNo"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            genericDropDown.Items.Insert(0, New ListItem("-- Select Account --", 0))
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Populate_Account - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Differs from Populate_Account by also excluding ledger type 'M' and by keeping account 82 in
    ''' the list. The placeholder value here is "".
    ''' </summary>
    Public Sub Populate_AccountForPmtRcpt(ByVal genericDropDown As DropDownList, ByVal FinYrId As Integer)
        Try
            sql = "SELECT accmst_sAccName, accmst_nAccNo FROM ACCMST " & _
                    " WHERE accmst_cAccGrpFlg = 'A' and accmst_clDgType not in('B','M') and " & _
                    " accmst_nAccNo not in(5,6,7,83) and " & _
                    " accmst_nFinYearNoFk=" & FinYrId & " order by accmst_sAccName "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "accmst_sAccName"
                    .DataValueField = "accmst_nAccNo"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            genericDropDown.Items.Insert(0, New ListItem("-- Select Account --", ""))
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Populate_AccountForPmtRcpt - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Takes only ledger types 'B' and 'M', which together are exactly the types
    ''' Populate_AccountForPmtRcpt leaves out.
    ''' </summary>
    Public Sub Populate_PrBankAccount(ByVal genericDropDown As DropDownList, ByVal finYrId as integer)
        Try
            sql = "SELECT accmst_sAccName, accmst_nAccNo FROM ACCMST" & _
                " WHERE accmst_cAccGrpFlg = 'A' and accmst_clDgType in('B','M') and " & _
                " accmst_nFinYearNoFk=" & finYrId & " order by accmst_sAccName "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "accmst_sAccName"
                    .DataValueField = "accmst_nAccNo"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            genericDropDown.Items.Insert(0, New ListItem("-- Select Account --", ""))
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Populate_Account - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Ledger type 'B' only; Populate_CashAccount below takes 'M' only.
    ''' </summary>
    Public Sub Populate_BankAccount(ByVal genericDropDown As DropDownList, ByVal FinYrId as Integer)
        Try
            sql = "SELECT accmst_sAccName, accmst_nAccNo FROM ACCMST" & _
                    " WHERE accmst_cAccGrpFlg = 'A' and accmst_clDgType ='B' and " & _
                    " accmst_nFinYearNoFk=" & FinYrId & " order by accmst_sAccName "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "accmst_sAccName"
                    .DataValueField = "accmst_nAccNo"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            genericDropDown.Items.Insert(0, New ListItem("-- Select Account --", ""))
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Populate_BankAccount - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Ledger type 'M' only; for the same year the two lists together match Populate_PrBankAccount.
    ''' </summary>
    Public Sub Populate_CashAccount(ByVal genericDropDown As DropDownList, ByVal finYrId as integer)
        Try
            sql = "SELECT accmst_sAccName, accmst_nAccNo FROM ACCMST" & _
                " WHERE accmst_cAccGrpFlg = 'A' and accmst_clDgType ='M' and " & _
                " accmst_nFinYearNoFk=" & finYrId & " order by accmst_sAccName "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "accmst_sAccName"
                    .DataValueField = "accmst_nAccNo"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            genericDropDown.Items.Insert(0, New ListItem("-- Select Account --", ""))
            ds.Clear()
            ds = Nothing
        Catch ex As Exception
            Response.Write("Populate_CashAccount - " & ex.ToString())
        End Try
    End Sub

#End Region

    Public Sub Populate_Item(ByVal genericDropDown As DropDownList, ByVal finYrId as integer)
        Try
            ' The value field is narmst_sItemCode, so SelectedValue is the item code, not a
            ' numeric key.
            sql = "SELECT narmst_sItemCode, narmst_sItemName FROM NARMST " & _
            " where narmst_nFinYearNoFk = " & finYrId & " order by narmst_sItemName"

            ' This local reader hides the class field dr, so the field is left untouched by this
            ' method.
            dim dr as SqlDataReader = RunSQLReturnDR(sql)
            If dr.HasRows Then
                With genericDropDown
                    .DataTextField = "narmst_sItemName"
                    .DataValueField = "narmst_sItemCode"
                    .DataSource = dr
                    .DataBind()
                End With
            End If
            ' The placeholder is added even when the reader had no rows, leaving a one-item list
            ' for an empty year.
            genericDropDown.Items.Insert(0, New ListItem("-- Select Item --", 0))
            dr.Close()
            dr = Nothing

        Catch ex As Exception
            Response.Write("Populate_Item - " & ex.ToString())

        End Try
    End Sub

#Region "Populate Clients"


    Public Sub Populate_Clients(ByVal genericDropDown As DropDownList)
        Try

            ' Value is CustomerId and the text is the name, sorted alphabetically, with a "0"
            ' placeholder.
            sql = "select CustomerId,CustomerName from aSClientsCustomer order by CustomerName"
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "CustomerName"
                    .DataValueField = "CustomerId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            genericDropDown.Items.Insert(0, New ListItem("-- Select Client --", 0))
            ds.Clear()
            ds = Nothing

        Catch ex As Exception
            Response.Write(ex.ToString())
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs arbitrary SQL on a separate connection and returns the filled DataSet. On any error it
    ''' writes a short message and returns Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function useRMCS(ByVal strSQL as String) as DataSet
        Try
            Dim strConString As String
            ' The connection string is the "ConnectionString" app setting with the text RMCS
            ' appended directly to its end.
            strConString = ConfigurationSettings.AppSettings("ConnectionString") & "RMCS"
            Dim objSqlConnection As new SqlConnection(strConString)
            objSqlConnection.Open()

            Dim dssql As new DataSet
            Dim dasql as new SqlDataAdapter(strSQL, objSqlConnection)
            ' The inner Finally closes the connection whether or not Fill throws. A Fill error
            ' then reaches the outer Catch.
            Try
                dasql.Fill(dssql)
            Finally
                CloseConnection(objSqlConnection)
            End Try
            dasql.Dispose
            return dssql
        Catch ex As Exception
            Response.Write("Error in useRMCS function")
        End Try
    End Function

#Region "Month"

    ''' <summary>
    ''' Lists months in the order April to March, but each value is the calendar month number, so
    ''' April carries 4 and January carries 1.
    ''' </summary>
    Public Sub Populate_Month(ByVal genericDropDown As DropDownList)
        Try
            genericDropDown.Items.Insert(0, New ListItem("Select Month", 0))
            genericDropDown.Items.Insert(1, New ListItem("April", 4))
            genericDropDown.Items.Insert(2, New ListItem("May", 5))
            genericDropDown.Items.Insert(3, New ListItem("June", 6))
            genericDropDown.Items.Insert(4, New ListItem("July", 7))
            genericDropDown.Items.Insert(5, New ListItem("August", 8))
            genericDropDown.Items.Insert(6, New ListItem("September", 9))
            genericDropDown.Items.Insert(7, New ListItem("October", 10))
            genericDropDown.Items.Insert(8, New ListItem("November", 11))
            genericDropDown.Items.Insert(9, New ListItem("December", 12))
            genericDropDown.Items.Insert(10, New ListItem("January", 1))
            genericDropDown.Items.Insert(11, New ListItem("February", 2))
            genericDropDown.Items.Insert(12, New ListItem("March", 3))
        Catch ex As Exception
            Response.Write(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Lists the months between two dates given as strings that start with a four-digit year and a
    ''' two-digit month. Each text is labelled with its year, but each value is only the month
    ''' number.
    ''' </summary>
    Public Sub Populate_Month(ByVal genericDropDown As DropDownList, ByVal finStartDate as string, ByVal finEndDate as string)
        Try
            genericDropDown.Items.Insert(0, New ListItem("Select Month", 0))
            Dim finStartDateYr, finEndDateYr, finStartDateMm, finEndDateMm, indx, monthIndx as Integer
            Dim mon As String() = New String(11) {}
            mon(0) = "January"
            mon(1) = "February"
            mon(2) = "March"
            mon(3) = "April"
            mon(4) = "May"
            mon(5) = "June"
            mon(6) = "July"
            mon(7) = "August"
            mon(8) = "September"
            mon(9) = "October"
            mon(10) = "November"
            mon(11) = "December"

            ' Left(…,4) gives the year and Substring(4,2) gives the month. A string shorter than
            ' six characters throws here, after the placeholder has already been added.
            finStartDateYr = CInt(Left(finStartDate, 4))
            finEndDateYr = CInt(Left(finEndDate, 4))
            finStartDateMm = CInt(finStartDate.Substring(4,2))
            finEndDateMm = CInt(finEndDate.Substring(4,2))
            monthIndx = 1
            ' With start month 04 of year Y and end month 03 of Y+1, the first loop adds April to
            ' December of Y (values 4 to 12). The second adds January to March of Y+1 (values 1 to
            ' 3), giving 12 months after the placeholder.
            If (finStartDateYr < finEndDateYr) Then
                For indx = (finStartDateMm - 1) To 11
                    genericDropDown.Items.Insert(monthIndx, New ListItem(mon(indx) & " " & finStartDateYr, indx + 1))
                    monthIndx = monthIndx + 1
                Next
                ' Only the start year and the end year contribute items; any whole years between
                ' them add nothing.
                For indx = 0 To (finEndDateMm - 1)
                    genericDropDown.Items.Insert(monthIndx, New ListItem(mon(indx) & " " & finEndDateYr, indx + 1))
                    monthIndx = monthIndx + 1
                Next
            Else
                ' For a range within one year the loop runs from the start month to the end month.
                ' If the end month is earlier, it adds nothing, and any exception is swallowed
                ' with no message.
                For indx = (finStartDateMm - 1) To ((finEndDateMm - 1))
                    genericDropDown.Items.Insert(monthIndx, New ListItem(mon(indx) & " " & finStartDateYr, indx + 1))
                    monthIndx = monthIndx + 1
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub
#End Region

    Public Sub Populate_Year(ByVal genericDropDown As DropDownList)
        Try
            genericDropDown.Items.Insert(0, New ListItem("Select Year", 0))
            Dim i As Integer
            ' Adds the years 2001 to 2015; each number is used as both text and value and is
            ' converted to a string.
            For i = 1 To 15
                genericDropDown.Items.Insert(i, New ListItem(2000 + i, 2000 + i))
            Next
        Catch ex As Exception
            Response.Write(ex.ToString())
        End Try
    End Sub

#Region " Populate Customer Account and Suppliers Account."

    Public Sub populateCustomerAccountType(ByVal genericDropdown As DropDownList, ByVal finyrid As Integer)
        Try
            ' ISNULL turns a missing name into an empty string, so the bound text is never null.
            ' Rows are ordered by account number, not by name.
            Dim strSql As String = "SELECT accmst_nAccNo, ISNULL(accmst_sAccName, '') AS accmst_sAccName " & _
                                    "FROM ACCMST  WHERE accmst_cAccGrpFlg = 'A' AND accmst_cLdgType='C' " & _
                                    "AND accmst_nFinYearNoFk= " & finyrid & _
                                    "  ORDER BY accmst_nAccNo"

            Dim ds As DataSet = RunSQLReturnDS(strSql)
            If ds.Tables(0).Rows.Count > 0 Then
                genericDropdown.DataTextField = "accmst_sAccName"
                genericDropdown.DataValueField = "accmst_nAccNo"
                genericDropdown.DataSource = ds.Tables(0)
                genericDropdown.DataBind()
            End If
            ' "--ALL--" with value "0" is a choice of every customer account rather than a prompt.
            ' Callers treat "0" as no filter.
            genericDropdown.Items.Insert(0, New ListItem("--ALL--", "0"))
            ds.Dispose()
            ds = Nothing
        Catch ex As Exception
            Current.Response.Write("Exception pulateAccountType - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Same as the customer version, but for ledger type 'S'.
    ''' </summary>
    Public Sub populateSuppliersAccountType(ByVal genericDropdown As DropDownList, ByVal finyrid As Integer)
        Try
            Dim strSql As String = "SELECT accmst_nAccNo, ISNULL(accmst_sAccName, '') AS accmst_sAccName " & _
                                    "FROM ACCMST  WHERE accmst_cAccGrpFlg = 'A' AND accmst_cLdgType='S' " & _
                                    "AND accmst_nFinYearNoFk= " & finyrid & _
                                    "  ORDER BY accmst_nAccNo"

            Dim ds As DataSet = RunSQLReturnDS(strSql)
            If ds.Tables(0).Rows.Count > 0 Then
                genericDropdown.DataTextField = "accmst_sAccName"
                genericDropdown.DataValueField = "accmst_nAccNo"
                genericDropdown.DataSource = ds.Tables(0)
                genericDropdown.DataBind()
            End If
            genericDropdown.Items.Insert(0, New ListItem("--ALL--", "0"))
            ds.Dispose()
            ds = Nothing
        Catch ex As Exception
            Current.Response.Write("Exception pulateAccountType - " & ex.ToString())
        End Try
    End Sub

#End Region

    Public Sub PopulateTemplate(ByVal genericDropdown As DropDownList)
        Try

            Dim dr As SqlDataReader
            ' Unsorted, with a "0" placeholder, unlike Populate_IndustriesType, which sorts and
            ' uses "".
            dr = RunSQLReturnDr("select tmp_ID,tmp_Name from OACS_TypeIndustry")
            If dr.HasRows Then
                genericDropdown.DataTextField = "tmp_Name"
                genericDropdown.DataValueField = "tmp_ID"
                genericDropdown.DataSource = dr
                genericDropdown.DataBind()
            End If
            genericDropdown.Items.Insert(0, New ListItem("--Select Industry--", 0))
            ' Closing the reader after the bind releases it; it cannot be rebound.
            dr.Close()
            dr = Nothing
        Catch ex As Exception
            Current.Response.Write("Exception PopulateTemplate - " & ex.ToString())
        End Try
    End Sub

    Public Sub PopulateAllAccount(ByVal genericDropdown As DropDownList, ByVal finYrId as integer)
        Try
            ' Covers every ledger type, excluding only accounts 5, 6 and 7, for the given year.
            ' The ds field is not cleared here and keeps this result.
            sql = "SELECT accmst_sAccName, accmst_nAccNo FROM ACCMST" & _
                    " WHERE accmst_cAccGrpFlg = 'A' AND accmst_nAccNo not in (5,6,7) and" & _
                    " accmst_nFinYearNoFk=" & finYrId & " order by accmst_sAccName "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "accmst_sAccName"
                    .DataValueField = "accmst_nAccNo"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ' The placeholder reads Cash Account even though the list is not limited to one ledger
            ' type. A failure anywhere in this method is swallowed with no message.
            genericDropdown.Items.Insert(0, New ListItem("--Select Cash Account--", 0))
        Catch ex As Exception
        End Try
    End Sub

#Region "Populate company Country"

    Public Sub Populate_CompanyCountry(ByVal genericDropDown As DropDownList)
        Try
            ' Reads aSCountry instead of the Country table used by Populate_Country, with the same
            ' column names and the same empty-string placeholder.
            sql = " select CountryId,Country from aSCountry order by Country "
            ds = RunSQLReturnDS(sql)
            If ds.Tables(0).Rows.Count > 0 Then
                With genericDropDown
                    .DataTextField = "Country"
                    .DataValueField = "CountryId"
                    .DataSource = ds.Tables(0).DefaultView
                    .DataBind()
                End With
            End If
            ds.Clear()
            ds = Nothing
            genericDropDown.Items.Insert(0, New ListItem("--Select Country--", ""))
        Catch ex As Exception
            Response.Write("Populate_Country - " & ex.ToString())
        End Try
    End Sub


#End Region
End Class

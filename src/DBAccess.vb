Imports System.Data.SqlClient
Imports System.Collections
Imports System.Configuration
Imports System.Web

Public Class DBAccess
    Inherits DataValidation
    'Variables Declared and the constant values are fetched from the web.config file
    Public ret_conn As SqlConnection
    Private cnn As String
    Private constr As String
    Public Function OpenConnection() As SqlConnection
        constr = ConfigurationSettings.AppSettings.Item("ConnectionString") & Session("DORROVIA.OACS.DBNAME")
        Try
            'checks whether cnn variable is nothing or not and returns the connection
            If cnn = String.Empty Then
                ret_conn = New SqlConnection(constr)
            Else
                ret_conn = New SqlConnection(cnn)
            End If
            'Opens the connection
            ret_conn.Open()
        Catch e As Exception
            'Passes any issue with the connection creation on to the caller
            Throw
        End Try
        Return ret_conn
    End Function

    Public Sub CloseConnection(ByVal conn As SqlConnection)
        Try
            'closes the incoming connection
            If conn IsNot Nothing Then
                If (conn.State And ConnectionState.Open) = ConnectionState.Open Then
                    Call conn.Close()
                    conn.Dispose()
                End If
            End If
        Catch e As Exception

        Finally
            'disposes the connection object
            conn = Nothing
        End Try
    End Sub

    'Function returns SQLDataReader object
    Public Function RunSPReturnDR(ByVal strSP As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSP, cn)
        cmd.CommandType = CommandType.StoredProcedure

        'Adds the paramters to the Command object
        Dim param As SqlParameter
        For Each param In commandParameters
            param = cmd.Parameters.Add(param)
            param.Direction = ParameterDirection.Input
        Next

        'creates the DataReader object and returns the output
        Dim DR As SqlDataReader 'SQLDataReader object
        Try
            DR = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            CloseConnection(cn)
            Throw
        End Try
        cmd.Dispose()
        Return DR
    End Function
    Public Function RunSPReturnDR(ByVal strSP As String) As SqlDataReader
        'creates the SQLConnection and SQLCommand objects
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSP, cn)
        cmd.CommandType = CommandType.StoredProcedure

        'creates the DataReader object and returns the output
        Dim DR As SqlDataReader 'SQLDataReader object
        Try
            DR = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            CloseConnection(cn)
            Throw
        End Try
        cmd.Dispose()
        Return DR
    End Function
    'Run a SP with return a 1 or 0 as a result
    Public Function RunSPReturnInteger(ByVal strSP As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Dim cn As SqlConnection = OpenConnection()
        Dim result As Integer
        Try
            Dim cmd As New SqlCommand(strSP, cn)
            cmd.CommandType = CommandType.StoredProcedure

            'Adds the paramters to the Command object
            Dim param As SqlParameter
            For Each param In commandParameters
                param = cmd.Parameters.Add(param)
                param.Direction = ParameterDirection.Input
            Next
            'Add Success output parameter
            param = cmd.Parameters.Add(New SqlParameter("@Success", SqlDbType.Int))
            param.Direction = ParameterDirection.Output

            cmd.ExecuteNonQuery()
            result = CInt(cmd.Parameters("@Success").Value)
            cmd.Dispose()
        Finally
            CloseConnection(cn)
        End Try
        Return result
    End Function

    'Run a SP with result as a String
    Public Function RunSPReturnString(ByVal strSP As String, ByVal ParamArray commandParameters() As SqlParameter) As String
        Dim cn As SqlConnection = OpenConnection()
        Dim result As String
        Try
            Dim cmd As New SqlCommand(strSP, cn)
            cmd.CommandType = CommandType.StoredProcedure

            'Adds the paramters to the Command object
            Dim param As SqlParameter
            For Each param In commandParameters
                param = cmd.Parameters.Add(param)
                param.Direction = ParameterDirection.Input
            Next
            'Add Success output parameter
            param = cmd.Parameters.Add(New SqlParameter("@Success", SqlDbType.VarChar, 8000))
            param.Direction = ParameterDirection.Output

            cmd.ExecuteNonQuery()
            result = CStr(cmd.Parameters("@Success").Value)
            cmd.Dispose()
        Finally
            CloseConnection(cn)
        End Try
        Return result
    End Function

    'Run a SP without any return values
    Public Function RunSP(ByVal strSP As String) As Object
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSP, cn)
        cmd.CommandType = CommandType.StoredProcedure

        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Dispose()
            CloseConnection(cn)
        End Try
    End Function

    Public Function RunSP(ByVal strSP As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSP, cn)
        cmd.CommandType = CommandType.StoredProcedure

        'Adds the paramters to the Command object
        Dim param As SqlParameter
        For Each param In commandParameters
            param = cmd.Parameters.Add(param)
            param.Direction = ParameterDirection.Input
        Next

        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Dispose()
            CloseConnection(cn)
        End Try
    End Function

    'run SP and return a dataset
    Public Function RunSPReturnDataSet(ByVal strSP As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
        Dim cn As SqlConnection = OpenConnection()
        Dim da As SqlDataAdapter
        Dim ds As New DataSet()
        da = New SqlDataAdapter(strSP, cn)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add params
        Dim param As SqlParameter
        For Each param In commandParameters
            da.SelectCommand.Parameters.Add(param)
            param.Direction = ParameterDirection.Input
        Next
        'fill the dataset and return
        Try
            da.Fill(ds)
        Finally
            CloseConnection(cn)
        End Try
        da.Dispose()
        Return ds
    End Function
    'functions require connection.
    Public Function RunSQLReturnDR(ByVal strSQL As String) As SqlDataReader
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSQL, cn)
        Dim DR As SqlDataReader
        Try
            DR = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            CloseConnection(cn)
            Throw
        End Try
        cmd.Dispose()
        Return DR
    End Function

    Public Function RunSQLReturnDS(ByVal strSQL As String) As DataSet
        Dim cn As SqlConnection = OpenConnection()
        Dim DA As SqlDataAdapter
        Dim DS As New DataSet()
        DA = New SqlDataAdapter(strSQL, cn)
        Try
            DA.Fill(DS, "dsIdentity")
        Finally
            CloseConnection(cn)
        End Try
        DA.Dispose()
        Return DS
    End Function

    'Function used to run a simple update insert or select statement with no dataset or data returned
    Public Sub RunSQL(ByVal strSQL As String)
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSQL, cn)
        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Dispose()
            CloseConnection(cn)
        End Try
    End Sub
    Public Sub RunSQLUpdate(ByVal TableName As String, ByVal args As ArrayList, ByVal whereArgs As ArrayList)
        Dim cn As SqlConnection = OpenConnection()
        Try
            Dim strsql As String
            Dim i As Integer
            Dim cmd As SqlCommand
            Dim arg As Object
            Try
                'Fill the SQL string with the names for update.
                strsql = "Update " & TableName & " Set "
                For i = 0 To args.Count - 1
                    arg = args(i)
                    strsql = strsql & arg.Name & "=@" & arg.Name & ","
                Next

                'Remove the trailing , sign
                strsql = strsql.Substring(0, strsql.Length - 1)

                'Add the where condition
                If whereArgs.Count <> 0 Then
                    strsql = strsql & " where "
                    For i = 0 To whereArgs.Count - 1
                        arg = whereArgs(i)
                        strsql = strsql & arg.Name & "=@" & arg.Name & " and "
                    Next
                    'Remove the trailing and sign
                    strsql = strsql.Substring(0, strsql.Trim.Length - 3)
                End If

                cmd = New SqlCommand(strsql, cn)

                'Add the parameters for update
                For i = 0 To args.Count - 1
                    arg = args(i)
                    cmd.Parameters.Add(New SqlParameter("@" & arg.Name, arg.Value.ToString))
                Next

                'Add the parameters for where condition
                For i = 0 To whereArgs.Count - 1
                    arg = whereArgs(i)
                    cmd.Parameters.Add(New SqlParameter("@" & arg.Name, arg.Value.ToString))
                Next

                cmd.ExecuteNonQuery()

                cmd.Dispose()
            Catch ex As Exception
                Throw
            End Try
        Finally
            CloseConnection(cn)
        End Try
    End Sub

    Public Sub RunSQLInsert(ByVal TableName As String, ByVal args As ArrayList)
        Dim cn As SqlConnection = OpenConnection()
        Try
            Dim strsql As String
            Dim i As Integer
            Dim cmd As SqlCommand
            Dim arg As Object
            Try
                'Fill the SQL string with the names for insert.
                strsql = "Insert into " & TableName & "("
                For i = 0 To args.Count - 1
                    arg = args(i)
                    strsql = strsql & arg.Name & ","
                Next
                'Remove the trailing , sign
                strsql = strsql.Substring(0, strsql.Length - 1)

                strsql = strsql & ") values("
                'Fill with parameter names
                For i = 0 To args.Count - 1
                    arg = args(i)
                    strsql = strsql & "@" & arg.Name & ","
                Next

                'Remove the trailing , sign
                strsql = strsql.Substring(0, strsql.Trim.Length - 1)

                strsql = strsql & ")"

                cmd = New SqlCommand(strsql, cn)

                'Add the parameters
                For i = 0 To args.Count - 1
                    arg = args(i)
                    cmd.Parameters.Add(New SqlParameter("@" & arg.Name, arg.Value.ToString))
                Next
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Catch ex As Exception
                Throw
            End Try
        Finally
            CloseConnection(cn)
        End Try
    End Sub
    'Function used to check if a particular record exists
    Public Function RunSQLReturnRecordCount(ByVal strSQL As String) As Integer
        'creates the SQLConnection and SQLCommand objects
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSQL, cn)
        Dim result As Integer = -1
        Try
            result = CInt(cmd.ExecuteScalar)
        Finally
            cmd.Dispose()
            CloseConnection(cn)
        End Try
        Return result
    End Function
    Public Function RunPassSQL(ByVal strSQL As String) As SqlDataReader
        'creates the SQLConnection and SQLCommand objects
        Dim cn As SqlConnection = OpenConnection()
        Dim cmd As New SqlCommand(strSQL, cn)
        Dim DR As SqlDataReader
        Try
            DR = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            CloseConnection(cn)
            Throw
        End Try
        cmd.Dispose()
        Return DR
    End Function
End Class

' Part of the SQL Server stand-in (see Tds.vb): runs T-SQL batches and kept procedures on SQLite
' through Mono.Data.Sqlite, one SQLite file a database, after turning the T-SQL that the library's
' SQL uses into SQLite's.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>What one statement gave back: its rows (when it has Columns), the rows it counted or
''' changed, or the error it failed with.</summary>
Public Class Result
    Public Columns As String()
    Public Rows As New List(Of Object())
    Public Count As Integer
    Public [Error] As String
End Class

''' <summary>A procedure kept by CREATE PROCEDURE: its parameter names and its statements.</summary>
Public Class Procedure
    Public Parameters As New List(Of String)
    Public Body As String
End Class

''' <summary>One connection's database: the SQLite file of that name in Folder.</summary>
Public Class Database
    Public Shared Folder As String
    Private Shared ReadOnly Procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly name As String
    Private ReadOnly connection As SqliteConnection
    Private ReadOnly attached As New HashSet(Of String)

    Public Sub New(ByVal databaseName As String)
        name = If(databaseName = "", "master", databaseName).ToLowerInvariant()
        connection = New SqliteConnection("Data Source=" & FileOf(name))
        connection.Open()
        Execute("PRAGMA busy_timeout = 5000", Nothing)
    End Sub

    Private Shared Function FileOf(ByVal databaseName As String) As String
        Return Path.Combine(Folder, databaseName.ToLowerInvariant() & ".db")
    End Function

    ''' <summary>Keeps a CREATE PROCEDURE, or runs the batch's statements (split at semicolons) until
    ''' one fails. variables holds the parameters by name without "@".</summary>
    Public Function RunBatch(ByVal sql As String, ByVal variables As Dictionary(Of String, Object)) As List(Of Result)
        Dim results As New List(Of Result)
        Dim create = Regex.Match(sql, "^(?:\s*--[^\n]*\n)*\s*CREATE\s+PROC(?:EDURE)?\s+(?:dbo\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If create.Success Then
            Dim kept As New Procedure With {.Body = create.Groups(3).Value}
            For Each parameter As Match In Regex.Matches(create.Groups(2).Value, "@(\w+)")
                kept.Parameters.Add(parameter.Groups(1).Value)
            Next
            SyncLock Procedures
                Procedures(name & "." & create.Groups(1).Value) = kept
            End SyncLock
            results.Add(New Result)
            Return results
        End If
        For Each statement In Regex.Split(sql, ";(?=(?:[^']*'[^']*')*[^']*$)")
            If Regex.Replace(statement, "--.*", "").Trim() = "" Then Continue For
            Try
                results.Add(Execute(statement, variables))
            Catch ex As Exception
                results.Add(New Result With {.Error = Regex.Replace(ex.Message, "^SQLite error\s*", "")})
                Exit For
            End Try
        Next
        Return results
    End Function

    ''' <summary>Runs a kept procedure; a parameter that the call leaves out is NULL.</summary>
    Public Function RunProcedure(ByVal procedureName As String, ByVal variables As Dictionary(Of String, Object)) As List(Of Result)
        Dim kept As Procedure = Nothing
        SyncLock Procedures
            Procedures.TryGetValue(name & "." & Regex.Replace(procedureName, "^dbo\.|[\[\]]", ""), kept)
        End SyncLock
        If kept Is Nothing Then Return New List(Of Result) From {New Result With {.Error = "Could not find stored procedure '" & procedureName & "'."}}
        For Each parameter In kept.Parameters
            If Not variables.ContainsKey(parameter) Then variables(parameter) = DBNull.Value
        Next
        Return RunBatch(kept.Body, variables)
    End Function

    ''' <summary>Runs one statement. SELECT @name = expression ... sets the variable to the last
    ''' row's value instead of returning rows.</summary>
    Private Function Execute(ByVal statement As String, ByVal variables As Dictionary(Of String, Object)) As Result
        Dim assign = Regex.Match(statement, "^\s*SELECT\s+@(\w+)\s*=(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If assign.Success Then statement = "SELECT " & assign.Groups(2).Value
        ' UPDATE ... OUTPUT inserted.column ... WHERE ...: SQLite returns the new values by RETURNING.
        Dim output = Regex.Match(statement, "^(\s*UPDATE\b.*?)\bOUTPUT\b(.*?)\b(WHERE\b.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If output.Success Then statement = output.Groups(1).Value & output.Groups(3).Value & " RETURNING " & Regex.Replace(output.Groups(2).Value, "\binserted\.", "", RegexOptions.IgnoreCase)
        Dim result As New Result
        Using command As New SqliteCommand(Translate(statement), connection)
            If variables IsNot Nothing Then
                For Each variable In variables
                    command.Parameters.AddWithValue("@" & variable.Key, variable.Value)
                Next
            End If
            Using reader = command.ExecuteReader()
                If reader.FieldCount > 0 Then
                    result.Columns = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        result.Rows.Add(row)
                    End While
                    result.Count = result.Rows.Count
                Else
                    result.Count = Math.Max(reader.RecordsAffected, 0)
                End If
            End Using
        End Using
        If assign.Success Then
            If result.Rows.Count > 0 Then variables(assign.Groups(1).Value) = result.Rows.Last()(0)
            result.Columns = Nothing
        End If
        Return result
    End Function

    ''' <summary>T-SQL to SQLite, outside string literals: ISNULL, CONVERT(VARCHAR, x), LEFT and
    ''' RIGHT, + beside a string literal as concatenation, N'' literals, the prefix dbo. and
    ''' database..table (the other database attached under its name).</summary>
    Private Function Translate(ByVal sql As String) As String
        Dim parts = Regex.Split(sql, "('(?:[^']|'')*')")
        For i = 0 To parts.Length - 1 Step 2
            Dim code = parts(i)
            code = Regex.Replace(code, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            code = Regex.Replace(code, "\bCONVERT\s*\(\s*N?VARCHAR\s*(\(\s*\d+\s*\))?\s*,", "PRINTF('%s',", RegexOptions.IgnoreCase)
            code = Regex.Replace(code, "\b(LEFT|RIGHT)\s*\(", "TSQL_$1(", RegexOptions.IgnoreCase)
            code = Regex.Replace(code, "\bdbo\.", "", RegexOptions.IgnoreCase)
            code = Regex.Replace(code, "\b(\w+)\.\.", AddressOf OtherDatabase)
            If i > 0 Then code = Regex.Replace(code, "^\s*\+", " || ")
            If i < parts.Length - 1 Then code = Regex.Replace(Regex.Replace(code, "\bN$", ""), "\+\s*$", " || ")
            parts(i) = code
        Next
        Return String.Concat(parts)
    End Function

    Private Function OtherDatabase(ByVal reference As Match) As String
        Dim other = reference.Groups(1).Value.ToLowerInvariant()
        If other = name Then Return ""
        If attached.Add(other) Then
            Using attach As New SqliteCommand("ATTACH DATABASE @file AS " & other, connection)
                attach.Parameters.AddWithValue("@file", FileOf(other))
                attach.ExecuteNonQuery()
            End Using
        End If
        Return other & "."
    End Function
End Class

''' <summary>LEFT(text, n) for SQLite, which can't parse left( as a function call.</summary>
<SqliteFunction(Name:="TSQL_LEFT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TsqlLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Dim text = Convert.ToString(args(0), CultureInfo.InvariantCulture)
        Return text.Substring(0, Math.Min(CInt(args(1)), text.Length))
    End Function
End Class

''' <summary>RIGHT(text, n) for SQLite.</summary>
<SqliteFunction(Name:="TSQL_RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class TsqlRight
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Dim text = Convert.ToString(args(0), CultureInfo.InvariantCulture)
        Return text.Substring(text.Length - Math.Min(CInt(args(1)), text.Length))
    End Function
End Class

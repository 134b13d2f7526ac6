' Part of the SQL Server stand-in (see Tds.vb): the application database's T-SQL functions
' dbo.fn_Number_To_Words and dbo.fn_Proper_Case, which SQLite can't hold, registered as SQLite functions.
Imports System.Globalization
Imports Mono.Data.Sqlite

''' <summary>fn_Number_To_Words(amount): the whole part in English words, with a non-zero fraction
''' as " and NN/100".</summary>
<SqliteFunction(Name:="fn_Number_To_Words", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class NumberToWords
    Inherits SqliteFunction
    Private Shared ReadOnly Ones As String() = {"", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten",
        "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen"}
    Private Shared ReadOnly Tens As String() = {"", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety"}
    Private Shared ReadOnly Scales As String() = {"", " thousand", " million", " billion"}

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Dim amount = Convert.ToDecimal(args(0), CultureInfo.InvariantCulture)
        Dim whole = CLng(Math.Truncate(amount))
        Dim cents = CInt(Math.Round((amount - whole) * 100))
        Dim words As New List(Of String)
        Dim scale = 0
        Do
            Dim group = CInt(whole Mod 1000)
            If group > 0 Then words.Insert(0, Hundreds(group) & Scales(scale))
            whole \= 1000
            scale += 1
        Loop While whole > 0
        Dim text = If(words.Count = 0, "zero", String.Join(" ", words))
        Return If(cents = 0, text, text & " and " & cents.ToString("00") & "/100")
    End Function

    Private Shared Function Hundreds(ByVal n As Integer) As String
        Dim words As New List(Of String)
        If n >= 100 Then words.Add(Ones(n \ 100) & " hundred")
        n = n Mod 100
        If n >= 20 Then
            words.Add(Tens(n \ 10) & If(n Mod 10 > 0, " " & Ones(n Mod 10), ""))
        ElseIf n > 0 Then
            words.Add(Ones(n))
        End If
        Return String.Join(" ", words)
    End Function
End Class

''' <summary>fn_Proper_Case(text): each word's first letter upper case, the rest lower.</summary>
<SqliteFunction(Name:="fn_Proper_Case", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class ProperCase
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Return String.Join(" ", CStr(args(0)).Split(" "c).Select(Function(word) If(word = "", word, word.Substring(0, 1).ToUpperInvariant() & word.Substring(1).ToLowerInvariant())))
    End Function
End Class

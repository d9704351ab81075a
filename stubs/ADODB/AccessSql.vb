' Stand-in for the Access (Jet) database engine: opens the host's "Provider=…;Data Source=<file>" as a SQLite file and rewrites the reports' Access SQL for SQLite.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB

    ''' <summary>Dates are stored as text, "yyyy-MM-dd", or "yyyy-MM-dd HH:mm:ss" when they hold a
    ''' time, so that text order is date order; #date# literals and Date parameters become the same
    ''' text. Access functions that SQLite lacks run as the user functions acc (scalar) and accagg
    ''' (aggregate), named by their first argument.</summary>
    Public NotInheritable Class AccessSql
        Private Shared ReadOnly Scalars As New HashSet(Of String) From {"format", "val", "str", "mid", "len", "dateadd"}
        Private Shared ReadOnly Aggregates As New HashSet(Of String) From {"first", "last"}
        ' Functions whose result is a number: a quoted number compared with them is taken as a number, as Access does.
        Private Shared ReadOnly Numeric As New HashSet(Of String) From {"val", "len", "sum", "count"}
        Private Const NumericList As String = "(in)"
        Private Const ValFormat As String = "(val format)"
        Private Shared ReadOnly DateLike As New Regex("^\s*\d{1,4}[/\-.]\d{1,2}[/\-.]\d{1,4}\s*$")

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(AccessFunction))
            SqliteFunction.RegisterFunction(GetType(AccessAggregate))
        End Sub

        ''' <summary>Opens the file named by Data Source; its Windows "\" separators become "/".</summary>
        Public Shared Function OpenDb(ByVal connectionString As String) As SqliteConnection
            Dim file As String = ""
            For Each part As String In connectionString.Split(";"c)
                Dim kv() As String = part.Split({"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().ToLowerInvariant() = "data source" Then file = kv(1).Trim().Replace("\", "/")
            Next
            Dim db As New SqliteConnection("Data Source=" & file & ";FailIfMissing=True")
            db.Open()
            Return db
        End Function

        Public Shared Function CreateCommand(ByVal db As SqliteConnection, ByVal sql As String, ByVal values As IEnumerable(Of Object), Optional ByVal accessSql As Boolean = True) As SqliteCommand
            Dim cmd As New SqliteCommand(If(accessSql, Translate(sql), sql), db)
            For Each v As Object In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = v})
            Next
            Return cmd
        End Function

        Public Shared Function DateText(ByVal d As Date) As String
            Return d.ToString(If(d.TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A value as it is stored: dates as text, booleans as 1 and 0.</summary>
        Public Shared Function DbValue(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return DateText(CDate(v))
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Return v
        End Function

        ''' <summary>A parameter's value converted to its ADO type. Text that is a date, such as
        ''' "01/31/2019", is read the way Jet reads a #date# literal and compares as a date.</summary>
        Public Shared Function ParameterValue(ByVal type As DataTypeEnum, ByVal v As Object) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            Select Case type
                Case DataTypeEnum.adDate : v = CDate(v)
                Case DataTypeEnum.adDouble : v = CDbl(v)
                Case DataTypeEnum.adInteger : v = CInt(v)
                Case DataTypeEnum.adVarWChar : v = CStr(v)
            End Select
            If TypeOf v Is String AndAlso DateLike.IsMatch(CStr(v)) Then Return DateText(ParseLiteral(CStr(v)))
            Return DbValue(v)
        End Function

        ''' <summary>A stored value as ADO gives it: Null as DBNull, dates as Date, INTEGER as
        ''' Integer, and computed whole numbers (sums, counts) as Double.</summary>
        Public Shared Function ReadValue(ByVal r As SqliteDataReader, ByVal i As Integer) As Object
            If r.IsDBNull(i) Then Return DBNull.Value
            Dim v As Object = r.GetValue(i)
            Dim declared As String = r.GetDataTypeName(i)
            If TypeOf v Is Long Then
                If declared = "" Then Return CDbl(v)
                Dim n As Long = CLng(v)
                If n >= Integer.MinValue AndAlso n <= Integer.MaxValue Then Return CInt(n)
            ElseIf TypeOf v Is String AndAlso declared = "" Then
                Dim d As Date
                If Date.TryParseExact(CStr(v), {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            End If
            Return v
        End Function

        ''' <summary>Stored date text, or any other text read as a date in the machine's culture, as Access reads text.</summary>
        Public Shared Function ToDate(ByVal v As Object) As Date
            Dim d As Date
            If TypeOf v Is String AndAlso Date.TryParseExact(CStr(v), {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            d = CDate(v)
            ' A time alone is a time on 30 Dec 1899, as Access keeps it.
            Return If(d.Date = Date.MinValue, New Date(1899, 12, 30).Add(d.TimeOfDay), d)
        End Function

        ''' <summary>The text of a #…# literal: month first where that is a valid date, else day
        ''' first; a month may be named (31-Jan-2019); a time alone falls on 30 Dec 1899.</summary>
        Public Shared Function ParseLiteral(ByVal s As String) As Date
            s = s.Trim()
            Dim m As Match = Regex.Match(s, "^(\d{1,4})[/\-.\s]+(\d{1,2}|[A-Za-z]+)[/\-.\s]+(\d{1,4})\s*(.*)$")
            If Not m.Success Then Return New Date(1899, 12, 30).Add(Date.Parse(s, CultureInfo.InvariantCulture).TimeOfDay)
            Dim a As Integer = CInt(m.Groups(1).Value), c As Integer = CInt(m.Groups(3).Value), b As Integer
            If Not Integer.TryParse(m.Groups(2).Value, b) Then b = Date.ParseExact(m.Groups(2).Value.Substring(0, 3), "MMM", CultureInfo.InvariantCulture).Month
            Dim y, mo, d As Integer
            If m.Groups(1).Value.Length > 2 Then
                y = a : mo = b : d = c
            ElseIf Not Integer.TryParse(m.Groups(2).Value, Nothing) Then
                d = a : mo = b : y = c
            ElseIf a <= 12 AndAlso b <= Date.DaysInMonth(If(c < 100, 2000 + c, c), a) Then
                mo = a : d = b : y = c
            Else
                d = a : mo = b : y = c
            End If
            If y < 100 Then y += If(y < 30, 2000, 1900)
            Dim result As New Date(y, mo, d)
            If m.Groups(4).Value <> "" Then result = result.Add(Date.Parse(m.Groups(4).Value, CultureInfo.InvariantCulture).TimeOfDay)
            Return result
        End Function

        ''' <summary>Rewrites Access SQL for SQLite, token by token, leaving quoted text alone:
        ''' #date# literals, &amp; and string + as ||, / as floating division, Access functions as
        ''' acc/accagg calls, and a quoted number compared with a numeric function (= '5', In ('5'))
        ''' as a number.</summary>
        Public Shared Function Translate(ByVal sql As String) As String
            Dim o As New StringBuilder
            Dim opens As New Stack(Of String)
            Dim prev As String = "", prev2 As String = "", closedNumeric As Boolean = False
            Dim orderAt As Integer = -1
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If Char.IsWhiteSpace(c) Then
                    o.Append(c) : i += 1 : Continue While
                End If
                Dim j As Integer = i + 1
                Dim tok As String, outText As String
                If c = "'"c Then
                    While j < sql.Length AndAlso (sql(j) <> "'"c OrElse (j + 1 < sql.Length AndAlso sql(j + 1) = "'"c))
                        j += If(sql(j) = "'"c, 2, 1)
                    End While
                    j += 1
                    tok = sql.Substring(i, j - i) : outText = tok
                    Dim inner As String = tok.Substring(1, tok.Length - 2).Trim(), n As Double
                    Dim afterNumeric As Boolean = prev2 = ")" AndAlso closedNumeric AndAlso Regex.IsMatch(prev, "^(=|<>|<|>|<=|>=)$")
                    If (afterNumeric OrElse (opens.Count > 0 AndAlso opens.Peek() = NumericList)) AndAlso Double.TryParse(inner, NumberStyles.Float, CultureInfo.InvariantCulture, n) Then outText = n.ToString(CultureInfo.InvariantCulture)
                ElseIf c = "#"c Then
                    j = sql.IndexOf("#"c, i + 1) + 1
                    outText = "'" & DateText(ParseLiteral(sql.Substring(i + 1, j - i - 2))) & "'" : tok = outText
                ElseIf c = "["c Then
                    j = sql.IndexOf("]"c, i) + 1
                    tok = sql.Substring(i, j - i) : outText = tok
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                    While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "."c OrElse sql(j) = "$"c)
                        j += 1
                    End While
                    tok = sql.Substring(i, j - i) : outText = tok
                    Dim k As Integer = j
                    While k < sql.Length AndAlso Char.IsWhiteSpace(sql(k))
                        k += 1
                    End While
                    Dim name As String = tok.ToLowerInvariant()
                    ' Access takes an ORDER BY in each member of a UNION, SQLite only at its end: the members' go.
                    If opens.Count = 0 AndAlso name = "order" Then orderAt = o.Length
                    If opens.Count = 0 AndAlso name = "union" AndAlso orderAt >= 0 Then o.Length = orderAt : orderAt = -1
                    If k < sql.Length AndAlso sql(k) = "("c AndAlso (Scalars.Contains(name) OrElse Aggregates.Contains(name)) Then
                        outText = If(Scalars.Contains(name), "acc('", "accagg('") & name & "',"
                        ' Format compared with a numeric function is taken as a number too.
                        If name = "format" AndAlso prev2 = ")" AndAlso closedNumeric AndAlso Regex.IsMatch(prev, "^(=|<>|<|>|<=|>=)$") Then outText = "acc('val'," & outText : name = ValFormat
                        opens.Push(name)
                        j = k + 1 : tok = "("
                    End If
                ElseIf c = "("c Then
                    tok = "(" : outText = tok
                    ' A parenthesised member of a UNION, "(select …) union (select …)", or a bracketed
                    ' subquery of an IN, "x in ((select …))", is a subquery to SQLite.
                    If (Regex.IsMatch(prev, "^(union|all|)$", RegexOptions.IgnoreCase) OrElse (prev = "(" AndAlso prev2.ToLowerInvariant() = "in")) AndAlso Regex.IsMatch(sql.Substring(j), "^\s*select\b", RegexOptions.IgnoreCase) Then outText = "select * from ("
                    opens.Push(If(prev2 = ")" AndAlso closedNumeric AndAlso prev.ToLowerInvariant() = "in", NumericList, prev.ToLowerInvariant()))
                ElseIf c = ")"c Then
                    ' Access compares text without regard to case: Format(d, 'MMM yy') In ('APR 19').
                    tok = ")" : outText = If(opens.Count = 0, tok, If(opens.Peek() = ValFormat, "))", If(opens.Peek() = "format", ") COLLATE NOCASE ", tok)))
                    closedNumeric = opens.Count > 0 AndAlso Numeric.Contains(opens.Pop())
                ElseIf c = "/"c Then
                    ' Access divides as floating point, SQLite keeps two integers integral.
                    tok = "/" : outText = "*1.0/"
                ElseIf c = "&"c Then
                    tok = "&" : outText = "||"
                ElseIf c = "<"c OrElse c = ">"c OrElse c = "="c Then
                    While j < sql.Length AndAlso "<>=".IndexOf(sql(j)) >= 0
                        j += 1
                    End While
                    tok = sql.Substring(i, j - i) : outText = tok
                ElseIf c = "+"c AndAlso (prev.StartsWith("'") OrElse sql.Substring(j).TrimStart().StartsWith("'")) Then
                    tok = "+" : outText = "||"
                Else
                    tok = c : outText = tok
                End If
                o.Append(outText)
                prev2 = prev : prev = tok
                i = j
            End While
            Return o.ToString()
        End Function

        ''' <summary>Access's Format with a date format: y, m and d in any case, as in Access
        ''' ("MMM yy" gives "Jan 19"); other characters stand as they are.</summary>
        Friend Shared Function FormatDate(ByVal d As Date, ByVal accessFormat As String) As String
            Dim net As New StringBuilder
            For Each run As Match In Regex.Matches(accessFormat, "([yY]+|[mM]+|[dD]+|.)")
                Select Case Char.ToLowerInvariant(run.Value(0))
                    Case "y"c, "d"c : net.Append(run.Value.ToLowerInvariant())
                    Case "m"c : net.Append(run.Value.ToUpperInvariant())
                    Case Else : net.Append("\" & run.Value)
                End Select
            Next
            Return d.ToString(If(net.Length = 1, "%", "") & net.ToString(), CultureInfo.CurrentCulture)
        End Function
    End Class

    <SqliteFunction(Name:="acc", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class AccessFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Dim v As Object = args(1)
            If IsDBNull(v) Then Return DBNull.Value
            Select Case CStr(args(0))
                Case "format" : Return AccessSql.FormatDate(AccessSql.ToDate(v), CStr(args(2)))
                Case "val" : Return If(TypeOf v Is String, Conversion.Val(CStr(v)), CDbl(v))
                Case "str" : Return Conversion.Str(v)
                Case "mid" : Return If(args.Length > 3, Mid(CStr(v), CInt(args(2)), CInt(args(3))), Mid(CStr(v), CInt(args(2))))
                Case "len" : Return Len(CStr(v))
                Case Else ' dateadd(interval, number, date)
                    If IsDBNull(args(3)) Then Return DBNull.Value
                    Return AccessSql.DateText(DateAndTime.DateAdd(CStr(v), CDbl(args(2)), AccessSql.ToDate(args(3))))
            End Select
        End Function
    End Class

    ''' <summary>First and Last: the value of the group's first or last row.</summary>
    <SqliteFunction(Name:="accagg", Arguments:=2, FuncType:=FunctionType.Aggregate)>
    Public Class AccessAggregate
        Inherits SqliteFunction

        Public Overrides Sub [Step](ByVal args() As Object, ByVal stepNumber As Integer, ByRef contextData As Object)
            If contextData Is Nothing OrElse CStr(args(0)) = "last" Then contextData = New Object() {args(1)}
        End Sub

        Public Overrides Function Final(ByVal contextData As Object) As Object
            Return If(contextData Is Nothing, DBNull.Value, CType(contextData, Object())(0))
        End Function
    End Class

End Namespace

' Stand-in for SQL Server (not the real server): T-SQL built-ins and the ERP's scalar function,
' registered as SQLite functions on every connection.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent
Imports Microsoft.Data.Sqlite

Public Module Funcs
  ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
  ReadOnly Likes As New ConcurrentDictionary(Of String, Regex)
  ReadOnly Months As String() = {"styczeń", "luty", "marzec", "kwiecień", "maj", "czerwiec", "lipiec", "sierpień", "wrzesień", "październik", "listopad", "grudzień"}
  ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd", "yyyy.MM.dd", "yyyy.MM.dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyyMMdd HH:mm:ss.FFFFFFF", "dd.MM.yyyy", "dd.MM.yyyy HH:mm:ss"}

  Public Function IsNul(o As Object) As Boolean
    Return o Is Nothing OrElse TypeOf o Is DBNull
  End Function

  ' Number from a SQLite value, with T-SQL's conversion error for text that is not a number.
  Public Function Num(o As Object, Optional target As String = "int") As Object
    If TypeOf o Is Long OrElse TypeOf o Is Double Then Return o
    Dim s = CStr(o).Trim
    Dim l As Long, d As Double
    If s = "" AndAlso target <> "numeric" Then Return 0L
    If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, l) Then Return l
    If Double.TryParse(s, NumberStyles.Float, Inv, d) AndAlso target <> "int" Then Return d
    Throw New SqlErr("Conversion failed when converting the nvarchar value '" & CStr(o) & "' to data type " & target & ".", 245)
  End Function

  Public Function ToDate(o As Object) As DateTime
    If TypeOf o Is Long OrElse TypeOf o Is Double Then Return New DateTime(1900, 1, 1).AddDays(CDbl(o))
    Dim d As DateTime
    Dim s = CStr(o).Trim
    If s = "" Then Return New DateTime(1900, 1, 1)
    If DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, d) OrElse DateTime.TryParse(s, Inv, DateTimeStyles.None, d) Then Return d
    Throw New SqlErr("Conversion failed when converting date and/or time from character string.", 241)
  End Function
  Public Function TryDate(o As Object, ByRef d As DateTime) As Boolean
    If Not TypeOf o Is String Then Return False
    Try
      d = ToDate(o) : Return True
    Catch
      Return False
    End Try
  End Function
  Public Function DateText(d As DateTime) As String
    Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), Inv)
  End Function

  Private Function Arith(a As Object, b As Object, op As Char) As Object
    If IsNul(a) OrElse IsNul(b) Then Return Nothing
    ' Text operands are converted as float here, so '1.5' + 1 gives 2.5 and '1.5' - 1 gives 0.5,
    ' whereas SQL Server converts the text to int by data-type precedence and raises error 245.
    a = Num(a, "float") : b = Num(b, "float")
    If TypeOf a Is Long AndAlso TypeOf b Is Long Then
      Dim x = CLng(a), y = CLng(b)
      Try
        Select Case op
          Case "+"c : Return x + y
          Case "-"c : Return x - y
          Case Else
            If y = 0 Then Throw New SqlErr("Divide by zero error encountered.", 8134)
            Return x \ y
        End Select
      Catch ex As OverflowException
        Throw New SqlErr("Arithmetic overflow error converting expression to data type bigint.", 8115)
      End Try
    End If
    Dim f = CDbl(a), g = CDbl(b)
    Select Case op
      Case "+"c : Return f + g
      Case "-"c : Return f - g
      Case Else
        If g = 0 Then Throw New SqlErr("Divide by zero error encountered.", 8134)
        Return f / g
    End Select
  End Function

  ' T-SQL '+': concatenation when both operands are text, addition otherwise (text converted to a number).
  Private Function AddV(a As Object, b As Object) As Object
    If IsNul(a) OrElse IsNul(b) Then Return Nothing
    If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
    Dim d As DateTime
    If TypeOf a Is String AndAlso Not TypeOf b Is String AndAlso CStr(a).Trim <> "" AndAlso Not IsNumeric(a) AndAlso TryDate(a, d) Then Return DateText(d.AddDays(CDbl(b)))
    Return Arith(a, b, "+"c)
  End Function

  Public Function ToText(o As Object, srcHint As String) As String
    If TypeOf o Is Long Then Return CLng(o).ToString(Inv)
    If TypeOf o Is Double Then
      Dim d = CDbl(o)
      If srcHint IsNot Nothing AndAlso srcHint.StartsWith("DEC:") Then Return d.ToString("F" & srcHint.Split(":"c)(2), Inv)
      Return d.ToString(Inv)
    End If
    If TypeOf o Is Byte() Then Return Encoding.UTF8.GetString(CType(o, Byte()))
    Return CStr(o)
  End Function

  Private Function CastV(x As Object, h As String, len As Long, src As String) As Object
    If IsNul(x) Then Return Nothing
    Select Case h
      Case "INT", "BIGINT"
        Dim v = Num(x, If(h = "INT", "int", "bigint"))
        If TypeOf v Is Double Then Return CLng(Math.Truncate(CDbl(v)))
        Return v
      Case "BIT" : Return If(TypeOf x Is String AndAlso CStr(x).Trim.ToLowerInvariant = "true", 1L, If(TypeOf x Is String AndAlso CStr(x).Trim.ToLowerInvariant = "false", 0L, If(CDbl(Num(x, "bit")) <> 0, 1L, 0L)))
      Case "FLOAT" : Return CDbl(Num(x, "float"))
      Case "DATETIME" : Return DateText(ToDate(x))
      Case "NVARCHAR"
        Dim s = ToText(x, src)
        If len > 0 AndAlso s.Length > len Then
          If TypeOf x Is Long Then Return "*"
          If TypeOf x Is Double Then Throw New SqlErr("Arithmetic overflow error converting numeric to data type varchar.", 8115)
          s = s.Substring(0, CInt(len))
        End If
        Return s
    End Select
    If h.StartsWith("DEC:") Then Return Math.Round(CDbl(Num(x, "numeric")), CInt(h.Split(":"c)(2)), MidpointRounding.AwayFromZero)
    Return x
  End Function

  ' T-SQL LIKE pattern (%, _, [set], [^set], ESCAPE) as a case-insensitive regular expression.
  Private Function LikeRe(ps As String, e As String) As Regex
    Dim sb As New StringBuilder("^"), i = 0
    While i < ps.Length
      Dim c = ps(i)
      If e <> "" AndAlso c = e(0) AndAlso i + 1 < ps.Length Then
        i += 1 : sb.Append(Regex.Escape(ps(i).ToString))
      ElseIf c = "%"c Then
        sb.Append(".*")
      ElseIf c = "_"c Then
        sb.Append(".")
      ElseIf c = "["c AndAlso ps.IndexOf("]"c, i + 1) > i Then
        Dim j = ps.IndexOf("]"c, i + 1), body = ps.Substring(i + 1, j - i - 1)
        Dim neg = body.StartsWith("^")
        If neg Then body = body.Substring(1)
        sb.Append("[" & If(neg, "^", "") & body.Replace("\", "\\").Replace("[", "\[") & "]")
        i = j
      Else
        sb.Append(Regex.Escape(c.ToString))
      End If
      i += 1
    End While
    ' The match is always case-insensitive here, whereas SQL Server's LIKE follows the collation
    ' of the compared values, so under a case-sensitive collation 'A' LIKE 'a' is false there but
    ' true here.
    Return New Regex(sb.Append("$").ToString, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
  End Function

  Private Function LikeV(a As Object, pat As Object, esc As Object) As Object
    If IsNul(a) OrElse IsNul(pat) Then Return Nothing
    Dim e = If(IsNul(esc), "", CStr(esc))
    Dim re = Likes.GetOrAdd(CStr(pat) & ChrW(1) & e, Function(k) LikeRe(CStr(pat), e))
    Return If(re.IsMatch(ToText(a, Nothing)), 1L, 0L)
  End Function

  Private Function Part(p As Object) As String
    Select Case CStr(p).ToLowerInvariant
      Case "year", "yy", "yyyy" : Return "y"
      Case "quarter", "qq", "q" : Return "q"
      Case "month", "mm", "m" : Return "m"
      Case "dayofyear", "dy", "y" : Return "dy"
      Case "day", "dd", "d" : Return "d"
      Case "week", "wk", "ww" : Return "w"
      Case "weekday", "dw" : Return "dw"
      Case "hour", "hh" : Return "h"
      Case "minute", "mi", "n" : Return "n"
      Case "second", "ss", "s" : Return "s"
      Case "millisecond", "ms" : Return "ms"
    End Select
    ' Dateparts missing from the table above raise error 155 here, including microsecond,
    ' nanosecond and iso_week, which SQL Server accepts.
    Throw New SqlErr("'" & CStr(p) & "' is not a recognized datepart option.", 155)
  End Function

  ''' <summary>
  ''' Results come back as bigint and never overflow here, whereas SQL Server's DATEDIFF returns int
  ''' and raises error 535 when, for example, a millisecond difference passes about 24.8 days.
  ''' </summary>
  Private Function DateDiffV(p As Object, a As Object, b As Object) As Object
    If IsNul(a) OrElse IsNul(b) Then Return Nothing
    Dim x = ToDate(a), y = ToDate(b)
    Dim t = Function(d As DateTime, u As Long) Math.Floor(d.Ticks / CDbl(u))
    Select Case Part(p)
      Case "y" : Return CLng(y.Year - x.Year)
      Case "q" : Return CLng((y.Year - x.Year) * 4 + (y.Month - 1) \ 3 - (x.Month - 1) \ 3)
      Case "m" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
      Case "d", "dy", "dw" : Return CLng((y.Date - x.Date).TotalDays)
      Case "w" : Return CLng((y.Date.AddDays(-CInt(y.DayOfWeek)) - x.Date.AddDays(-CInt(x.DayOfWeek))).TotalDays / 7)
      Case "h" : Return CLng(t(y, TimeSpan.TicksPerHour) - t(x, TimeSpan.TicksPerHour))
      Case "n" : Return CLng(t(y, TimeSpan.TicksPerMinute) - t(x, TimeSpan.TicksPerMinute))
      Case "s" : Return CLng(t(y, TimeSpan.TicksPerSecond) - t(x, TimeSpan.TicksPerSecond))
      Case Else : Return CLng(t(y, TimeSpan.TicksPerMillisecond) - t(x, TimeSpan.TicksPerMillisecond))
    End Select
  End Function

  Private Function FormatV(x As Object, f As Object) As Object
    If IsNul(x) OrElse IsNul(f) Then Return Nothing
    Try
      If TypeOf x Is Long Then Return CLng(x).ToString(CStr(f), Inv)
      If TypeOf x Is Double Then Return CDbl(x).ToString(CStr(f), Inv)
      Return ToDate(x).ToString(CStr(f), Inv)
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Public Sub Register(cn As SqliteConnection)
    cn.CreateCollation("NOCASE", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
    cn.CreateFunction(Of Object, Object, Object)("tsql_add", AddressOf AddV, True)
    cn.CreateFunction(Of Object, Object, Object)("tsql_sub", Function(a, b) Arith(a, b, "-"c), True)
    cn.CreateFunction(Of Object, Object, Object)("tsql_div", Function(a, b) Arith(a, b, "/"c), True)
    cn.CreateFunction(Of Object, Object, Object, Object)("tsql_like", AddressOf LikeV, True)
    cn.CreateFunction(Of Object, String, Long, String, Object)("tsql_cast", AddressOf CastV, True)
    cn.CreateFunction(Of Object, Object, Object, Object)("tsql_datediff", AddressOf DateDiffV, True)
    ' Registered with two arguments only: SQL Server's FORMAT also takes an optional culture and
    ' uses the session language when it is left out, while this one always formats with the
    ' invariant culture.
    cn.CreateFunction(Of Object, Object, Object)("tsql_format", AddressOf FormatV, True)
    cn.CreateFunction(Of Object, Object)("tsql_lower", Function(a) If(IsNul(a), Nothing, ToText(a, Nothing).ToLowerInvariant), True)
    cn.CreateFunction(Of Long, Object, Object)("tsql_one", Function(n, v)
      If n > 1 Then Throw New SqlErr("Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression.", 512)
      Return v
    End Function, True)
    ' The ERP's CDN.MiesiacSlownie: the Polish name of month 1..12.
    cn.CreateFunction(Of Object, Object)("tsql_miesiac", Function(m)
      If IsNul(m) Then Return Nothing
      Dim k = CLng(Num(m))
      Return If(k >= 1 AndAlso k <= 12, Months(CInt(k) - 1), "")
      End Function, True)
    cn.CreateFunction(Of Object, Object)("tsql_objname", Function(a)
      If IsNul(a) Then Return Nothing
      Dim s = CStr(a).Split("."c).Last.Trim
      Return s.Trim("["c, "]"c, """"c).ToLowerInvariant
      End Function, True)
  End Sub
End Module

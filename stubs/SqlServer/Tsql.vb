' Stand-in for SQL Server (not the real server): a T-SQL tokenizer and recursive-descent translator
' that turns a batch into statements whose SQL text is SQLite's.
Imports System.Text
Imports System.Collections.Generic

''' <summary>
''' Turns a T-SQL batch into a list of statements that carry SQLite SQL text. The text is first
''' split into tokens, ending with an end token. A recursive-descent parser then walks those tokens,
''' keeping its position and per-statement state (variables used, column hints) on the instance.
''' Expressions come back as X values whose type hint decides where casts are added. Failures are
''' thrown as SqlErr with SQL Server-style error numbers.
''' </summary>
Public Class SqlErr
  Inherits Exception
  Public Number As Integer
  <ThreadStatic> Public Shared Last As SqlErr
  Public Sub New(msg As String, Optional num As Integer = 50000)
    MyBase.New(msg) : Number = num : Last = Me
  End Sub
End Class

Public Class Tok
  Public K As Char, T As String  ' K: i ident, q quoted ident, s string, n number, v variable, o operator, e end
  Public Sub New(k As Char, t As String)
    Me.K = k : Me.T = t
  End Sub
End Class

' An expression: SQLite text S, result type hint H (INT, BIGINT, BIT, FLOAT, DEC:p:s, NVARCHAR, DATETIME), column name C.
Public Class X
  Public S As String, H As String, C As String
  Public Sub New(s As String, Optional h As String = Nothing, Optional c As String = Nothing)
    Me.S = s : Me.H = h : Me.C = c
  End Sub
End Class

Public Class Stmt
  Public Kind As String      ' query, dml, ddl, declare, if, block, exec, nop
  Public Sql As String, Cmd As Integer, Name As String
  Public Hints As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
  Public Vars As New List(Of String), Types As New List(Of String), Args As New List(Of X)
  Public Body As List(Of Stmt), Els As List(Of Stmt)
  Public Used As New HashSet(Of String)
End Class

Public Class Tsql
  Private tk As List(Of Tok), p As Integer, cols As Dictionary(Of String, String)
  Private used As HashSet(Of String), nExpr As Integer, firstHint As String
  Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
    "FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "JOIN", "INNER", "LEFT", "RIGHT", "FULL",
    "CROSS", "OUTER", "ON", "AND", "OR", "NOT", "AS", "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "VALUES", "INTO", "IF",
    "ELSE", "BEGIN", "END", "DECLARE", "EXEC", "EXECUTE", "WHEN", "THEN", "CASE", "OFFSET", "FETCH", "WITH", "CREATE",
    "WHILE", "OUTPUT", "OPTION", "FOR", "IS", "IN", "LIKE", "BETWEEN", "NULL", "APPLY", "BY", "ASC", "DESC", "OVER", "ESCAPE",
    "DISTINCT", "TOP", "ALL"}
  Private Shared ReadOnly StmtStart As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
    "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "BEGIN", "EXEC", "EXECUTE", "CREATE", "END", "ELSE", "WHILE"}

  Public Sub New(columns As Dictionary(Of String, String))
    cols = columns
  End Sub

  ' ---------------- tokenizer ----------------
  Public Shared Function Lex(s As String) As List(Of Tok)
    Dim r As New List(Of Tok), i = 0, n = s.Length
    While i < n
      Dim c = s(i)
      If Char.IsWhiteSpace(c) Then i += 1 : Continue While
      If c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
        While i < n AndAlso s(i) <> vbLf : i += 1 : End While
        Continue While
      End If
      If c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
        ' Block comments end at the first closing marker here. SQL Server nests them, so a comment
        ' holding an inner block comment ends early in this stub.
        Dim j = s.IndexOf("*/", i + 2) : i = If(j < 0, n, j + 2) : Continue While
      End If
      If (c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso s(i + 1) = "'"c Then i += 1 : c = "'"c
      If c = "'"c OrElse c = "["c OrElse c = """"c Then
        Dim e = If(c = "["c, "]"c, c), sb As New StringBuilder
        i += 1
        Do
          If i >= n Then Throw New SqlErr(If(c = "'"c, "Unclosed quotation mark after the character string '" & sb.ToString & "'.", "Incorrect syntax near '" & sb.ToString & "'."), 105)
          If s(i) = e Then
            If i + 1 < n AndAlso s(i + 1) = e Then sb.Append(e) : i += 2 : Continue Do
            i += 1 : Exit Do
          End If
          sb.Append(s(i)) : i += 1
        Loop
        r.Add(New Tok(If(c = "'"c, "s"c, "q"c), sb.ToString)) : Continue While
      End If
      ' A 0x literal becomes an integer number token here, whereas SQL Server reads it as a
      ' varbinary constant.
      If c = "0"c AndAlso i + 1 < n AndAlso (s(i + 1) = "x"c OrElse s(i + 1) = "X"c) Then
        Dim j = i + 2
        While j < n AndAlso Uri.IsHexDigit(s(j)) : j += 1 : End While
        r.Add(New Tok("n"c, If(j = i + 2, "0", Convert.ToInt64(s.Substring(i + 2, j - i - 2), 16).ToString))) : i = j : Continue While
      End If
      If Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(s(i + 1))) Then
        Dim j = i
        While j < n AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
        If j < n AndAlso (s(j) = "e"c OrElse s(j) = "E"c) Then
          j += 1
          If j < n AndAlso (s(j) = "+"c OrElse s(j) = "-"c) Then j += 1
          While j < n AndAlso Char.IsDigit(s(j)) : j += 1 : End While
        End If
        r.Add(New Tok("n"c, s.Substring(i, j - i))) : i = j : Continue While
      End If
      If Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
        Dim j = i + 1
        While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
        r.Add(New Tok(If(c = "@"c, "v"c, "i"c), s.Substring(i, j - i))) : i = j : Continue While
      End If
      Dim two = If(i + 1 < n, s.Substring(i, 2), "")
      If two = "<>" OrElse two = "!=" OrElse two = "<=" OrElse two = ">=" OrElse two = "!<" OrElse two = "!>" Then
        r.Add(New Tok("o"c, two)) : i += 2 : Continue While
      End If
      r.Add(New Tok("o"c, c.ToString)) : i += 1
    End While
    r.Add(New Tok("e"c, ""))
    Return r
  End Function

  ' ---------------- helpers ----------------
  Private Function Pk(Optional o As Integer = 0) As Tok
    Return tk(Math.Min(p + o, tk.Count - 1))
  End Function
  Private Function IsKw(w As String, Optional o As Integer = 0) As Boolean
    Dim t = Pk(o)
    Return t.K = "i"c AndAlso String.Equals(t.T, w, StringComparison.OrdinalIgnoreCase)
  End Function
  Private Function IsOp(w As String, Optional o As Integer = 0) As Boolean
    Dim t = Pk(o)
    Return t.K = "o"c AndAlso t.T = w
  End Function
  Private Function Acc(w As String) As Boolean
    If IsKw(w) Then p += 1 : Return True
    Return False
  End Function
  Private Function AccOp(w As String) As Boolean
    If IsOp(w) Then p += 1 : Return True
    Return False
  End Function
  Private Function Bad() As SqlErr
    Dim t = Pk()
    Return New SqlErr(If(t.K = "e"c, "Incorrect syntax near the end of the batch.", "Incorrect syntax near '" & t.T & "'."), 102)
  End Function
  Private Sub Need(w As String)
    If Not Acc(w) Then Throw Bad()
  End Sub
  Private Sub NeedOp(w As String)
    If Not AccOp(w) Then Throw Bad()
  End Sub
  Private Function Name() As String
    Dim t = Pk()
    If t.K <> "i"c AndAlso t.K <> "q"c Then Throw Bad()
    p += 1 : Return t.T
  End Function
  Public Shared Function Q(n As String) As String
    Return "[" & n.Replace("]", "]]") & "]"
  End Function
  Public Shared Function Lit(s As String) As String
    Return "'" & s.Replace("'", "''") & "'"
  End Function
  Private Function IsName(Optional o As Integer = 0) As Boolean
    Dim t = Pk(o)
    Return t.K = "q"c OrElse (t.K = "i"c AndAlso Not Reserved.Contains(t.T))
  End Function

  ' Dotted name with the schema (CDN, dbo, sys) dropped.
  Private Function Parts() As List(Of String)
    Dim l As New List(Of String) From {Name()}
    While IsOp(".") AndAlso (Pk(1).K = "i"c OrElse Pk(1).K = "q"c)
      p += 1 : l.Add(Name())
    End While
    If l.Count >= 2 AndAlso (l(0).Equals("cdn", StringComparison.OrdinalIgnoreCase) OrElse l(0).Equals("dbo", StringComparison.OrdinalIgnoreCase)) Then l.RemoveAt(0)
    Return l
  End Function
  Private Function ColHint(c As String) As String
    Dim t As String = Nothing
    If cols IsNot Nothing AndAlso cols.TryGetValue(c, t) Then Return Canon(t)
    Return Nothing
  End Function
  ' SQLite declared type -> hint.
  Public Shared Function Canon(d As String) As String
    If d Is Nothing Then Return Nothing
    d = d.ToUpperInvariant
    Dim k = d.IndexOf("("c) : If k > 0 Then d = d.Substring(0, k).Trim
    If d.StartsWith("DECIMAL_") Then Dim a = d.Split("_"c) : Return "DEC:" & a(1) & ":" & a(2)
    Select Case d
      Case "INT", "INTEGER", "SMALLINT", "TINYINT" : Return "INT"
      Case "BIGINT" : Return "BIGINT"
      Case "BIT" : Return "BIT"
      Case "FLOAT" : Return "FLOAT"
      Case "NVARCHAR" : Return "NVARCHAR"
      Case "DATETIME", "DATE" : Return "DATETIME"
    End Select
    Return Nothing
  End Function

  ' ---------------- batch ----------------
  Public Function Parse(text As String) As List(Of Stmt)
    tk = Lex(text) : p = 0
    Dim l As New List(Of Stmt)
    While Pk().K <> "e"c
      If AccOp(";") Then Continue While
      l.Add(Statement())
    End While
    Return l
  End Function

  Private Function Block() As List(Of Stmt)
    Dim l As New List(Of Stmt)
    If Acc("BEGIN") Then
      While Not IsKw("END")
        If Pk().K = "e"c Then Throw Bad()
        If AccOp(";") Then Continue While
        l.Add(Statement())
      End While
      p += 1
    Else
      l.Add(Statement())
    End If
    Return l
  End Function

  Private Function Simple(kind As String, sql As String, Optional cmd As Integer = 0) As Stmt
    Return New Stmt With {.Kind = kind, .Sql = sql, .Cmd = cmd, .Used = used}
  End Function

  Private Function Statement() As Stmt
    used = New HashSet(Of String) : nExpr = 0
    Dim t = Pk()
    If t.K = "o"c AndAlso t.T = "(" Then Return Query()
    If t.K <> "i"c Then Throw Bad()
    Select Case t.T.ToUpperInvariant
      Case "SELECT" : Return Query()
      Case "INSERT" : Return Insert()
      Case "UPDATE" : Return Update()
      Case "DELETE" : Return Delete()
      Case "CREATE" : Return Create()
      Case "DECLARE"
        p += 1
        Dim s As New Stmt With {.Kind = "declare"}
        Do
          If Pk().K <> "v"c Then Throw Bad()
          s.Vars.Add(Pk().T.ToLowerInvariant) : p += 1
          Acc("AS")
          ' Only a name and a type are read for each variable. An initial value such as DECLARE @x
          ' INT = 5, which SQL Server accepts, leaves the equals sign for the next statement, and
          ' that fails as a syntax error.
          s.Types.Add(TypeHint(TypeName()))
        Loop While AccOp(",")
        Return s
      Case "SET"
        ' Only SET of a session option is accepted, and it does nothing, unlike SQL Server, which
        ' applies the option. SET @variable = value fails here because Name rejects variable
        ' tokens.
        p += 1 : Name()
        If Not Acc("ON") Then Need("OFF")
        Return Simple("nop", Nothing)
      Case "IF"
        p += 1
        Dim c = Expr()
        Dim s As New Stmt With {.Kind = "if", .Sql = "SELECT CASE WHEN " & c.S & " THEN 1 ELSE 0 END", .Used = used}
        s.Body = Block()
        While AccOp(";") : End While
        If Acc("ELSE") Then s.Els = Block()
        Return s
      Case "BEGIN"
        If IsKw("TRY", 1) Then Throw New SqlErr("TRY/CATCH is not supported by this server.")
        Return New Stmt With {.Kind = "block", .Body = Block()}
      Case "EXEC", "EXECUTE" : p += 1 : Return ExecStmt()
    End Select
    ' WHILE is listed among statement starts but reaches this syntax error, so loops that SQL
    ' Server runs are rejected by this stub.
    Throw Bad()
  End Function

  Private Function ExecStmt() As Stmt
    Dim s As New Stmt With {.Kind = "exec"}
    s.Name = Parts().Last
    While Pk().K <> "e"c AndAlso Not IsOp(";") AndAlso Not (Pk().K = "i"c AndAlso StmtStart.Contains(Pk().T))
      s.Args.Add(Expr())
      If Not AccOp(",") Then Exit While
    End While
    s.Used = used
    Return s
  End Function

  ' ---------------- types ----------------
  Private Class TypeSpec
    Public N As String, A As Integer = -1, B As Integer = -1
  End Class
  Private Function TypeName() As TypeSpec
    Dim l = Parts()
    Dim t As New TypeSpec With {.N = l.Last.ToUpperInvariant}
    If Acc("VARYING") Then t.N = "VARCHAR"
    If AccOp("(") Then
      If Acc("MAX") Then t.A = 0 Else t.A = CInt(Pk().T) : p += 1
      If AccOp(",") Then t.B = CInt(Pk().T) : p += 1
      NeedOp(")")
    End If
    Return t
  End Function
  Private Function TypeHint(t As TypeSpec) As String
    Select Case t.N
      Case "INT", "SMALLINT", "TINYINT", "INTEGER" : Return "INT"
      Case "BIGINT" : Return "BIGINT"
      Case "BIT" : Return "BIT"
      Case "FLOAT", "REAL" : Return "FLOAT"
      Case "DECIMAL", "NUMERIC", "DEC" : Return "DEC:" & If(t.A > 0, t.A, 18) & ":" & If(t.B >= 0, t.B, 0)
      Case "MONEY" : Return "DEC:19:4"
      Case "SMALLMONEY" : Return "DEC:10:4"
      Case "DATETIME", "DATE", "DATETIME2", "SMALLDATETIME", "DATETIMEOFFSET", "TIME" : Return "DATETIME"
    End Select
    Return "NVARCHAR"
  End Function
  Private Function SqliteType(t As TypeSpec) As String
    Dim h = TypeHint(t)
    If h.StartsWith("DEC:") Then Dim a = h.Split(":"c) : Return "DECIMAL_" & a(1) & "_" & a(2) & "_REAL"
    If h = "NVARCHAR" Then
      If t.N = "VARBINARY" OrElse t.N = "BINARY" OrElse t.N = "IMAGE" Then Return "BLOB"
      Return "NVARCHAR" & If(t.A > 0, "(" & t.A & ")", "") & " COLLATE NOCASE"
    End If
    If h = "DATETIME" Then Return If(t.N = "DATE", "DATE", "DATETIME")
    If t.N = "SMALLINT" OrElse t.N = "TINYINT" Then Return t.N
    Return h
  End Function

  ' ---------------- DDL ----------------
  Private Function Create() As Stmt
    p += 1 : Need("TABLE")
    Dim tn = Parts().Last
    NeedOp("(")
    Dim defs As New List(Of String), ident As String = Nothing, pk As List(Of String) = Nothing
    Do
      If Acc("CONSTRAINT") Then Name()
      If Acc("PRIMARY") Then
        Need("KEY") : pk = KeyCols()
      Else
        defs.Add(ColumnDef(ident))
      End If
    Loop While AccOp(",")
    NeedOp(")")
    SkipTail()
    If pk IsNot Nothing AndAlso Not (pk.Count = 1 AndAlso ident IsNot Nothing AndAlso pk(0).Equals(ident, StringComparison.OrdinalIgnoreCase)) Then
      defs.Add("PRIMARY KEY (" & String.Join(",", pk.ConvertAll(AddressOf Q)) & ")")
    End If
    Return Simple("ddl", "CREATE TABLE " & Q(tn) & " (" & String.Join(", ", defs) & ")")
  End Function
  Private Function KeyCols() As List(Of String)
    Acc("CLUSTERED") : Acc("NONCLUSTERED")
    NeedOp("(")
    Dim l As New List(Of String)
    Do
      l.Add(Name()) : If Not Acc("ASC") Then Acc("DESC")
    Loop While AccOp(",")
    NeedOp(")")
    SkipTail()
    Return l
  End Function
  Private Sub SkipParenList()
    If Not IsOp("(") Then Return
    Dim d = 0
    Do
      If IsOp("(") Then d += 1 Else If IsOp(")") Then d -= 1
      If Pk().K = "e"c Then Throw Bad()
      p += 1
    Loop While d > 0
  End Sub
  Private Sub SkipTail()
    Do
      If Acc("WITH") Then
        SkipParenList()
      ElseIf Acc("ON") Then
        Name() : SkipParenList()
      Else
        Exit Do
      End If
    Loop
  End Sub
  Private Function ColumnDef(ByRef ident As String) As String
    Dim cn = Name(), t = TypeName(), st = SqliteType(t)
    Dim sb As New StringBuilder(Q(cn) & " ")
    Dim isId = False, attrs As New StringBuilder
    Do
      If Acc("IDENTITY") Then
        ' The identity seed and increment are skipped, and the column always becomes SQLite's
        ' autoincrementing integer primary key. SQL Server honors the seed and step and does not
        ' make an identity column a key.
        SkipParenList() : isId = True
      ElseIf Acc("NOT") Then
        Need("NULL") : attrs.Append(" NOT NULL")
      ElseIf Acc("NULL") Then
      ElseIf Acc("PRIMARY") Then
        Need("KEY") : Acc("CLUSTERED") : Acc("NONCLUSTERED")
        If Not isId Then attrs.Append(" PRIMARY KEY")
      ElseIf Acc("DEFAULT") Then
        attrs.Append(" DEFAULT (" & Expr().S & ")")
      Else
        Exit Do
      End If
    Loop
    If isId Then
      ident = cn
      Return sb.Append("INTEGER PRIMARY KEY AUTOINCREMENT").ToString
    End If
    Return sb.Append(st).Append(attrs).ToString
  End Function

  ' ---------------- DML ----------------
  Private Function Insert() As Stmt
    p += 1 : Acc("INTO")
    Dim t = Q(Parts().Last)
    Dim sb As New StringBuilder("INSERT INTO " & t)
    Dim cl As New List(Of String)
    If IsOp("(") AndAlso Not IsKw("SELECT", 1) Then
      p += 1
      Do : cl.Add(Parts().Last) : Loop While AccOp(",")
      NeedOp(")")
      sb.Append(" (" & String.Join(",", cl.ConvertAll(AddressOf Q)) & ")")
    End If
    If IsKw("OUTPUT") Then Throw New SqlErr("The OUTPUT clause is not supported by this server.")
    If Acc("DEFAULT") Then
      Need("VALUES") : sb.Append(" DEFAULT VALUES")
    ElseIf Acc("VALUES") Then
      sb.Append(" VALUES ")
      Do
        NeedOp("(")
        Dim l As New List(Of String)
        ' DEFAULT inside VALUES is written as NULL, so the column's declared default is not used,
        ' unlike SQL Server, which inserts that default.
        Do : l.Add(If(Acc("DEFAULT"), "NULL", Assign(If(l.Count < cl.Count, cl(l.Count), Nothing), Expr()))) : Loop While AccOp(",")
        NeedOp(")")
        sb.Append("(" & String.Join(",", l) & ")")
        If Not AccOp(",") Then Exit Do
        sb.Append(",")
      Loop
    Else
      sb.Append(" " & QueryText(False))
    End If
    Return Simple("dml", sb.ToString, 195)
  End Function
  ' A value stored in a column takes the column's type, as T-SQL's implicit conversion does.
  Private Function Assign(col As String, e As X) As String
    Dim h = If(col Is Nothing, Nothing, ColHint(col))
    If h Is Nothing OrElse h = "NVARCHAR" OrElse e.S = "NULL" OrElse e.H = h OrElse (e.H IsNot Nothing AndAlso e.H <> "NVARCHAR" AndAlso h <> "DATETIME") Then Return e.S
    Return "tsql_cast(" & e.S & "," & Lit(h) & ",0,'')"
  End Function
  Private Function Update() As Stmt
    p += 1
    If Acc("TOP") Then Throw New SqlErr("UPDATE TOP is not supported by this server.")
    Dim t = Q(Parts().Last)
    Need("SET")
    Dim l As New List(Of String)
    Do
      Dim cn = Parts().Last, c = Q(cn)
      Dim op = ""
      If Pk().K = "o"c AndAlso "+-*/".Contains(Pk().T) AndAlso IsOp("=", 1) Then op = Pk().T : p += 1
      NeedOp("=")
      Dim e = Assign(cn, Expr())
      If op = "+" Then e = "tsql_add(" & c & "," & e & ")" Else If op <> "" Then e = "(" & c & op & e & ")"
      l.Add(c & " = " & e)
    Loop While AccOp(",")
    Dim sb As New StringBuilder("UPDATE " & t & " SET " & String.Join(", ", l))
    If Acc("FROM") Then sb.Append(" FROM " & FromList())
    If Acc("WHERE") Then sb.Append(" WHERE " & Expr().S)
    Return Simple("dml", sb.ToString, 197)
  End Function
  Private Function Delete() As Stmt
    p += 1 : Acc("FROM")
    Dim t = Q(Parts().Last)
    If IsKw("FROM") Then Throw New SqlErr("DELETE ... FROM ... JOIN is not supported by this server.")
    Dim sb As New StringBuilder("DELETE FROM " & t)
    If Acc("WHERE") Then sb.Append(" WHERE " & Expr().S)
    Return Simple("dml", sb.ToString, 196)
  End Function

  ' ---------------- queries ----------------
  Private curStmt As Stmt
  Private Function Query() As Stmt
    curStmt = New Stmt With {.Kind = "query", .Cmd = 193}
    curStmt.Sql = QueryText(True)
    curStmt.Used = used
    Return curStmt
  End Function

  ' query expression: core {UNION core} [ORDER BY] [OFFSET/FETCH]
  Private Function QueryText(top As Boolean) As String
    Dim sb As New StringBuilder
    Dim lim As String = Nothing, ncore = 0
    Do
      Dim l As String = Nothing
      Dim c As String
      If IsOp("(") Then
        p += 1 : c = QueryText(top) : NeedOp(")")
      Else
        c = Core(top AndAlso ncore = 0, l)
      End If
      ncore += 1
      If IsKw("UNION") OrElse IsKw("EXCEPT") OrElse IsKw("INTERSECT") OrElse ncore > 1 Then
        If l IsNot Nothing Then c = "SELECT * FROM (" & c & " LIMIT " & l & ")"
      Else
        lim = l
      End If
      sb.Append(c)
      If Acc("UNION") Then
        sb.Append(If(Acc("ALL"), " UNION ALL ", " UNION "))
      ElseIf Acc("EXCEPT") Then
        sb.Append(" EXCEPT ")
      ElseIf Acc("INTERSECT") Then
        sb.Append(" INTERSECT ")
      Else
        Exit Do
      End If
    Loop
    If ncore > 1 Then lim = Nothing
    If IsKw("ORDER") AndAlso IsKw("BY", 1) Then
      p += 2
      Dim l As New List(Of String)
      Do
        Dim e = Expr().S
        If Acc("DESC") Then e &= " DESC" Else Acc("ASC")
        l.Add(e)
      Loop While AccOp(",")
      sb.Append(" ORDER BY " & String.Join(", ", l))
      If Acc("OFFSET") Then
        Dim off = Expr().S
        If Not Acc("ROWS") Then Need("ROW")
        Dim cnt = "-1"
        If Acc("FETCH") Then
          If Not Acc("NEXT") Then Need("FIRST")
          cnt = Expr().S
          If Not Acc("ROWS") Then Need("ROW")
          Need("ONLY")
        End If
        If lim IsNot Nothing Then sb.Insert(0, "SELECT * FROM (").Append(" LIMIT " & cnt & " OFFSET " & off & ") LIMIT " & lim) : lim = Nothing Else sb.Append(" LIMIT " & cnt & " OFFSET " & off)
      End If
    End If
    If lim IsNot Nothing Then sb.Append(" LIMIT " & lim)
    If Acc("OPTION") Then SkipParenList()
    Return sb.ToString
  End Function

  Private Function Core(top As Boolean, ByRef lim As String) As String
    Need("SELECT")
    Dim sb As New StringBuilder("SELECT ")
    If Acc("DISTINCT") Then sb.Append("DISTINCT ") Else Acc("ALL")
    If Acc("TOP") Then
      If AccOp("(") Then lim = Expr().S : NeedOp(")") Else lim = Pk().T : p += 1
      If Acc("PERCENT") Then Throw New SqlErr("TOP ... PERCENT is not supported by this server.")
      ' WITH TIES is accepted and dropped, so tied rows past the TOP count, which SQL Server would
      ' add, are not returned.
      If Acc("WITH") Then Need("TIES")
    End If
    Dim items As New List(Of String), fh As String = Nothing, first = True
    Do
      Dim it As String
      If IsOp("*") Then
        p += 1 : it = "*"
      ElseIf IsName() AndAlso StarAhead() Then
        Dim l As New List(Of String)
        While Not IsOp("*") : l.Add(Q(Name())) : NeedOp(".") : End While
        p += 1
        If l.Count >= 2 AndAlso (l(0).Equals("[cdn]", StringComparison.OrdinalIgnoreCase) OrElse l(0).Equals("[dbo]", StringComparison.OrdinalIgnoreCase)) Then l.RemoveAt(0)
        it = String.Join(".", l) & ".*"
      Else
        Dim al As String = Nothing
        If (Pk().K = "i"c OrElse Pk().K = "q"c OrElse Pk().K = "s"c) AndAlso IsOp("=", 1) Then al = Pk().T : p += 2
        Dim e = Expr()
        If first Then fh = e.H
        If al Is Nothing Then
          If Acc("AS") Then
            If Pk().K = "e"c OrElse Pk().K = "o"c Then Throw Bad()
            al = Pk().T : p += 1
          ElseIf Pk().K = "s"c OrElse IsName() Then
            al = Pk().T : p += 1
          End If
        End If
        If top AndAlso al Is Nothing Then
          ' An unaliased top-level expression that is not a bare column gets a generated ~e name
          ' here, whereas SQL Server returns it with no column name.
          nExpr += 1 : al = If(e.C, "~e" & nExpr)
        End If
        it = e.S & If(al IsNot Nothing, " AS " & Q(al), "")
        If top AndAlso al IsNot Nothing AndAlso e.H IsNot Nothing Then curStmt.Hints(al) = e.H
      End If
      first = False
      items.Add(it)
    Loop While AccOp(",")
    firstHint = fh
    sb.Append(String.Join(", ", items))
    If Acc("INTO") Then Throw New SqlErr("SELECT ... INTO is not supported by this server.")
    If Acc("FROM") Then sb.Append(" FROM " & FromList())
    If Acc("WHERE") Then sb.Append(" WHERE " & Expr().S)
    If IsKw("GROUP") AndAlso IsKw("BY", 1) Then
      p += 2
      Dim l As New List(Of String)
      Do : l.Add(Expr().S) : Loop While AccOp(",")
      sb.Append(" GROUP BY " & String.Join(", ", l))
    End If
    If Acc("HAVING") Then sb.Append(" HAVING " & Expr().S)
    Return sb.ToString
  End Function
  Private Function StarAhead() As Boolean
    Dim o = 0
    Do
      If Not (Pk(o).K = "i"c OrElse Pk(o).K = "q"c) OrElse Not IsOp(".", o + 1) Then Return False
      If IsOp("*", o + 2) Then Return True
      o += 2
    Loop
  End Function

  Private Function FromList() As String
    Dim sb As New StringBuilder(TableSource())
    Do
      If AccOp(",") Then
        sb.Append(", " & TableSource())
        Continue Do
      End If
      Dim j As String = Nothing
      If Acc("JOIN") Then
        j = " JOIN "
      ElseIf Acc("INNER") Then
        Need("JOIN") : j = " INNER JOIN "
      ElseIf IsKw("LEFT") OrElse IsKw("RIGHT") OrElse IsKw("FULL") Then
        j = " " & Pk().T.ToUpperInvariant & " OUTER JOIN " : p += 1 : Acc("OUTER") : Need("JOIN")
      ElseIf Acc("CROSS") Then
        If IsKw("APPLY") Then Throw New SqlErr("CROSS APPLY is not supported by this server.")
        Need("JOIN") : j = " CROSS JOIN "
      ElseIf IsKw("OUTER") AndAlso IsKw("APPLY", 1) Then
        Throw New SqlErr("OUTER APPLY is not supported by this server.")
      Else
        Exit Do
      End If
      sb.Append(j & TableSource())
      If j <> " CROSS JOIN " Then Need("ON") : sb.Append(" ON " & Expr().S)
    Loop
    Return sb.ToString
  End Function

  Private Function TableSource() As String
    Dim s As String
    If IsOp("(") Then
      p += 1
      If IsKw("SELECT") Then
        s = "(" & QueryText(False) & ")"
      Else
        s = "(" & FromList() & ")"
      End If
      NeedOp(")")
    Else
      Dim l = Parts()
      If l.Count = 2 AndAlso l(0).Equals("sys", StringComparison.OrdinalIgnoreCase) Then
        ' Every two-part sys name maps to the same list of SQLite tables and views. Its object_id
        ' holds the lowercased name instead of SQL Server's integer id.
        s = "(SELECT name AS name, lower(name) AS object_id, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS type FROM sqlite_master WHERE type IN ('table','view'))"
        If Not IsName() AndAlso Not IsKw("AS") Then s &= " AS " & Q(l(1))
      Else
        s = Q(l.Last)
      End If
    End If
    Dim al As String = Nothing
    If Acc("AS") Then al = Name() Else If IsName() Then al = Name()
    If al IsNot Nothing Then s &= " AS " & Q(al)
    If IsKw("WITH") AndAlso IsOp("(", 1) Then p += 1 : SkipParenList()
    If IsOp("(") AndAlso IsKw("NOLOCK", 1) Then SkipParenList()
    Return s
  End Function

  ' ---------------- expressions ----------------
  Public Function Expr() As X
    Dim a = AndX()
    While Acc("OR")
      a = New X("(" & a.S & " OR " & AndX().S & ")", "INT")
    End While
    Return a
  End Function
  Private Function AndX() As X
    Dim a = NotX()
    While Acc("AND")
      a = New X("(" & a.S & " AND " & NotX().S & ")", "INT")
    End While
    Return a
  End Function
  Private Function NotX() As X
    If Acc("NOT") Then Return New X("(NOT " & NotX().S & ")", "INT")
    Return Pred()
  End Function
  Private Function Pred() As X
    If Acc("EXISTS") Then
      NeedOp("(") : Dim q = QueryText(False) : NeedOp(")")
      Return New X("EXISTS (" & q & ")", "INT")
    End If
    Dim a = Add()
    Dim t = Pk()
    If t.K = "o"c AndAlso (t.T = "=" OrElse t.T = "<>" OrElse t.T = "!=" OrElse t.T = "<" OrElse t.T = ">" OrElse t.T = "<=" OrElse t.T = ">=" OrElse t.T = "!<" OrElse t.T = "!>") Then
      p += 1
      Dim op = t.T
      If op = "!=" Then op = "<>" Else If op = "!<" Then op = ">=" Else If op = "!>" Then op = "<="
      If IsKw("ALL") OrElse IsKw("ANY") OrElse IsKw("SOME") Then Throw New SqlErr("ALL/ANY/SOME are not supported by this server.")
      Dim b = Add()
      If a.H = "DATETIME" AndAlso b.H = "NVARCHAR" Then b = CastX(b, New TypeSpec With {.N = "DATETIME"})
      If b.H = "DATETIME" AndAlso a.H = "NVARCHAR" Then a = CastX(a, New TypeSpec With {.N = "DATETIME"})
      ' Text compares here with trailing spaces significant, so 'a' and 'a ' differ, while SQL
      ' Server pads the shorter string with spaces before an equality comparison.
      Return New X("(" & a.S & " " & op & " " & b.S & " COLLATE NOCASE)", "INT")
    End If
    Dim neg = Acc("NOT")
    Dim n = If(neg, "NOT ", "")
    If Acc("LIKE") Then
      Dim b = Add()
      Dim esc = If(Acc("ESCAPE"), Add().S, "NULL")
      Return New X("(" & n & "tsql_like(" & a.S & "," & b.S & "," & esc & "))", "INT")
    End If
    If Acc("IN") Then
      NeedOp("(")
      Dim s As String
      If IsKw("SELECT") Then
        s = QueryText(False)
      Else
        Dim l As New List(Of String)
        Do : l.Add(Expr().S) : Loop While AccOp(",")
        s = String.Join(",", l)
      End If
      NeedOp(")")
      Return New X("(" & a.S & " " & n & "IN (" & s & "))", "INT")
    End If
    If Acc("BETWEEN") Then
      Dim lo = Add() : Need("AND") : Dim hi = Add()
      If a.H = "DATETIME" Then lo = CastX(lo, New TypeSpec With {.N = "DATETIME"}) : hi = CastX(hi, New TypeSpec With {.N = "DATETIME"})
      Return New X("(" & a.S & " " & n & "BETWEEN " & lo.S & " AND " & hi.S & ")", "INT")
    End If
    If neg Then Throw Bad()
    If Acc("IS") Then
      Dim nn = Acc("NOT") : Need("NULL")
      Return New X("(" & a.S & If(nn, " IS NOT NULL)", " IS NULL)"), "INT")
    End If
    Return a
  End Function
  Private Shared Function NumH(a As X, b As X) As String
    If a.H = "FLOAT" OrElse b.H = "FLOAT" Then Return "FLOAT"
    If (a.H IsNot Nothing AndAlso a.H.StartsWith("DEC")) Then Return a.H
    If (b.H IsNot Nothing AndAlso b.H.StartsWith("DEC")) Then Return b.H
    If a.H = "BIGINT" OrElse b.H = "BIGINT" Then Return "BIGINT"
    If a.H = "INT" OrElse b.H = "INT" OrElse a.H = "BIT" Then Return "INT"
    Return Nothing
  End Function
  Private Function Add() As X
    Dim a = Mul()
    Do
      Dim t = Pk()
      If t.K <> "o"c OrElse Not (t.T = "+" OrElse t.T = "-" OrElse t.T = "&" OrElse t.T = "|" OrElse t.T = "^") Then Exit Do
      p += 1
      Dim b = Mul()
      Select Case t.T
        Case "+"
          Dim h = If(a.H = "NVARCHAR" AndAlso b.H = "NVARCHAR", "NVARCHAR", If(a.H = "DATETIME", "DATETIME", If(a.H = "NVARCHAR" OrElse b.H = "NVARCHAR", Nothing, NumH(a, b))))
          a = New X("tsql_add(" & a.S & "," & b.S & ")", h)
        Case "-" : a = New X("tsql_sub(" & a.S & "," & b.S & ")", If(a.H = "DATETIME", "DATETIME", NumH(a, b)))
        Case "^" : a = New X("((" & a.S & " | " & b.S & ") - (" & a.S & " & " & b.S & "))", "INT")
        Case Else : a = New X("(" & a.S & " " & t.T & " " & b.S & ")", "INT")
      End Select
    Loop
    Return a
  End Function
  Private Function Mul() As X
    Dim a = Unary()
    Do
      Dim t = Pk()
      If t.K <> "o"c OrElse Not (t.T = "*" OrElse t.T = "/" OrElse t.T = "%") Then Exit Do
      p += 1
      Dim b = Unary()
      If t.T = "/" Then
        a = New X("tsql_div(" & a.S & "," & b.S & ")", NumH(a, b))
      Else
        a = New X("(" & a.S & " " & t.T & " " & b.S & ")", NumH(a, b))
      End If
    Loop
    Return a
  End Function
  Private Function Unary() As X
    If AccOp("-") Then Dim a = Unary() : Return New X("(-" & a.S & ")", a.H)
    If AccOp("+") Then Return Unary()
    If AccOp("~") Then Dim a = Unary() : Return New X("(~" & a.S & ")", a.H)
    Return Primary()
  End Function

  Private Function Var(v As String) As String
    used.Add(v) : Return v
  End Function

  Private Function Args() As List(Of X)
    NeedOp("(")
    Dim l As New List(Of X)
    If Not IsOp(")") Then
      Do : l.Add(Expr()) : Loop While AccOp(",")
    End If
    NeedOp(")")
    Return l
  End Function

  Private Function Primary() As X
    Dim t = Pk()
    Select Case t.K
      Case "n"c
        p += 1
        If t.T.Contains("e") OrElse t.T.Contains("E") Then Return New X(t.T, "FLOAT")
        If t.T.Contains(".") Then
          Dim d = t.T.IndexOf("."c), sc = t.T.Length - d - 1
          Return New X(If(d = 0, "0", "") & t.T & If(sc = 0, "0", ""), "DEC:" & Math.Max(t.T.Length - 1, 1) & ":" & sc)
        End If
        ' A plain integer literal longer than nine digits gets the BIGINT hint. SQL Server types
        ' integer constants above the int range as decimal, and ten-digit values inside that range
        ' as int.
        Return New X(t.T, If(t.T.Length > 9, "BIGINT", "INT"))
      Case "s"c
        p += 1 : Return New X(Lit(t.T), "NVARCHAR")
      Case "v"c
        p += 1
        If t.T.ToUpperInvariant = "@@IDENTITY" Then Return New X("last_insert_rowid()", "INT")
        Dim v = t.T.ToLowerInvariant
        Return New X(Var(v), "var:" & v)
      Case "o"c
        If t.T = "(" Then
          p += 1
          If IsKw("SELECT") Then
            Dim q = QueryText(False) : NeedOp(")")
            ' A scalar subquery must not return more than one row (error 512).
            If q.EndsWith(" LIMIT 1") Then Return New X("(" & q & ")", firstHint)
            Return New X("tsql_one((SELECT count(*) FROM (" & q & " LIMIT 2)), (" & q & "))", firstHint)
          End If
          Dim e = Expr() : NeedOp(")")
          Return New X("(" & e.S & ")", e.H, e.C)
        End If
        Throw Bad()
      Case "q"c, "i"c
        If t.K = "i"c Then
          Select Case t.T.ToUpperInvariant
            Case "NULL" : p += 1 : Return New X("NULL")
            Case "CASE" : p += 1 : Return CaseX()
            Case "CAST"
              p += 1 : NeedOp("(")
              Dim e = Expr() : Need("AS") : Dim ty = TypeName() : NeedOp(")")
              Return CastX(e, ty)
            Case "CONVERT"
              p += 1 : NeedOp("(")
              Dim ty = TypeName() : NeedOp(",") : Dim e = Expr()
              ' The CONVERT style argument is parsed and dropped, so the date and number styles
              ' that SQL Server applies have no effect here.
              If AccOp(",") Then Expr()
              NeedOp(")")
              Return CastX(e, ty)
          End Select
          If Reserved.Contains(t.T) AndAlso Not IsOp("(", 1) Then Throw Bad()
        End If
        Dim l = Parts()
        If IsOp("(") Then Return Func(l)
        Dim c = l.Last
        Return New X(String.Join(".", l.ConvertAll(AddressOf Q)), ColHint(c), c)
    End Select
    Throw Bad()
  End Function

  Private Function CaseX() As X
    Dim sb As New StringBuilder("CASE"), h As String = Nothing
    If Not IsKw("WHEN") Then sb.Append(" " & Expr().S)
    While Acc("WHEN")
      sb.Append(" WHEN " & Expr().S)
      Need("THEN")
      Dim r = Expr() : If h Is Nothing Then h = r.H
      sb.Append(" THEN " & r.S)
    End While
    If Acc("ELSE") Then
      Dim r = Expr() : If h Is Nothing Then h = r.H
      sb.Append(" ELSE " & r.S)
    End If
    Need("END")
    Return New X("(" & sb.ToString & " END)", h)
  End Function

  Private Function CastX(e As X, t As TypeSpec) As X
    Dim h = TypeHint(t)
    Dim len = If(t.A < 0, If(h = "NVARCHAR", 30, 0), t.A)
    Return New X("tsql_cast(" & e.S & "," & Lit(h) & "," & len & "," & Lit(If(e.H, "")) & ")", h)
  End Function

  Private Function DatePart() As String
    Dim t = Pk()
    If t.K = "s"c OrElse t.K = "i"c OrElse t.K = "q"c Then p += 1 : Return Lit(t.T.ToLowerInvariant)
    Throw Bad()
  End Function

  Private Function Func(l As List(Of String)) As X
    Dim n = l.Last.ToUpperInvariant
    Select Case n
      Case "COUNT"
        NeedOp("(")
        Dim s As String
        If AccOp("*") Then
          s = "count(*)"
        Else
          Dim d = Acc("DISTINCT") : If Not d Then Acc("ALL")
          s = "count(" & If(d, "DISTINCT ", "") & Expr().S & ")"
        End If
        NeedOp(")")
        Return New X(s, "INT")
      Case "SUM", "AVG", "MIN", "MAX"
        NeedOp("(")
        Dim d = Acc("DISTINCT") : If Not d Then Acc("ALL")
        Dim e = Expr() : NeedOp(")")
        Dim s = n.ToLowerInvariant & "(" & If(d, "DISTINCT ", "") & e.S & ")"
        If n = "AVG" AndAlso (e.H = "INT" OrElse e.H = "BIGINT") Then s = "CAST(" & s & " AS INTEGER)"
        Return New X(s, e.H)
      Case "DATEDIFF"
        NeedOp("(")
        Dim part = DatePart() : NeedOp(",")
        Dim a = Expr() : NeedOp(",") : Dim b = Expr()
        NeedOp(")")
        Return New X("tsql_datediff(" & part & "," & a.S & "," & b.S & ")", "INT")
      Case "OBJECT_ID"
        Dim a = Args()
        ' OBJECT_ID gives the lowercased table or view name rather than SQL Server's integer id,
        ' and any object type argument is ignored.
        Return New X("(SELECT lower(name) FROM sqlite_master WHERE type IN ('table','view') AND lower(name) = tsql_objname(" & a(0).S & "))", "NVARCHAR")
    End Select
    Dim ar = Args()
    Dim s0 = If(ar.Count > 0, ar(0).S, "NULL")
    Dim all = String.Join(",", ar.ConvertAll(Function(a) a.S))
    Select Case n
      Case "ISNULL"
        If ar.Count <> 2 Then Throw New SqlErr("The isnull function requires 2 argument(s).", 174)
        Return New X("coalesce(" & all & ")", If(ar(0).H, ar(1).H))
      Case "SUBSTRING" : Return New X("substr(" & all & ")", "NVARCHAR")
      Case "LOWER" : Return New X("tsql_lower(" & all & ")", "NVARCHAR")
      Case "RTRIM" : Return New X("rtrim(" & all & ")", "NVARCHAR")
      Case "FORMAT" : Return New X("tsql_format(" & ar(0).S & "," & ar(1).S & ")", "NVARCHAR")
      Case "MIESIACSLOWNIE" : Return New X("tsql_miesiac(" & s0 & ")", "NVARCHAR")
      Case "STATUSEDEKLARACJI"
        ' The ERP's function, emulated from the declaration's own e-declaration columns.
        Return New X("(SELECT CASE WHEN DkN_EDekl_Status IS NULL OR DkN_EDekl_Status = 0 THEN CASE WHEN DkN_EDekl_DataWyslania IS NULL THEN 'niewysłana' ELSE 'wysłana' END " &
              "WHEN DkN_EDekl_Status = 1 THEN 'wysłana' WHEN DkN_EDekl_Status = 2 THEN 'wysłana, odebrano UPO' WHEN DkN_EDekl_Status = 3 THEN 'odrzucona' ELSE 'w trakcie wysyłania' END " &
              "FROM (SELECT " & s0 & " AS [k]) AS [tsql_arg] JOIN [DeklNag] ON [DeklNag].[DkN_DkNID] = [tsql_arg].[k])", "NVARCHAR")
    End Select
    Throw New SqlErr("'" & l.Last & "' is not a recognized built-in function name.", 195)
  End Function
End Class

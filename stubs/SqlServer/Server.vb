' Stand-in for SQL Server (not the real server): listens on 127.0.0.1, speaks the TDS protocol that
' System.Data.SqlClient uses and runs each statement on a SQLite file per catalog (<catalog>.mdf).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Numerics
Imports System.Collections.Generic
Imports Microsoft.Data.Sqlite

Public Class VarV
  Public Value As Object, Hint As String
End Class

Public Class Catalog
  Public Name As String, Path As String, Cols As Dictionary(Of String, String)
  Shared ReadOnly All As New Dictionary(Of String, Catalog)(StringComparer.OrdinalIgnoreCase)
  Public Shared Folder As String, ConfigName As String

  Public Shared Function [Get](name As String) As Catalog
    SyncLock All
      Dim c As Catalog = Nothing
      If All.TryGetValue(name, c) Then Return c
      If name = "" OrElse name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars) >= 0 Then Throw New SqlErr("Cannot open database """ & name & """ requested by the login. The login failed.", 4060)
      ' An unknown catalog name is answered by creating <name>.mdf and filling it from Firma.sql
      ' or Konfiguracja.sql, whereas SQL Server rejects a login to a database that does not exist
      ' with error 4060; here only an empty name or one that is not a valid file name gets that
      ' error.
      c = New Catalog With {.Name = name, .Path = System.IO.Path.Combine(Folder, name & ".mdf")}
      Dim isNew = Not File.Exists(c.Path)
      Try
        Using s As New Session(c)
          s.Exec("PRAGMA journal_mode=WAL")
          If isNew Then
            Dim f = If(name.Equals(ConfigName, StringComparison.OrdinalIgnoreCase), "Konfiguracja.sql", "Firma.sql")
            s.Exec("BEGIN")
            s.Batch(File.ReadAllText(System.IO.Path.Combine(AppContext.BaseDirectory, f)), Nothing)
            s.Exec("COMMIT")
          End If
        End Using
      Catch When isNew
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        File.Delete(c.Path) : c.Cols = Nothing
        Throw
      End Try
      All(name) = c
      Return c
    End SyncLock
  End Function

  Public Sub LoadCols(cn As SqliteConnection)
    Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Using cmd = cn.CreateCommand()
      cmd.CommandText = "SELECT p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table'"
      Using r = cmd.ExecuteReader()
        While r.Read
          d(r.GetString(0)) = r.GetString(1)
        End While
      End Using
    End Using
    Cols = d
  End Sub
End Class

' One SQLite connection on a catalog, running T-SQL batches; results go to a Tds writer when there is one.
Public Class Session
  Implements IDisposable
  Public Cat As Catalog, Cn As SqliteConnection, Out As Tds

  Public Sub New(c As Catalog)
    Cat = c
    Cn = New SqliteConnection("Data Source=" & c.Path & ";Pooling=False;Default Timeout=30")
    Cn.Open()
    Funcs.Register(Cn)
    Exec("PRAGMA busy_timeout=30000")
    If c.Cols Is Nothing Then c.LoadCols(Cn)
  End Sub
  Public Sub Dispose() Implements IDisposable.Dispose
    Cn.Dispose()
  End Sub
  Public Sub Exec(sql As String)
    Using cmd = Cn.CreateCommand()
      cmd.CommandText = sql : cmd.ExecuteNonQuery()
    End Using
  End Sub

  Public Sub Batch(text As String, vars As Dictionary(Of String, VarV))
    If vars Is Nothing Then vars = New Dictionary(Of String, VarV)
    Run(New Tsql(Cat.Cols).Parse(text), vars)
  End Sub

  Private Sub Run(l As List(Of Stmt), vars As Dictionary(Of String, VarV))
    For Each s In l
      One(s, vars)
    Next
  End Sub

  Private Shared Function ToDb(o As Object) As Object
    If Funcs.IsNul(o) Then Return DBNull.Value
    If TypeOf o Is Decimal OrElse TypeOf o Is Single Then Return CDbl(o)
    If TypeOf o Is Boolean Then Return If(CBool(o), 1L, 0L)
    If TypeOf o Is Integer OrElse TypeOf o Is Short OrElse TypeOf o Is Byte Then Return CLng(o)
    If TypeOf o Is DateTime Then Return Funcs.DateText(CDate(o))
    If TypeOf o Is Guid Then Return o.ToString.ToUpperInvariant
    Return o
  End Function

  Public Class Rs
    Public Names As New List(Of String), Decl As New List(Of String), Rows As New List(Of Object()), Affected As Integer
  End Class

  Public Function Query(sql As String, used As IEnumerable(Of String), vars As Dictionary(Of String, VarV)) As Rs
    Dim rs As New Rs
    Using cmd = Cn.CreateCommand()
      cmd.CommandText = sql
      For Each v In used
        If Not vars.ContainsKey(v) Then Throw New SqlErr("Must declare the scalar variable """ & v & """.", 137)
        cmd.Parameters.AddWithValue(v, ToDb(vars(v).Value))
      Next
      Using r = cmd.ExecuteReader()
        For i = 0 To r.FieldCount - 1
          rs.Names.Add(r.GetName(i)) : rs.Decl.Add(r.GetDataTypeName(i))
        Next
        While r.Read
          Dim row(r.FieldCount - 1) As Object
          r.GetValues(row)
          rs.Rows.Add(row)
        End While
        rs.Affected = r.RecordsAffected
      End Using
    End Using
    Return rs
  End Function

  Private Function Eval(e As X, used As IEnumerable(Of String), vars As Dictionary(Of String, VarV)) As Object
    If e Is Nothing Then Return DBNull.Value
    Dim rs = Query("SELECT " & e.S, used, vars)
    Return rs.Rows(0)(0)
  End Function

  Private Sub One(s As Stmt, vars As Dictionary(Of String, VarV))
    Select Case s.Kind
      Case "query"
        Dim rs = Query(s.Sql, s.Used, vars)
        If Out IsNot Nothing Then Out.Result(rs, s.Hints, vars) : Out.Done(&H10, 193, rs.Rows.Count)
      Case "dml"
        Dim rs = Query(s.Sql, s.Used, vars)
        If Out IsNot Nothing Then Out.Done(&H10, s.Cmd, rs.Affected)
      Case "ddl"
        Query(s.Sql, s.Used, vars)
        Cat.LoadCols(Cn)
      Case "declare"
        For i = 0 To s.Vars.Count - 1
          vars(s.Vars(i)) = New VarV With {.Hint = s.Types(i), .Value = DBNull.Value}
        Next
      Case "if"
        If CLng(Eval(New X(s.Sql.Substring(7)), s.Used, vars)) = 1 Then
          Run(s.Body, vars)
        ElseIf s.Els IsNot Nothing Then
          Run(s.Els, vars)
        End If
      Case "block" : Run(s.Body, vars)
      Case "exec" : Proc(s, vars)
    End Select
  End Sub

  ' Procedures: the ERP's CDN.ImportKntRach (a plain emulation).
  Private Sub Proc(s As Stmt, vars As Dictionary(Of String, VarV))
    Dim vals As New List(Of Object)
    For Each a In s.Args
      vals.Add(Eval(a, s.Used, vars))
    Next
    ' ImportKntRach is the only procedure. Any other name, including system procedures such as
    ' sp_help, gives error 2812 here.
    Select Case s.Name.ToLowerInvariant
      Case "importkntrach"
        ' Adds the contractor's bank account as its next payment-schedule entry and returns its id
        ' in the 16th argument's variable.
        If vals.Count < 16 Then Throw New SqlErr("Procedure or function 'ImportKntRach' expects parameter '@IdParam', which was not supplied.", 201)
        Dim v As New Dictionary(Of String, VarV)
        For Each k In {1, 5, 7, 9, 13}
          v("@a" & k) = New VarV With {.Value = ToDb(vals(k - 1))}
        Next
        If Query("SELECT 1 FROM Kontrahenci WHERE Knt_KntId = @a1", {"@a1"}, v).Rows.Count = 0 Then
          Throw New SqlErr("Kontrahent o identyfikatorze " & Funcs.ToText(vals(0), Nothing) & " nie istnieje.", 50000)
        End If
        Query("INSERT INTO SchematPlatnosci (Spl_PodmiotTyp, Spl_PodmiotId, Spl_LiczbaPorz, Spl_FPlNazwa, Spl_BNaId, Spl_BNaNumer, Spl_Opis, Spl_RachunekNr, Spl_Domyslny) " &
           "SELECT 1, @a1, (SELECT IFNULL(MAX(Spl_LiczbaPorz),0)+1 FROM SchematPlatnosci WHERE Spl_PodmiotId = @a1 AND Spl_PodmiotTyp = 1), @a5, " &
           "(SELECT BNa_BNaId FROM BnkNazwy WHERE BNa_Numer = @a7 LIMIT 1), @a7, @a9, @a13, " &
           "(SELECT COUNT(*) = 0 FROM SchematPlatnosci WHERE Spl_PodmiotId = @a1 AND Spl_PodmiotTyp = 1)", {"@a1", "@a5", "@a7", "@a9", "@a13"}, v)
        Dim id = Query("SELECT last_insert_rowid()", {}, v).Rows(0)(0)
        If s.Args(15).S.StartsWith("@") AndAlso vars.ContainsKey(s.Args(15).S) Then vars(s.Args(15).S).Value = id
        If vals.Count > 16 AndAlso s.Args(16).S.StartsWith("@") AndAlso vars.ContainsKey(s.Args(16).S) Then vars(s.Args(16).S).Value = ""
        If Out IsNot Nothing Then Out.Done(0, 0, 0)
      Case Else
        Throw New SqlErr("Could not find stored procedure '" & s.Name & "'.", 2812)
    End Select
  End Sub
End Class

Module Program
  Public User As String, Password As String

  Sub Main(args As String())
    If args.Length < 8 Then
      Console.Error.WriteLine("usage: SqlServer <port> <dataFolder> <user> <password> <configCatalog> <seedCompany> <seedOperator> <seedOperatorPassword>")
      Environment.Exit(2)
    End If
    Catalog.Folder = args(1) : User = args(2) : Password = args(3) : Catalog.ConfigName = args(4)
    Directory.CreateDirectory(args(1))
    Seed(args(4), args(5), args(6), args(7))
    Dim l As New TcpListener(IPAddress.Loopback, CInt(args(0)))
    l.Start()
    Console.WriteLine("ready") : Console.Out.Flush()
    Do
      Dim c = l.AcceptTcpClient()
      Dim t As New Thread(Sub() Call New Tds(c).Serve()) With {.IsBackground = True}
      t.Start()
    Loop
  End Sub

  Private Sub Seed(cfg As String, company As String, op As String, pass As String)
    Dim v As New Dictionary(Of String, VarV) From {
      {"@op", New VarV With {.Value = op}}, {"@pass", New VarV With {.Value = pass}}, {"@firma", New VarV With {.Value = company}}}
    Const vat = "IF NOT EXISTS (SELECT * FROM CDN.Konfig WHERE Kon_Numer = 301) INSERT INTO CDN.Konfig (Kon_Numer, Kon_Wartosc, Kon_Opis) VALUES (301, '23.00', 'Stawka VAT'), (301, '8.00', 'Stawka VAT'), (301, '5.00', 'Stawka VAT'), (301, '0.00', 'Stawka VAT');"
    Using s As New Session(Catalog.Get(cfg))
      s.Batch("IF NOT EXISTS (SELECT * FROM CDN.Operatorzy WHERE Ope_Kod = @op) INSERT INTO CDN.Operatorzy (Ope_Kod, Ope_Nazwisko, Ope_Haslo, Ope_Nieaktywny) VALUES (@op, @op, @pass, 0);" &
          "IF NOT EXISTS (SELECT * FROM CDN.Bazy WHERE Baz_Nazwa = @firma) INSERT INTO CDN.Bazy (Baz_Nazwa, Baz_NazwaBazy, Baz_Nieaktywna) VALUES (@firma, 'CDN_' + @firma, 0);" & vat, v)
    End Using
    Using s As New Session(Catalog.Get("CDN_" & company))
      Dim sb As New StringBuilder
      Dim vals As New Dictionary(Of Integer, String) From {{1101, "123-456-32-18"}, {1156, company.Replace("_", " ")}, {1157, "Sp. z o.o."}, {2222, "0"}}
      For Each n In {2221, 1166, 1165, 1174, 1173, 1172, 1171, 1156, 1157, 2166, 1158, 1148, 1168, 1169, 1153, 1145, 1152, 1150, 1151, 1154, 1147, 1155, 1149, 1146, 1101, 2222}
        sb.Append("IF NOT EXISTS (SELECT * FROM CDN.Firma WHERE Fir_Numer = " & n & ") INSERT INTO CDN.Firma (Fir_Numer, Fir_Wartosc) VALUES (" & n & ", " & Tsql.Lit(If(vals.ContainsKey(n), vals(n), "")) & ");")
      Next
      s.Batch(sb.ToString, v)
    End Using
  End Sub
End Module

' One client connection: TDS packets in, tokens out.
Public Class Tds
  Private ReadOnly cl As TcpClient, ns As NetworkStream
  Private o As New MemoryStream, w As BinaryWriter, pkt As Integer = 4096
  Private ses As Session, pend As Long() = Nothing, inProc As Boolean
  Private Shared ReadOnly Coll As Byte() = {&H9, &H4, &HD0, &H0, &H34}

  Public Sub New(c As TcpClient)
    cl = c : ns = c.GetStream() : w = New BinaryWriter(o) : c.NoDelay = True
  End Sub

  Private Function ReadMsg(ByRef typ As Integer) As Byte()
    Dim ms As New MemoryStream, h(7) As Byte
    Do
      If Not Fill(h, 8) Then Return Nothing
      typ = h(0)
      Dim len = (CInt(h(2)) << 8) Or h(3)
      Dim b(len - 9) As Byte
      If len > 8 AndAlso Not Fill(b, len - 8) Then Return Nothing
      ms.Write(b, 0, b.Length)
      If (h(1) And 1) = 1 Then Return ms.ToArray
    Loop
  End Function
  Private Function Fill(b As Byte(), n As Integer) As Boolean
    Dim k = 0
    While k < n
      Dim r = ns.Read(b, k, n - k)
      If r <= 0 Then Return False
      k += r
    End While
    Return True
  End Function

  Private Sub Send(typ As Byte)
    FlushDone(False)
    Dim data = o.ToArray, k = 0, id As Byte = 1
    Do
      Dim n = Math.Min(pkt - 8, data.Length - k)
      Dim h As Byte() = {typ, If(k + n >= data.Length, CByte(1), CByte(0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, id, 0}
      ns.Write(h, 0, 8) : ns.Write(data, k, n)
      k += n : id = CByte((id + 1) Mod 256)
    Loop While k < data.Length
    o.SetLength(0)
  End Sub

  Private Sub BV(s As String)
    w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
  End Sub
  Private Sub UsV(s As String)
    w.Write(CUShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
  End Sub

  ' DONE tokens are held back one step so that the last one of a batch goes out without the MORE flag.
  Public Sub Done(status As Integer, cmd As Integer, count As Long)
    FlushDone(True)
    pend = {status, cmd, count}
  End Sub
  Private Sub FlushDone(more As Boolean)
    If pend Is Nothing Then Return
    w.Write(CByte(If(inProc, &HFF, &HFD))) : w.Write(CUShort(pend(0) Or If(more, 1, 0))) : w.Write(CUShort(pend(1))) : w.Write(pend(2))
    pend = Nothing
  End Sub
  Private Sub Token(b As Byte)
    FlushDone(True) : w.Write(b)
  End Sub

  Public Sub EnvDb(name As String)
    Dim b = Encoding.Unicode.GetBytes(name)
    Token(&HE3) : w.Write(CUShort(3 + b.Length + 12)) : w.Write(CByte(1)) : BV(name) : BV("master")
  End Sub
  Private Sub Env(type As Byte, nv As Byte(), ov As Byte())
    Token(&HE3) : w.Write(CUShort(3 + nv.Length + ov.Length)) : w.Write(type)
    w.Write(CByte(nv.Length)) : w.Write(nv) : w.Write(CByte(ov.Length)) : w.Write(ov)
  End Sub

  Private Sub ErrTok(num As Integer, cls As Byte, msg As String)
    Dim body As New MemoryStream, bw As New BinaryWriter(body)
    bw.Write(num) : bw.Write(CByte(1)) : bw.Write(cls)
    bw.Write(CUShort(msg.Length)) : bw.Write(Encoding.Unicode.GetBytes(msg))
    bw.Write(CByte(0)) : bw.Write(CByte(0)) : bw.Write(1)
    Token(&HAA) : w.Write(CUShort(body.Length)) : w.Write(body.ToArray)
  End Sub

  Public Sub Serve()
    Try
      Dim typ = 0
      Dim m = ReadMsg(typ)
      If m Is Nothing Then Return
      If typ = &H12 Then
        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
        Send(4)
        m = ReadMsg(typ)
        If m Is Nothing Then Return
      End If
      If typ <> &H10 OrElse Not Login(m) Then Return
      Do
        m = ReadMsg(typ)
        If m Is Nothing Then Exit Do
        Select Case typ
          Case 1 : SqlBatch(m)
          Case 3 : Rpc(m)
          ' Any other message type is answered with error 4002 here, including an attention
          ' (cancel) request, whereas SQL Server acknowledges a cancel with a DONE token carrying
          ' the attention flag.
          Case Else : ErrTok(4002, 16, "The incoming tabular data stream (TDS) protocol stream is incorrect.") : Done(2, 0, 0) : Send(4)
        End Select
      Loop
    Catch ex As IOException
    Catch ex As SocketException
    Catch ex As Exception
      Console.Error.WriteLine("connection error: " & ex.ToString)
    Finally
      If ses IsNot Nothing Then ses.Dispose()
      cl.Close()
    End Try
  End Sub

  Private Shared Function Str(d As Byte(), at As Integer) As String
    Dim off = BitConverter.ToUInt16(d, at), n = BitConverter.ToUInt16(d, at + 2)
    Return Encoding.Unicode.GetString(d, off, n * 2)
  End Function

  Private Function Login(d As Byte()) As Boolean
    Dim user = Str(d, 40), db = Str(d, 68)
    Dim pw = CType(d.Clone, Byte())
    Dim off = BitConverter.ToUInt16(d, 44), n = BitConverter.ToUInt16(d, 46)
    For i = off To off + n * 2 - 1
      Dim b = pw(i) Xor &HA5
      pw(i) = CByte(((b And 15) << 4) Or (b >> 4))
    Next
    Dim pass = Encoding.Unicode.GetString(pw, off, n * 2)
    Dim want = BitConverter.ToInt32(d, 8)
    ' Only the one user and password given on the command line can log in.
    If user <> Program.User OrElse pass <> Program.Password Then
      ErrTok(18456, 14, "Login failed for user '" & user & "'.") : Done(2, 0, 0) : Send(4) : Return False
    End If
    If db = "" Then db = Catalog.ConfigName
    Try
      ses = New Session(Catalog.Get(db)) With {.Out = Me}
    Catch ex As Exception
      ErrTok(4060, 11, If(TypeOf ex Is SqlErr, ex.Message, "Cannot open database """ & db & """ requested by the login. The login failed.")) : Done(2, 0, 0) : Send(4) : Return False
    End Try
    If want >= 512 AndAlso want <= 32767 Then pkt = want
    EnvDb(ses.Cat.Name)
    Env(7, Coll, {})
    Token(&HE3) : w.Write(CUShort(3 + (pkt.ToString.Length + 4) * 2)) : w.Write(CByte(4)) : BV(pkt.ToString) : BV("4096")
    Dim pn = "Microsoft SQL Server"
    Token(&HAD) : w.Write(CUShort(1 + 4 + 1 + pn.Length * 2 + 4)) : w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4}) : BV(pn) : w.Write(New Byte() {15, 0, 7, &HD0})
    Done(0, 0, 0)
    Send(4)
    Return True
  End Function

  Private Shared Function SkipHeaders(d As Byte()) As Integer
    If d.Length >= 4 Then
      Dim t = BitConverter.ToInt32(d, 0)
      If t >= 4 AndAlso t <= d.Length AndAlso t < 1024 Then Return t
    End If
    Return 0
  End Function

  Private Sub SqlBatch(d As Byte())
    Dim k = SkipHeaders(d)
    Execute(Encoding.Unicode.GetString(d, k, d.Length - k), Nothing)
    Send(4)
  End Sub

  Private Sub Execute(text As String, vars As Dictionary(Of String, VarV))
    Try
      ' Any error ends the rest of the batch, because Session.Batch throws out of its statement
      ' loop, whereas SQL Server goes on with the next statement after statement-level errors such
      ' as a duplicate key.
      ses.Batch(text, vars)
      If pend Is Nothing Then Done(0, 0, 0)
    Catch ex As Exception
      Dim msg = ex.Message, num = 50000
      If TypeOf ex Is SqlErr Then
        num = CType(ex, SqlErr).Number
      ElseIf TypeOf ex Is SqliteException Then
        msg = SqliteMsg(CType(ex, SqliteException))
        num = If(msg.StartsWith("Invalid column"), 207, If(msg.StartsWith("Invalid object"), 208, If(msg.StartsWith("Ambiguous"), 209, num)))
        If SqlErr.Last IsNot Nothing AndAlso SqlErr.Last.Message = msg Then num = SqlErr.Last.Number
      ElseIf ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is SqlErr Then
        msg = ex.InnerException.Message : num = CType(ex.InnerException, SqlErr).Number
      End If
      ErrTok(num, 16, msg)
      Done(2, 0, 0)
    End Try
  End Sub

  Private Shared Function SqliteMsg(e As SqliteException) As String
    Dim m = e.Message
    Dim k = m.IndexOf(": '")
    If m.StartsWith("SQLite Error") AndAlso k > 0 Then m = m.Substring(k + 3).TrimEnd("."c).TrimEnd("'"c)
    If m.StartsWith("no such column: ") Then Return "Invalid column name '" & m.Substring(16) & "'."
    If m.StartsWith("no such table: ") Then Return "Invalid object name '" & m.Substring(15) & "'."
    If m.StartsWith("ambiguous column name: ") Then Return "Ambiguous column name '" & m.Substring(23) & "'."
    If m.StartsWith("no such function: ") Then Return "'" & m.Substring(18) & "' is not a recognized built-in function name."
    If m.StartsWith("table ") AndAlso m.EndsWith(" already exists") Then Return "There is already an object named '" & m.Substring(6, m.Length - 21) & "' in the database."
    Return m
  End Function

  ' ---- RPC: sp_executesql (ProcID 10 or by name) with typed parameters, the only RPC SqlClient sends here ----
  Private Sub Rpc(d As Byte())
    Dim r As New BinaryReader(New MemoryStream(d))
    r.BaseStream.Position = SkipHeaders(d)
    Dim nl = r.ReadUInt16()
    ' The procedure name or ID is skipped without a check, so every RPC is run as sp_executesql:
    ' the first parameter is the statement text, the second (the parameter declarations) is
    ' ignored, and the rest become variables.
    r.ReadBytes(If(nl = &HFFFF, 2, nl * 2) + 2)
    Dim names As New List(Of String), vals As New List(Of VarV)
    While r.BaseStream.Position < d.Length
      Dim b = r.ReadByte()
      If b = &H80 OrElse b = &HFF Then Exit While
      Dim n = Encoding.Unicode.GetString(r.ReadBytes(b * 2)).ToLowerInvariant
      ' The parameter's status byte is ignored and no RETURNVALUE token is ever sent, so output
      ' parameters reach SqlClient unchanged, unlike SQL Server, which returns their new values.
      r.ReadByte()
      names.Add(n) : vals.Add(ReadValue(r))
    End While
    inProc = True
    Dim vars As New Dictionary(Of String, VarV)
    For i = 2 To names.Count - 1
      vars(names(i)) = vals(i)
    Next
    Execute(If(vals.Count > 0, CStr(vals(0).Value), ""), vars)
    Dim failed = pend IsNot Nothing AndAlso (pend(0) And 2) <> 0
    Token(&H79) : w.Write(0)
    inProc = False
    w.Write(CByte(&HFE)) : w.Write(CUShort(If(failed, 2, 0))) : w.Write(CUShort(0)) : w.Write(0L)
    Send(4)
  End Sub

  Private Shared Function ReadValue(r As BinaryReader) As VarV
    Dim t = r.ReadByte(), v As New VarV
    Select Case t
      Case &H26, &H6D, &H6F
        r.ReadByte()
        Dim n = r.ReadByte()
        v.Hint = If(t = &H26, If(n = 8, "BIGINT", "INT"), If(t = &H6D, "FLOAT", "DATETIME"))
        If n = 0 Then v.Value = DBNull.Value : Return v
        Select Case t
          Case &H26 : v.Value = If(n = 1, CLng(r.ReadByte()), If(n = 2, CLng(r.ReadInt16()), If(n = 4, CLng(r.ReadInt32()), r.ReadInt64())))
          Case &H6D : v.Value = r.ReadDouble()
          Case Else
            Dim dd = r.ReadInt32(), tt = r.ReadUInt32()
            v.Value = Funcs.DateText(New DateTime(1900, 1, 1).AddDays(dd).AddMilliseconds(Math.Round(tt / 0.3)))
        End Select
      Case &H6C
        r.ReadByte() : Dim pr = r.ReadByte(), sc = r.ReadByte(), n = r.ReadByte()
        v.Hint = "DEC:" & pr & ":" & sc
        If n = 0 Then v.Value = DBNull.Value : Return v
        Dim sign = r.ReadByte(), mag = r.ReadBytes(n - 1)
        Dim bi = New BigInteger(mag.Concat({CByte(0)}).ToArray)
        v.Value = CDbl(bi) / Math.Pow(10, sc) * If(sign = 1, 1, -1)
      Case &HE7
        Dim max = r.ReadUInt16()
        r.ReadBytes(5)
        Dim bytes As Byte()
        If max = &HFFFF Then
          bytes = Plp(r)
        Else
          Dim n = r.ReadUInt16()
          bytes = If(n = &HFFFF, Nothing, r.ReadBytes(n))
        End If
        v.Hint = "NVARCHAR"
        v.Value = If(bytes Is Nothing, DBNull.Value, CObj(Encoding.Unicode.GetString(bytes)))
      Case Else
        ' Parameters of any type other than those read above, such as bit, money,
        ' uniqueidentifier, varbinary or datetime2, are refused here, while SQL Server accepts
        ' them.
        Throw New SqlErr("The parameter type 0x" & t.ToString("X2") & " is not supported by this server.", 8016)
    End Select
    Return v
  End Function
  Private Shared Function Plp(r As BinaryReader) As Byte()
    Dim total = r.ReadUInt64()
    If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
    Dim ms As New MemoryStream
    Do
      Dim n = r.ReadUInt32()
      If n = 0 Then Exit Do
      ms.Write(r.ReadBytes(CInt(n)), 0, CInt(n))
    Loop
    Return ms.ToArray
  End Function

  ' ---- result sets ----
  Private Shared Function Fits(h As String, vals As List(Of Object)) As Boolean
    For Each v In vals
      Select Case h
        Case "INT", "BIT" : If Not TypeOf v Is Long OrElse (h = "INT" AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue)) Then Return False
        Case "BIGINT" : If Not TypeOf v Is Long Then Return False
        Case "DATETIME"
          Dim d As DateTime
          If Not Funcs.TryDate(v, d) OrElse d.Year < 1753 Then Return False
        Case "NVARCHAR"
        Case Else : If Not (TypeOf v Is Long OrElse TypeOf v Is Double) Then Return False
      End Select
    Next
    Return True
  End Function

  ''' <summary>
  ''' Each column's type comes from its declared type, then the hint, then from the values actually
  ''' returned. So a column can change type between queries, and an untyped column with no rows goes
  ''' out as nvarchar, whereas SQL Server always sends the column's declared type.
  ''' </summary>
  Public Sub Result(rs As Session.Rs, hints As Dictionary(Of String, String), vars As Dictionary(Of String, VarV))
    Dim n = rs.Names.Count
    Dim types(n - 1) As String
    For i = 0 To n - 1
      Dim vals As New List(Of Object)
      For Each row In rs.Rows
        If Not Funcs.IsNul(row(i)) Then vals.Add(row(i))
      Next
      Dim d = rs.Decl(i).ToUpperInvariant
      Dim h = If(d = "INTEGER" OrElse d = "REAL" OrElse d = "TEXT" OrElse d = "BLOB", Nothing, Tsql.Canon(d))
      If h Is Nothing AndAlso hints IsNot Nothing Then hints.TryGetValue(rs.Names(i), h)
      If h IsNot Nothing AndAlso h.StartsWith("var:") Then h = If(vars.ContainsKey(h.Substring(4)), vars(h.Substring(4)).Hint, Nothing)
      If h Is Nothing OrElse Not Fits(h, vals) Then
        h = "NVARCHAR"
        If vals.Count > 0 Then
          If Fits("INT", vals) Then
            h = "INT"
          ElseIf Fits("BIGINT", vals) Then
            h = "BIGINT"
          ElseIf Fits("FLOAT", vals) Then
            h = "FLOAT"
          End If
        End If
      End If
      If h = "INT" AndAlso Not Fits("INT", vals) Then h = "BIGINT"
      If h = "NVARCHAR" AndAlso vals.Any(Function(v) Funcs.ToText(v, Nothing).Length > 4000) Then h = "MAX"
      types(i) = h
    Next
    Token(&H81) : w.Write(CUShort(n))
    For i = 0 To n - 1
      w.Write(0) : w.Write(CUShort(1))
      Dim h = types(i)
      Select Case h
        Case "INT" : w.Write(New Byte() {&H26, 4})
        Case "BIGINT" : w.Write(New Byte() {&H26, 8})
        Case "BIT" : w.Write(New Byte() {&H68, 1})
        Case "FLOAT" : w.Write(New Byte() {&H6D, 8})
        Case "DATETIME" : w.Write(New Byte() {&H6F, 8})
        Case "NVARCHAR" : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Coll)
        Case "MAX" : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Coll)
        Case Else
          Dim a = h.Split(":"c)
          ' Decimal columns always go out with precision 28 and only the scale taken from the
          ' hint, unlike SQL Server, which sends each column's declared precision.
          w.Write(New Byte() {&H6A, 17, 28, CByte(a(2))})
      End Select
      Dim nm = rs.Names(i)
      BV(If(nm.StartsWith("~e"), "", If(nm.Length > 128, nm.Substring(0, 128), nm)))
    Next
    For Each row In rs.Rows
      w.Write(CByte(&HD1))
      For i = 0 To n - 1
        WriteVal(types(i), row(i))
      Next
    Next
  End Sub

  Private Sub WriteVal(h As String, v As Object)
    Dim nul = Funcs.IsNul(v)
    Select Case h
      Case "INT" : If nul Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CInt(v))
      Case "BIGINT" : If nul Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(v))
      Case "BIT" : If nul Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(CLng(v) <> 0, 1, 0)))
      Case "FLOAT" : If nul Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CDbl(v))
      Case "DATETIME"
        If nul Then w.Write(CByte(0)) : Return
        Dim d = Funcs.ToDate(v)
        w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days) : w.Write(CUInt(Math.Min(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
      Case "NVARCHAR"
        If nul Then w.Write(CUShort(&HFFFF)) : Return
        Dim b = Encoding.Unicode.GetBytes(Funcs.ToText(v, Nothing))
        w.Write(CUShort(b.Length)) : w.Write(b)
      Case "MAX"
        If nul Then w.Write(&HFFFFFFFFFFFFFFFFUL) : Return
        Dim b = Encoding.Unicode.GetBytes(Funcs.ToText(v, Nothing))
        w.Write(CULng(b.Length))
        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
        w.Write(0)
      Case Else
        If nul Then w.Write(CByte(0)) : Return
        Dim sc = CInt(h.Split(":"c)(2))
        Dim dv = Math.Round(CDec(CDbl(v)) * CDec(Math.Pow(10, sc)))
        Dim bits = Decimal.GetBits(Math.Abs(dv))
        w.Write(CByte(17)) : w.Write(CByte(If(dv < 0, 0, 1)))
        w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
    End Select
  End Sub
End Class

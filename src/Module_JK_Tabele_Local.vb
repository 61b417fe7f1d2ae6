Imports System.Xml.Serialization
Imports System.Math
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient

''' <summary>
''' Runs caller-built SQL text against one of two SQL Server databases: a configuration database or
''' a per-thread company database, picked by the Boolean flag each public method takes. Each query
''' method first calls UstalConnection_Local, which opens or rebuilds the thread's connection and
''' its reusable SqlCommand for that database. The first time this succeeds in the process, it also
''' creates the JK_Session and JK_Cron tables in the configuration database. The method then puts
''' its text on that shared command and returns a DataTable, row count, scalar or message string,
''' and records the outcome in _Last_Error. Only the P1 variant clears the command's parameters, so
''' a parameter it adds stays attached to later commands on that thread until the next P1 call.
''' </summary>
Public Module Module_JK_Tabele_Local
    ' Each request thread keeps its own connections and company database, so concurrent requests of different
    ' companies do not switch them under each other.
    <ThreadStatic> Private Connection_Baza As System.Data.SqlClient.SqlConnection
    <ThreadStatic> Private Connection_Konfiguracja As System.Data.SqlClient.SqlConnection

    ''' <summary>
    ''' One command per database per thread, reused by every query method. UstalConnection_Local
    ''' replaces it whenever it replaces the connection, so a reference kept across calls can point
    ''' at a discarded connection.
    ''' </summary>
    <ThreadStatic> Private Tabela_WykonajPolecenie_Baza_Command As SqlCommand
    <ThreadStatic> Private Tabela_WykonajPolecenie_Konfiguracja_Command As SqlCommand

    ''' <summary>
    ''' Server name, configuration database name and credentials are read from settings when the
    ''' module initialises and are shared by all threads. Every connection string below is built
    ''' from them.
    ''' </summary>
    Private _Serwer As String = My.Settings.WS_Serwer
    ''' <summary>
    ''' UstalConnection_Local compares this name with the open connection's Database, so assigning
    ''' another company database name on a thread makes that thread's next company call close and
    ''' reopen its connection.
    ''' </summary>
    <ThreadStatic> Public _Serwer_Baza As String = My.Settings.WS_Serwer_Baza
    Private _Serwer_Konfiguracja As String = My.Settings.WS_Serwer_Konfiguracja
    Private _Serwer_Integrated_Security As Boolean = My.Settings.WS_Serwer_Integrated_Security
    Private _Serwer_User As String = My.Settings.WS_Serwer_User
    Private _Serwer_Haslo As String = My.Settings.WS_Serwer_Haslo
    ''' <summary>
    ''' This flag is shared by all threads, unlike the connections. Once any thread's table script
    ''' succeeds, no thread runs it again. While it keeps failing, every call on every thread
    ''' retries it.
    ''' </summary>
    Private Czy_Jest_JK_Session As Boolean = False

    Public Function Tabela_Select_Local(ByVal _select As String, ByVal _from As String,
                                  ByVal _filtr As String, ByVal _sortuj As String,
                                  ByVal _Czy_Konfiguracja As Boolean,
                                  Optional ByVal _Od As Integer = 0, Optional ByVal _Ile As Integer = 0) As System.Data.DataTable
        Dim stronicowanie As String = ""
        ' Paging is added only when both a row count and a sort order are given, because SQL
        ' Server accepts OFFSET/FETCH only after ORDER BY. For example, _Od=20 and _Ile=10 give
        ' "OFFSET 20 ROWS FETCH NEXT 10 ROWS ONLY", the third page of ten.
        If _Ile <> 0 And _sortuj.Trim <> "" Then
            stronicowanie = "  OFFSET  " & CStr(_Od) & " ROWS  FETCH NEXT " & CStr(_Ile) & " ROWS ONLY "
        End If

        ' The result stays Nothing when the connection cannot be set up or the query throws, so
        ' callers must check _Last_Error to tell a failure from a result.
        Tabela_Select_Local = Nothing
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Exit Function
        End If

        Dim zapytanie As String
        ' An empty filter or sort drops its clause. For example, select "A, B", from "T", no
        ' filter and sort "A" give "SELECT A, B FROM T order by A" followed by any paging text.
        zapytanie = "SELECT " & _select.Trim & " FROM " & _from.Trim & _
                    IIf(_filtr.Trim <> "", " WHERE " & _filtr.Trim, "").ToString & _
                    IIf(_sortuj.Trim <> "", " order by " & _sortuj.Trim, "").ToString & " " & stronicowanie
        Try
            Dim Adapter As System.Data.SqlClient.SqlDataAdapter
            If _Czy_Konfiguracja Then
                Adapter = New System.Data.SqlClient.SqlDataAdapter(zapytanie, Connection_Konfiguracja)
            Else
                Adapter = New System.Data.SqlClient.SqlDataAdapter(zapytanie, Connection_Baza)
            End If
            Dim DataTable As System.Data.DataTable
            DataTable = New System.Data.DataTable()
            ' The connection is already open here, and Fill leaves an open connection open, so it
            ' stays usable by the following calls on this thread.
            Adapter.Fill(DataTable)
            Tabela_Select_Local = DataTable
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the count from ExecuteNonQuery, or -1 when setup or execution fails. ExecuteNonQuery
    ''' itself also returns -1 for statements other than INSERT, UPDATE and DELETE, so only
    ''' _Last_Error shows whether the call failed.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Local(ByVal TekstPolecenia As String, ByVal _Czy_Konfiguracja As Boolean) As Integer
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return -1
        End If
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery()
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the first column of the first row. ExecuteScalar also gives Nothing when no rows
    ''' come back, so a Nothing result is a failure only if _Last_Error says so.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Scalar_Local(ByVal TekstPolecenia As String, ByVal _Czy_Konfiguracja As Boolean) As Object
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return Nothing
        End If
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Scalar_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteScalar()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Scalar_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteScalar()

            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The reader is drained into a DataTable and closed before returning, so the caller never
    ''' holds an open reader that would keep the shared connection busy for the next command.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_ExecuteReader_Local(ByVal TekstPolecenia As String, ByVal _Czy_Konfiguracja As Boolean) As Object
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return Nothing
        End If
        Dim Reader As Object = Nothing
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Reader = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteReader
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Reader = Tabela_WykonajPolecenie_Baza_Command.ExecuteReader
            End If
            ' Wyniki polecenia musimy odczytać w pętli od razu - wynik zapamiętujemy w DataTable
            Dim DataTable As System.Data.DataTable
            DataTable = New System.Data.DataTable()
            ' Load reads every row while the reader is still open. Only the filled table leaves
            ' the method.
            DataTable.Load(CType(Reader, System.Data.IDataReader))
            Tabela_WykonajPolecenie_ExecuteReader_Local = DataTable
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
            Return Nothing
        Finally
            ' Runs on both success and failure, so a reader opened before an exception in Load is
            ' still closed and the connection is freed.
            If Not IsNothing(Reader) Then Reader.Close()
        End Try
    End Function
    ''' <summary>
    ''' Maps the outcome to one of two caller-supplied strings instead of a count. The OK text is
    ''' assigned before executing, so a successful run simply falls through and returns it.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Message_Local(ByVal TekstPolecenia As String, ByVal _Czy_Konfiguracja As Boolean, ByVal _Message_OK As String, ByVal _Message_Blad As String) As String
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return _Message_Blad
        End If
        Tabela_WykonajPolecenie_Message_Local = _Message_OK
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery()
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
            Return _Message_Blad
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string on success and _Last_Error when the connection cannot be set up.
    ''' When the command itself fails it returns the raw exception message rather than the
    ''' Return_Blad form.
    ''' </summary>
    Public Function Tabela_WykonajPolecenie_Message_Ex_Local(ByVal TekstPolecenia As String, ByVal _Czy_Konfiguracja As Boolean) As String
        Tabela_WykonajPolecenie_Message_Ex_Local = ""

        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return _Last_Error
        End If
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery()
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
            Return ex.Message
        End Try
    End Function
    Public Function Tabela_WykonajPolecenie_P1_Local(ByVal TekstPolecenia As String, ByVal _Czy_Konfiguracja As Boolean, _P1_Text As String) As Integer
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Return -1
        End If
        Dim P1_Text As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter("@_P1_Text", System.Data.SqlDbType.NText)
        P1_Text.Value = _P1_Text
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = TekstPolecenia
                ' Removes the parameter left on this reused command by an earlier P1 call before
                ' adding the new one.
                Tabela_WykonajPolecenie_Konfiguracja_Command.Parameters.Clear()
                Tabela_WykonajPolecenie_Konfiguracja_Command.Parameters.Add(P1_Text)

                Tabela_WykonajPolecenie_P1_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = TekstPolecenia
                Tabela_WykonajPolecenie_Baza_Command.Parameters.Clear()
                Tabela_WykonajPolecenie_Baza_Command.Parameters.Add(P1_Text)
                Tabela_WykonajPolecenie_P1_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteNonQuery()
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
            Return -1
        End Try
    End Function


    Public Function Tabela_Insert_Local(ByVal _tabela As String, ByVal _kolumny As String, ByVal _wartosci As String, ByVal _oddaj As String, ByVal _oddaj_ID As String, _Czy_Konfiguracja As Boolean) As Object
        Tabela_Insert_Local = Nothing
        _Last_Error = UstalConnection_Local(_Czy_Konfiguracja)
        If _Last_Error <> _Odp_OK Then
            Exit Function
        End If
        ' @@IDENTITY is read in the same batch on the same connection, so it holds the last
        ' identity value produced in that connection's session.
        Dim strSQL As String = "INSERT INTO " & _tabela.Trim & " (" & _kolumny.Trim & ") VALUES (" & _wartosci.Trim & "); " & _
                                "SELECT " & _oddaj & " FROM " & _tabela & " WHERE " & _oddaj_ID & " = @@IDENTITY"
        Try
            If _Czy_Konfiguracja Then
                Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = strSQL
                Tabela_Insert_Local = Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteScalar()
            Else
                Tabela_WykonajPolecenie_Baza_Command.CommandText = strSQL
                Tabela_Insert_Local = Tabela_WykonajPolecenie_Baza_Command.ExecuteScalar()
            End If
            _Last_Error = _Odp_OK
        Catch ex As Exception
            _Last_Error = Return_Blad(ex.Message)
            Tabela_Insert_Local = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns _Odp_OK once the requested connection is open, or Return_Blad's text for any
    ''' exception, including a failed Open. Each query method checks this value before touching its
    ''' command field.
    ''' </summary>
    Public Function UstalConnection_Local(ByVal _Konfiguracja As Boolean) As String
        Try
            If _Konfiguracja Then
                ' Wykonujemy polecenie na bazie "Konfiguracja"
                If IsNothing(Connection_Konfiguracja) Then
                    ' Utworzenie połączenia do bazy KONFIGURACJA jeśli nie była jeszcze wywoływana
                    Dim ConStr_Konfiguracja As String = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Konfiguracja & ";" &
                            IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    ' The connection is opened at once, and the command is built on it with a
                    ' 15-second timeout and plain text type. Every later query on this thread
                    ' reuses both.
                    Connection_Konfiguracja = New System.Data.SqlClient.SqlConnection(ConStr_Konfiguracja)
                    Connection_Konfiguracja.Open()
                    Tabela_WykonajPolecenie_Konfiguracja_Command = New System.Data.SqlClient.SqlCommand
                    Tabela_WykonajPolecenie_Konfiguracja_Command.Connection = Connection_Konfiguracja
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandTimeout = 15
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandType = System.Data.CommandType.Text
                ElseIf Connection_Konfiguracja.Database <> _Serwer_Konfiguracja Or Connection_Konfiguracja.State <> System.Data.ConnectionState.Open Then
                    ' Utworzenie połączenia do bazy KONFIGURACJA jeśli nazwa bazy się zmieniła lub połączenie jest zamknięte
                    Dim ConStr_Konfiguracja As String = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Konfiguracja & ";" &
                            IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    ' Errors from closing the old connection are ignored, because it is replaced
                    ' in the next step either way.
                    Try
                        Connection_Konfiguracja.Close()
                    Catch ex As Exception
                    End Try
                    ' If Open throws here, the field still holds this new, unopened connection.
                    ' The next call then sees a state other than Open and rebuilds it again.
                    Connection_Konfiguracja = New System.Data.SqlClient.SqlConnection(ConStr_Konfiguracja)
                    Connection_Konfiguracja.Open()
                    Tabela_WykonajPolecenie_Konfiguracja_Command = New System.Data.SqlClient.SqlCommand
                    Tabela_WykonajPolecenie_Konfiguracja_Command.Connection = Connection_Konfiguracja
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandTimeout = 15
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandType = System.Data.CommandType.Text
                Else
                    ' Jest połączenie do bazy KONFIGURACJA
                End If
            Else
                ' Wykonujemy polecenie na bazie firmowej
                If IsNothing(Connection_Baza) Then
                    ' Utworzenie połączenia do bazy firmowej jeśli nie była jeszcze wywoływana
                    Dim ConStr_Baza As String = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Baza & ";" &
                            IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    ' Same setup as for the configuration database, but the catalog is this
                    ' thread's _Serwer_Baza.
                    Connection_Baza = New System.Data.SqlClient.SqlConnection(ConStr_Baza)
                    Connection_Baza.Open()
                    Tabela_WykonajPolecenie_Baza_Command = New System.Data.SqlClient.SqlCommand
                    Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
                    Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
                    Tabela_WykonajPolecenie_Baza_Command.CommandType = System.Data.CommandType.Text
                ElseIf Connection_Baza.Database <> _Serwer_Baza Or Connection_Baza.State <> System.Data.ConnectionState.Open Then
                    ' Utworzenie połączenia do bazy firmowej jeśli nazwa bazy się zmieniła lub połączenie jest zamknięte
                    Dim ConStr_Baza As String = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Baza & ";" &
                            IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    ' The old company connection is discarded with close errors ignored, as for
                    ' the configuration connection above.
                    Try
                        Connection_Baza.Close()
                    Catch ex As Exception
                    End Try
                    ' This rebuild also runs after an earlier Open failed, because that connection
                    ' was stored before Open threw and so is not in the Open state.
                    Connection_Baza = New System.Data.SqlClient.SqlConnection(ConStr_Baza)
                    Connection_Baza.Open()
                    Tabela_WykonajPolecenie_Baza_Command = New System.Data.SqlClient.SqlCommand
                    Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
                    Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
                    Tabela_WykonajPolecenie_Baza_Command.CommandType = System.Data.CommandType.Text
                Else
                    ' Jest połączenie do bazy FIRMOWEJ
                End If
            End If
            ' The table script always runs on the configuration database. For that reason its
            ' connection is ensured here even when the call itself targets the company database.
            If Czy_Jest_JK_Session = False Then
                If IsNothing(Connection_Konfiguracja) Then
                    ' Utworzenie połączenia do bazy KONFIGURACJA jeśli nie była jeszcze wywoływana
                    Dim ConStr_Konfiguracja As String = "Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Konfiguracja & ";" &
                            IIf(_Serwer_Integrated_Security, "Integrated Security=true", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
                    Connection_Konfiguracja = New System.Data.SqlClient.SqlConnection(ConStr_Konfiguracja)
                    Connection_Konfiguracja.Open()
                    Tabela_WykonajPolecenie_Konfiguracja_Command = New System.Data.SqlClient.SqlCommand
                    Tabela_WykonajPolecenie_Konfiguracja_Command.Connection = Connection_Konfiguracja
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandTimeout = 15
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandType = System.Data.CommandType.Text
                End If
                ' The script has its own Try, so a failure to create the tables never fails the
                ' caller's query. The flag stays False and the script is retried on the next call.
                Try
                    Dim CreateTabela As String = ""
                    ' Each CREATE is guarded by IF NOT EXISTS, so running the script against a
                    ' database that already has the tables changes nothing. The JK_Session block
                    ' is wrapped in BEGIN/END, while the JK_Cron guard covers its single CREATE
                    ' statement.
                    CreateTabela += "IF not EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[JK_Session]')  )" & vbCrLf
                    CreateTabela += "begin" & vbCrLf
                    CreateTabela += "SET ANSI_NULLS ON" & vbCrLf
                    CreateTabela += "SET QUOTED_IDENTIFIER ON" & vbCrLf
                    CreateTabela += "CREATE TABLE [dbo].[JK_Session](" & vbCrLf
                    CreateTabela += "[JK_Session_ID] [int] IDENTITY(1,1) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Session_User] [nvarchar](50) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Session_Baza] [nvarchar](50) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Session_Pass] [nvarchar](50) NULL," & vbCrLf
                    CreateTabela += "[JK_Session_KEY] [nvarchar](max) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Session_Date] [nvarchar](50) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Session_Time] [nvarchar](50) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Session_Arch] [bit] NOT NULL," & vbCrLf
                    CreateTabela += "CONSTRAINT [PK_JK_Session] PRIMARY KEY CLUSTERED " & vbCrLf
                    CreateTabela += "(" & vbCrLf
                    CreateTabela += "[JK_Session_ID] Asc" & vbCrLf
                    CreateTabela += ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]" & vbCrLf
                    CreateTabela += ") ON [PRIMARY]" & vbCrLf
                    CreateTabela += "end" & vbCrLf
                    CreateTabela += "IF not EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[JK_Cron]')  )" & vbCrLf
                    CreateTabela += "CREATE TABLE [dbo].[JK_Cron](" & vbCrLf
                    CreateTabela += "[JK_Cron_ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY," & vbCrLf
                    CreateTabela += "[JK_Cron_SessionID] [int] NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Cron_Dzialanie] [nvarchar](50) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Cron_Start] [nvarchar](50) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Cron_Koniec] [nvarchar](50) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Cron_Rezultat] [nvarchar](max) NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Cron_Zakonczony] [bit] NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Cron_Poprawnie] [bit] NOT NULL," & vbCrLf
                    CreateTabela += "[JK_Cron_JSON] [nvarchar](max) NOT NULL)" & vbCrLf
                    ' This overwrites the configuration command's text. That is harmless because
                    ' every query method sets its own CommandText after UstalConnection_Local
                    ' returns.
                    Tabela_WykonajPolecenie_Konfiguracja_Command.CommandText = CreateTabela
                    Tabela_WykonajPolecenie_Konfiguracja_Command.ExecuteNonQuery()
                    Czy_Jest_JK_Session = True
                Catch ex As Exception

                End Try
            End If
            ' Reached only when no step in the chosen branch threw. A failed table script does not
            ' prevent this result.
            UstalConnection_Local = _Odp_OK
        Catch ex As Exception
            ' Any exception from building or opening a connection ends up here. The caller
            ' receives this text and returns its own failure value without touching the command
            ' fields.
            UstalConnection_Local = Return_Blad(ex.Message)
        End Try
    End Function

End Module

' A plain stand-in for the ERP's COM API, not the ERP: the shared machinery. A record maps its
' properties to columns of its table with <Kol("column")>; parts of a record (Adres, Okres, ...)
' map to the owner's columns under a prefix. Collections load records by the filter text the
' caller gives, make new ones and delete; the session's Save writes them with SqlClient.
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices

Namespace ErpStandIn

    ' The column of a record's property, or the prefix of a part's columns.
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class KolAttribute
        Inherits Attribute
        Public ReadOnly Nazwa As String
        Public Sub New(nazwa As String)
            Me.Nazwa = nazwa
        End Sub
    End Class

    ' One column value, as Recordset.Fields(name) gives it.
    Partial Public Class Pole
        Public Value As Object
    End Class

    ' Anything whose properties map to columns: a record, or a part of one.
    Public MustInherit Class Obiekt
        Private Shared ReadOnly mapy As New Dictionary(Of Type, List(Of KeyValuePair(Of PropertyInfo, String)))

        ' Properties with a Kol attribute; in parts also every settable property (column = prefix & name).
        Private Function Kolumny() As List(Of KeyValuePair(Of PropertyInfo, String))
            SyncLock mapy
                Dim l As List(Of KeyValuePair(Of PropertyInfo, String)) = Nothing
                If Not mapy.TryGetValue(Me.GetType(), l) Then
                    l = New List(Of KeyValuePair(Of PropertyInfo, String))
                    For Each p In Me.GetType().GetProperties()
                        If p.GetIndexParameters().Length > 0 Then Continue For
                        Dim k = p.GetCustomAttribute(Of KolAttribute)()
                        If k IsNot Nothing Then
                            l.Add(New KeyValuePair(Of PropertyInfo, String)(p, k.Nazwa))
                        ElseIf TypeOf Me Is Czesc AndAlso p.CanWrite Then
                            l.Add(New KeyValuePair(Of PropertyInfo, String)(p, p.Name))
                        End If
                    Next
                    mapy(Me.GetType()) = l
                End If
                Return l
            End SyncLock
        End Function

        ' Column -> value of everything set (a record as value is resolved by Rekord.Zapisz).
        Friend Overridable Sub Zbierz(prefiks As String, d As Dictionary(Of String, Object))
            For Each p In Kolumny()
                Dim v = p.Key.GetValue(Me)
                If TypeOf v Is Czesc Then
                    DirectCast(v, Czesc).Zbierz(prefiks & p.Value, d)
                ElseIf v IsNot Nothing Then
                    d(prefiks & p.Value) = v
                End If
            Next
        End Sub

        Friend Overridable Sub Wczytaj(prefiks As String, r As DataRow)
            For Each p In Kolumny()
                Dim k = prefiks & p.Value
                Dim v = p.Key.GetValue(Me)
                If TypeOf v Is Czesc Then
                    DirectCast(v, Czesc).Wczytaj(k, r)
                ElseIf p.Key.CanWrite AndAlso r.Table.Columns.Contains(k) AndAlso Not IsDBNull(r(k)) Then
                    p.Key.SetValue(Me, r(k))
                End If
            Next
        End Sub
    End Class

    ' A part of a record (address, period, ...): its columns are the owner's, under a prefix.
    Public MustInherit Class Czesc
        Inherits Obiekt
    End Class

    ' A record of a table. Tabela/IdKol come from the collection that made or loaded it.
    Public MustInherit Class Rekord
        Inherits Obiekt
        Friend Sesja As CDNBase.AdoSession
        Friend Tabela, IdKol, RodzicKol As String
        Friend Konfig As Boolean
        Friend Rodzic As Rekord
        Friend Wiersz As DataRow
        Private _ID As Integer
        Private ReadOnly kolekcjeDzieci As New Dictionary(Of String, Kolekcja)

        ' Kept after Save and after logout.
        Public ReadOnly Property ID As Integer
            Get
                Return _ID
            End Get
        End Property

        ' ADO-style read of the loaded row.
        Public Function Fields(nazwa As String) As Pole
            If nazwa.Equals(IdKol, StringComparison.OrdinalIgnoreCase) Then Return New Pole With {.Value = _ID}
            If Wiersz IsNot Nothing AndAlso Wiersz.Table.Columns.Contains(nazwa) Then Return New Pole With {.Value = Wiersz(nazwa)}
            If nazwa.Equals(RodzicKol, StringComparison.OrdinalIgnoreCase) AndAlso Rodzic IsNot Nothing Then Return New Pole With {.Value = Rodzic.ID}
            Return New Pole With {.Value = DBNull.Value}
        End Function

        ' Per-type rules before writing (e.g. a new account's number).
        Protected Overridable Sub PrzedZapisem(d As Dictionary(Of String, Object))
        End Sub

        ' Per-type rules after writing (e.g. rows of other tables that belong to the record).
        Protected Overridable Sub PoZapisie()
        End Sub

        ' The record's text key: its *_Symbol, *_Numer or *_Kod column, else its ID.
        Friend Function Klucz() As Object
            If Wiersz IsNot Nothing Then
                For Each koniec In {"_Symbol", "_Numer", "_Kod"}
                    For Each c As DataColumn In Wiersz.Table.Columns
                        If c.ColumnName.EndsWith(koniec, StringComparison.OrdinalIgnoreCase) Then Return Wiersz(c)
                    Next
                Next
            End If
            Return ID
        End Function

        Friend Sub Ustaw(w As DataRow)
            Wiersz = w
            _ID = CInt(w(IdKol))
            Wczytaj("", w)
        End Sub

        ' A collection of this record's children; new children get this record's ID in rodzicKol.
        Friend Function Dzieci(nazwa As String, rodzicKol As String, fabryka As Func(Of Kolekcja)) As Kolekcja
            Dim k As Kolekcja = Nothing
            If Not kolekcjeDzieci.TryGetValue(nazwa, k) Then
                k = fabryka()
                k.Sesja = Sesja
                k.Rodzic = Me
                k.RodzicKol = rodzicKol
                kolekcjeDzieci(nazwa) = k
            End If
            Return k
        End Function

        ' Another record, loaded through this record's session.
        Friend Function Znajdz(typ As Type, tabela As String, idKol As String, filtr As String) As Object
            Return New Kolekcja(typ, tabela, idKol) With {.Sesja = Sesja}.Item(filtr)
        End Function

        ' INSERT (new record, gets its ID) or UPDATE of the changed columns. Only columns the
        ' table has are written.
        Friend Sub Zapisz()
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Zbierz("", d)
            If Rodzic IsNot Nothing AndAlso RodzicKol IsNot Nothing Then d(RodzicKol) = Rodzic
            PrzedZapisem(d)
            Dim cs = If(Konfig, Sesja.Konfiguracja, Sesja.Firma)
            Dim kol = Sql.Kolumny(cs, Tabela)
            Using cn As New SqlConnection(cs), cmd = cn.CreateCommand()
                Dim nazwy As New List(Of String)
                For Each kv In d
                    If Not kol.Contains(kv.Key) OrElse kv.Key.Equals(IdKol, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim c = kol(kv.Key)
                    Dim v = kv.Value
                    ' A record stored in a column: its ID, or in a text column its symbol/number/code.
                    If TypeOf v Is Rekord Then v = If(c.DataType Is GetType(String), DirectCast(v, Rekord).Klucz(), DirectCast(v, Rekord).ID)
                    v = Sql.Wartosc(v, c.DataType)
                    If Wiersz IsNot Nothing AndAlso Sql.Tekst(v) = Sql.Tekst(Wiersz(c.ColumnName)) Then Continue For
                    cmd.Parameters.AddWithValue("@p" & nazwy.Count, v)
                    nazwy.Add(c.ColumnName)
                Next
                If Wiersz IsNot Nothing AndAlso nazwy.Count = 0 Then Return
                cn.Open()
                If Wiersz Is Nothing Then
                    cmd.CommandText = "INSERT INTO " & Tabela &
                        If(nazwy.Count = 0, " DEFAULT VALUES", " (" & String.Join(", ", nazwy) & ") VALUES (" &
                           String.Join(", ", nazwy.Select(Function(n, i) "@p" & i)) & ")") & "; SELECT @@IDENTITY"
                    _ID = CInt(cmd.ExecuteScalar())
                Else
                    cmd.CommandText = "UPDATE " & Tabela & " SET " & String.Join(", ", nazwy.Select(Function(n, i) n & " = @p" & i)) &
                        " WHERE " & IdKol & " = @id"
                    cmd.Parameters.AddWithValue("@id", _ID)
                    cmd.ExecuteNonQuery()
                End If
            End Using
            Wiersz = Sql.Wiersz(cs, Tabela, IdKol & " = " & _ID)
            PoZapisie()
        End Sub
    End Class

    ' A record of a table the code only looks up (banks, currencies, periods, ...).
    Partial Public Class Wpis
        Inherits Rekord
    End Class

    ' A collection of one table's records.
    Partial Public Class Kolekcja
        Implements CDNBase.IAdoCollection, CDNBase.ICollection, CDNBase.IClientCollection

        Friend Sesja As CDNBase.AdoSession
        Friend Typ As Type
        Friend Tabela, IdKol, RodzicKol As String
        Friend Konfig As Boolean
        Friend Rodzic As Rekord
        Private ReadOnly nowe As New List(Of Rekord)

        Friend Sub New(typ As Type, tabela As String, idKol As String, Optional konfig As Boolean = False)
            Me.Typ = typ
            Me.Tabela = tabela
            Me.IdKol = idKol
            Me.Konfig = konfig
        End Sub

        ' ProgID -> collection (the ERP's ProgIDs do not follow the type names).
        Private Shared ReadOnly klasy As New Dictionary(Of String, Func(Of Kolekcja))(StringComparer.OrdinalIgnoreCase) From {
            {"CDN.Operatorzy", Function() New CDNHeal.Operatorzy},
            {"CDN.BAZY", Function() New Kolekcja(GetType(CDNHeal.Baza), "CDN.Bazy", "Baz_BazID", True)},
            {"CDN.Kategorie", Function() New CDNHeal.Kategorie},
            {"CDN.Kontrahenci", Function() New CDNHeal.Kontrahenci},
            {"CDN.DefinicjeDokumentow", Function() New Kolekcja(GetType(CDNHeal.DefinicjaDokumentu), "CDN.DokDefinicje", "DDf_DDfID")},
            {"CDN.Pracownicy", Function() New CDNPrac.Pracownicy},
            {"CDNPrac.Dzialy", Function() New Kolekcja(GetType(Wpis), "CDN.Dzialy", "DZL_DzlId")},
            {"CDN.TytUmowyColl", Function() New CDNSlow.TytUmowyColl},
            {"CDN.TyUb4Coll", Function() New Kolekcja(GetType(Wpis), "CDN.TytUbezp", "TYU_TyuId")},
            {"CDNPlCfg.TypySkladnikow", Function() New Kolekcja(GetType(Wpis), "CDN.TypWyplata", "TWP_TwpId")},
            {"CDNKalend.TypyNieobecnosci", Function() New Kolekcja(GetType(Wpis), "CDN.TypNieobec", "TNB_TnbId")},
            {"CDNKalend.LimityNieobecnosci", Function() New Kolekcja(GetType(OP_KALBLib.LimitNieobecnosci), "CDN.LimitNieobec", "LNB_LnbId")},
            {"CDN.Nieobecnosci", Function() New OP_KALBLib.NieobecnosciServ},
            {"CDNWyplaty.ListyPlac", Function() New CDNWypb.ListyPlac},
            {"CDN.SrodkiTrwale", Function() New CDNSrtb.SrodkiTrwale},
            {"CDN.Samochody", Function() New CDNSrtb.Samochody},
            {"CDN.DokumentyHaMag", Function() New CDNHlmn.DokumentyHaMag},
            {"CDN.RejestryVat", Function() New CDNRVAT.RejestryVAT},
            {"CDN.EwidencjeDodatkowe", Function() New CDNRVAT.EwidencjeDodatkowe},
            {"CDN.ZapisyKPR", Function() New CDNKPRR.ZapisyKPR},
            {"CDN.DEKRETY", Function() New CDNKH.Dekrety},
            {"CDN.Konta", Function() New CDNKH.Konta},
            {"CDN.Okresy", Function() New Kolekcja(GetType(Wpis), "CDN.OkresyObrach", "OOb_OObID")},
            {"CDN.ZestawieniaKH", Function() New Kolekcja(GetType(ZestawienieKH), "CDN.ZestKsiegNag", "ZKN_ZKNId")},
            {"CDNDeklaracje.Deklaracje", Function() New CDNDeklaracje.Deklaracje},
            {"CDN.FormyPlatnosci", Function() New OP_KASBOLib.FormyPlatnosci},
            {"CDN.Rachunki", Function() New OP_KASBOLib.Rachunki},
            {"CDN.RaportyKB", Function() New OP_KASBOLib.RaportyKB},
            {"CDN.ZapisyKB", Function() New OP_KASBOLib.ZapisyKB},
            {"CDN.Banki", Function() New Kolekcja(GetType(Wpis), "CDN.BnkNazwy", "BNa_BNaID")},
            {"CDN.Waluty", Function() New Kolekcja(GetType(Wpis), "CDN.Waluty", "WNa_WNaID")},
            {"CDN.KartyKredytowe", Function() New Kolekcja(GetType(Wpis), "CDN.KartyKredytowe", "KKr_KKrID")}
        }

        ' The tables of a record's lines and their column that holds the record's ID.
        Private Shared ReadOnly czesci As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
            {"CDN.VatNag", {"CDN.VatTab WHERE VaT_VaNID", "CDN.KwotyDodatkowe WHERE Kdd_VaNID"}},
            {"CDN.EwidDodNag", {"CDN.KwotyDodatkowe WHERE Kdd_EDNID"}},
            {"CDN.DekretyNag", {"CDN.DekretyElem WHERE DeE_DeNId"}},
            {"CDN.DeklNag", {"CDN.DeklElem WHERE DkE_DkNID", "CDN.DeklWydr WHERE DkW_DkNID"}},
            {"CDN.TraNag", {"CDN.TraElem WHERE TrE_TrNID"}},
            {"CDN.Pracidx", {"CDN.PracEtaty WHERE PRE_PraId"}}
        }

        Friend Shared Function Utworz(progId As String, sesja As CDNBase.AdoSession) As Kolekcja
            Dim f As Func(Of Kolekcja) = Nothing
            If Not klasy.TryGetValue(If(progId, "").Trim(), f) Then Throw New Exception("Nieznany obiekt: " & progId)
            Dim k = f()
            k.Sesja = sesja
            Return k
        End Function

        ' The filter text as the table's WHERE clause, within its owner's rows for a record's own collection (a
        ' collection may translate column names).
        Protected Overridable Function Filtr(f As String) As String
            If Rodzic Is Nothing Then Return f
            Return "(" & f & ") AND " & RodzicKol & " = " & Rodzic.ID
        End Function

        Private Function Nowy() As Rekord
            Dim r = DirectCast(Activator.CreateInstance(Typ), Rekord)
            r.Sesja = Sesja
            r.Tabela = Tabela
            r.IdKol = IdKol
            r.Konfig = Konfig
            r.Rodzic = Rodzic
            r.RodzicKol = RodzicKol
            Sesja.Zmiany.Add(r)
            Return r
        End Function

        ' The record whose row fits the filter; an error when none does.
        Default Public ReadOnly Property Item(filtr As String) As Object Implements CDNBase.IAdoCollection.Item
            Get
                Dim w = Sql.Wiersz(If(Konfig, Sesja.Konfiguracja, Sesja.Firma), Tabela, Me.Filtr(filtr))
                If w Is Nothing Then Throw New Exception("Nie znaleziono obiektu (" & Tabela & "): " & filtr)
                Dim r = Nowy()
                r.Ustaw(w)
                Return r
            End Get
        End Property

        Public Function AddNew() As Object Implements CDNBase.ICollection.AddNew
            Dim r = Nowy()
            nowe.Add(r)
            Return r
        End Function

        ' A filter deletes the fitting rows at Save; a number removes that new, unsaved record.
        Public Sub Delete(filtr As Object) Implements CDNBase.IClientCollection.Delete
            If TypeOf filtr Is String Then
                Dim cs = If(Konfig, Sesja.Konfiguracja, Sesja.Firma)
                Dim sqlText = "DELETE FROM " & Tabela & " WHERE " & Me.Filtr(CStr(filtr))
                ' A record's lines go with it.
                Dim linie As String() = Nothing
                If czesci.TryGetValue(Tabela, linie) Then
                    For Each l In linie
                        sqlText = "DELETE FROM " & l & " IN (SELECT " & IdKol & " FROM " & Tabela & " WHERE " & Me.Filtr(CStr(filtr)) & "); " & sqlText
                    Next
                End If
                Sesja.Zmiany.Add(New Action(Sub() Sql.Wykonaj(cs, sqlText)))
            ElseIf CInt(filtr) >= 0 AndAlso CInt(filtr) < nowe.Count Then
                Sesja.Zmiany.Remove(nowe(CInt(filtr)))
                nowe.RemoveAt(CInt(filtr))
            End If
        End Sub
    End Class

    ' SqlClient access to the SQL server the host's configuration names.
    Public NotInheritable Class Sql
        Private Shared ReadOnly schematy As New Dictionary(Of String, DataColumnCollection)

        ' Connection string for a catalog; Nothing = the configuration catalog.
        Friend Shared Function Polaczenie(katalog As String) As String
            Dim a = ConfigurationManager.AppSettings
            Return "Data Source=" & a("ERP.Serwer") & ";Initial Catalog=" & If(katalog, a("ERP.Konfiguracja")) &
                ";User ID=" & a("ERP.Uzytkownik") & ";Password=" & a("ERP.Haslo") &
                ";Integrated Security=False"
        End Function

        Friend Shared Function Tabela(cs As String, sqlText As String) As DataTable
            Dim t As New DataTable
            Using da As New SqlDataAdapter(sqlText, cs)
                da.Fill(t)
            End Using
            Return t
        End Function

        Friend Shared Function Wiersz(cs As String, tabelaNazwa As String, filtr As String) As DataRow
            Dim t = Tabela(cs, "SELECT * FROM " & tabelaNazwa & " WHERE " & filtr)
            Return If(t.Rows.Count = 0, Nothing, t.Rows(0))
        End Function

        Friend Shared Sub Wykonaj(cs As String, sqlText As String)
            Using cn As New SqlConnection(cs), cmd As New SqlCommand(sqlText, cn)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' The table's columns, read once (the schema of the SQL server decides what is written).
        Friend Shared Function Kolumny(cs As String, tabelaNazwa As String) As DataColumnCollection
            Dim klucz = cs & "|" & tabelaNazwa.ToUpperInvariant()
            SyncLock schematy
                Dim c As DataColumnCollection = Nothing
                If Not schematy.TryGetValue(klucz, c) Then
                    c = Tabela(cs, "SELECT * FROM " & tabelaNazwa & " WHERE 1 = 0").Columns
                    schematy(klucz) = c
                End If
                Return c
            End SyncLock
        End Function

        ' A property value converted to the column's type ("" into a non-text column is NULL).
        Friend Shared Function Wartosc(v As Object, t As Type) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If TypeOf v Is Boolean Then v = If(CBool(v), 1, 0)
            If TypeOf v Is String AndAlso t IsNot GetType(String) AndAlso CStr(v).Trim() = "" Then Return DBNull.Value
            If t Is GetType(Object) OrElse t Is v.GetType() Then Return v
            Try
                Return Conversions.ChangeType(v, t)
            Catch
                Return v
            End Try
        End Function

        Friend Shared Function Tekst(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function
    End Class

    ' ---- Parts of records (columns = prefix given by the owner & property name) ----

    Partial Public Class Adres
        Inherits Czesc
        Public Property Kraj As Object
        Public Property Wojewodztwo As Object
        Public Property Powiat As Object
        Public Property Gmina As Object
        Public Property Ulica As Object
        Public Property NrDomu As Object
        Public Property NrLokalu As Object
        Public Property Miasto As Object
        Public Property KodPocztowy As Object
        Public Property Poczta As Object
        <Kol("Adres2")> Public Property Dodatkowe As Object
    End Class

    Partial Public Class NumerNIP
        Inherits Czesc
        Public Property NipE As Object
        Public Property NIPKraj As Object
    End Class

    Partial Public Class Okres
        Inherits Czesc
        Private ReadOnly wlasciciel As Rekord
        Public Sub New(wlasciciel As Rekord)
            Me.wlasciciel = wlasciciel
        End Sub
        Public Property Od As Object
        Public Property [Do] As Object
        ' ADO-style access to the owner's row: Recordset.Fields(column).Value.
        Public ReadOnly Property Recordset As Object
            Get
                Return wlasciciel
            End Get
        End Property
    End Class

    Partial Public Class Skladnik
        Inherits Czesc
        <Kol("TwpId")> Public Property TypSkladnika As Object
    End Class

    Partial Public Class StawkaObj
        Inherits Czesc
        Public Property Zrodlowa As Object
    End Class

    Partial Public Class KategoriaOpis
        Inherits Czesc
        <Kol("")> Public Property Opis As Object
    End Class

    Partial Public Class Ubezp
        Inherits Czesc
        Public Property ZusOd As Object
        Public Property EmerOd As Object
        Public Property EmerDo As Object
        Public Property RentOd As Object
        Public Property RentDo As Object
        Public Property ChorOd As Object
        Public Property ChorDo As Object
        Public Property WypadDo As Object
        Public Property ZdrowOd As Object
        Public Property ZdrowDobrOd As Object
        Public Property ZdrowDo As Object
        Public Property JestEmerytal As Object
        Public Property JestRentowe As Object
        Public Property JestChorobowe As Object
        Public Property JestWypad As Object
        Public Property EmerKod As Object
        Public Property RentKod As Object
        Public Property ChorKod As Object
        Public Property WypadKod As Object
        Public Property ZdrowKod As Object
        Public Property JestDobrEmerytal As Object
        Public Property JestDobrRentowe As Object
        Public Property JestDobrChorobowe As Object
        Public Property JestDobrZdrow As Object
        Public Property OgraniczSklZdrow As Object
        Public Property NaliczajFundusze As Object
        Public Property ZdrowKwotaPierwSkl As Object
        <Kol("TyuId")> Public Property TyUb4 As Object
    End Class

    ' The subject of a document: the record set on it (its ID goes to idKol) and the
    ' document's own copy of the address (columns prefix & adresPrefiks & Kraj, ...).
    Partial Public Class Podmiot
        Inherits Czesc
        Private ReadOnly idKol, adresPrefiks As String
        Private rekord As Object
        Public ReadOnly Property Adres As New Adres

        Public Sub New(idKol As String, adresPrefiks As String)
            Me.idKol = idKol
            Me.adresPrefiks = adresPrefiks
        End Sub

        ' Setting a contractor copies its address into the document.
        Friend Sub Ustaw(v As Object)
            rekord = v
            If TypeOf v Is CDNHeal.Kontrahent Then
                For Each p In GetType(Adres).GetProperties()
                    p.SetValue(Adres, p.GetValue(DirectCast(v, CDNHeal.Kontrahent).Adres))
                Next
            End If
        End Sub

        Friend Overrides Sub Zbierz(prefiks As String, d As Dictionary(Of String, Object))
            If TypeOf rekord Is Rekord Then d(prefiks & idKol) = DirectCast(rekord, Rekord).ID
            Adres.Zbierz(prefiks & adresPrefiks, d)
        End Sub

        Friend Overrides Sub Wczytaj(prefiks As String, r As DataRow)
            Adres.Wczytaj(prefiks & adresPrefiks, r)
        End Sub
    End Class

End Namespace

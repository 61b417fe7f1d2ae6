Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System
Imports System.Text.Encoding
Imports System.Web
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Json
Imports System.Reflection.Assembly
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common
Imports ADODB
Imports System.Net.Json
Imports System.Math


Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService

#Region " JK_pobierz_liste_deklaracji_PIT8_pagination "
    ''' <summary>
    ''' Lists rows of CDN.DeklNag with a fixed column list, limited to two fixed type codes. It
    ''' validates the paging values and then passes everything to Pobierz_Liste, which produces the
    ''' JSON envelope described in the attribute. _Warunek must not be Nothing, because .Trim() is
    ''' called on it directly.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_deklaracji_PIT8_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String

        ' VB IsNumeric accepts decimal strings such as "2.7", which the later CType rounds to 3,
        ' so a fractional page value still gets through. And evaluates both checks, so each value
        ' is tested even when the first one already fails.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' DkN_RokMiesiac holds year times 100 plus month, so %100 gives the month and /100 the
            ' year; for example, 9911 gives month 11 and year 99. Type codes 15 to 20 show
            ' 'Roczna' in place of a lower-cased month name. Korekta is empty when DkN_Numer is 0.
            ' Status shows 'obliczona' when DkN_Zablokowana is 0 and 'zamknięta' for any other
            ' value.
            Dim _SQL_Select As String = " DkN_DkNId, case when DkN_TypDeklar IN(15,16,17,18,19,20) then 'Roczna' else lower(CDN.MiesiacSlownie(DkN_RokMiesiac%100)) end AS [Miesiac], DkN_RokMiesiac%100 AS [MiesiacFlt], DkN_RokMiesiac/100 AS [Rok], DkN_Wersja, CASE DkN_Numer WHEN 0 THEN '' ELSE CAST(DkN_Numer AS VARCHAR(3)) END AS [Korekta], DKN_Numer, DKN_TS_Zal, DKN_Kwota, CASE DkN_Zablokowana WHEN 0 THEN 'obliczona' ELSE 'zamknięta' END AS [Status], CDN.StatusEDeklaracji(DkN_DkNID) AS [StatusEDeklaracji], DKN_EDekl_Datawyslania, DkN_EDekl_Status, DkN_Zablokowana, DkN_Finalna, DkN_DekID, DkN_PreDekId, DkN_TypDeklar, DkN_RokMiesiac "
            Dim _SQL_From As String = " CDN.DeklNag"

            ' Base filter that every query from this method keeps. Any caller condition is
            ' appended to it and never replaces it.
            Dim _SQL_Where As String = " (DKN_TypDeklar = 6 or DKN_TypDeklar = 19) "

            ' The caller condition is wrapped in parentheses, so an OR inside it cannot get around
            ' the type-code filter. For example, " DkN_Kwota>0 " becomes "(DKN_TypDeklar = 6 or
            ' DKN_TypDeklar = 19)  and (DkN_Kwota>0)". A blank or whitespace-only _Warunek leaves
            ' the base filter alone.
            Return Pobierz_Liste("JK_pobierz_liste_deklaracji_PIT8_pagination", _KEY, Me, "Deklaracje_PIT8", "Deklaracja_PIT8", False, _SQL_From, _SQL_Select, _SQL_Where & IIf(_Warunek.Trim() <> "", " and (" & _Warunek.Trim() & ")", ""), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            ' The message repeats the raw values exactly as received, so the caller can see which
            ' one failed the numeric check.
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_liste_kwot_deklaracji_per_wlasciciel_pagination "
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_kwot_deklaracji_per_wlasciciel_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String

        ' Same paging guard as the declaration list; the strings are converted to Integer only
        ' after both pass IsNumeric.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' No base filter here, unlike the declaration list: the caller's columns and condition
            ' go to CDN.PracPitMies unchanged.
            Dim _SQL_From As String = " CDN.PracPitMies "

            ' The trimmed _Warunek is the whole WHERE clause, so an empty string leaves the rows
            ' unfiltered at this level.
            Return Pobierz_Liste("JK_pobierz_liste_kwot_deklaracji_per_wlasciciel_pagination", _KEY, Me, "Kwoty_Deklaracji", "Kwota_Deklaracji", False, _SQL_From, _Kolumny, _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_liste_dodatkow_per_pracownik_pagination "
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dodatkow_per_pracownik_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String

        ' Same paging guard as the other paginated lists, converting only after both checks pass.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Both joins are INNER, so an addition appears only when it has a DodatkiHist row and
            ' its DOD_PraId matches a Pracidx row. An addition with several history rows is
            ' returned once for each of them. Caller columns and conditions can therefore refer to
            ' columns of all three tables.
            Dim _SQL_From As String = "  CDN.Dodatki INNER JOIN CDN.DodatkiHist ON CDN.Dodatki.DOD_DodId = CDN.DodatkiHist.DOH_DodId INNER JOIN CDN.Pracidx ON CDN.Dodatki.DOD_PraId = CDN.Pracidx.PRI_PraId "

            ' The caller chooses the columns, so each name must exist in one of the three joined
            ' tables and must not be ambiguous between them.
            Return Pobierz_Liste("JK_pobierz_liste_dodatkow_per_pracownik_pagination", _KEY, Me, "Dodatki_Pracownika", "Dodatek_Pracownika", False, _SQL_From, _Kolumny, _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_Last_DkN_DkNID "
    ''' <summary>
    ''' Returns the largest DkN_DkNID among the CDN.DeklNag rows that match the caller's condition.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_Last_DkN_DkNID(_Warunek As String, _KEY As String) As String

        ' The column name doubles as both the list name and the item name passed to Pobierz_Liste.
        Dim _Kolumna = "DkN_DkNID"
        Dim _SQL_From As String = "CDN.DeklNag"

        ' "top (1)" in the select text combined with a DkN_DkNID DESC sort keeps only the highest
        ' ID. The sort order is fixed here, so the caller cannot change which row is taken. Zeros
        ' go straight into the start and count arguments, so there are no paging values to
        ' validate.
        Return Pobierz_Liste("JK_pobierz_Last_DkN_DkNID", _KEY, Me, _Kolumna, _Kolumna, False, _SQL_From, "   top (1)  DkN_DkNID", _Warunek.Trim(), "DkN_DkNID DESC", 0, 0)
    End Function
#End Region

#Region " JK_pobierz_liste_srodkow_trwalych_pagination "
    ''' <summary>
    ''' Fixed-asset list that can expand three column tokens (_Ilosc_Dokumentow, _KwotaUm, _KwotaAm)
    ''' into per-asset correlated subqueries over CDN.TrwaleHist. _Warunek filters the assets, while
    ''' _Warunek2 filters only the history rows those subqueries count or sum.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Warunek2 As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_srodkow_trwalych_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String, _Warunek2 As String) As String

        ' An optional parameter left out arrives as Nothing and counts as empty.
        _Kolumny = Trim(_Kolumny) : _Warunek = Trim(_Warunek) : _Warunek2 = Trim(_Warunek2)
        ' The log line is written before validation, so requests with bad paging values are logged
        ' too. Backslash-escaped quotes in the text arguments are turned back into plain quotes
        ' for readability; the values sent to the query are not changed.
        _writeFileLOG("JK_pobierz_liste_srodkow_trwalych_pagination (_Kolumny = " & _Kolumny & " ;  _Warunek = " & _Warunek.Replace("\'", "'").Replace("\""", """") & "  ;  _Warunek2 = " & _Warunek2.Replace("\'", "'").Replace("\""", """") & " ; _Sortowanie = " & _Sortowanie.Replace("\'", "'").Replace("\""", """") & " ; _Od = " & _Od & " ; _Ile = " & _Ile & ")", Me)
        ' Same paging guard as the other lists, applied after the tokens are trimmed and logged.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then

            ' Plain, case-sensitive substring replacement. For example, "SrT_NrInwent,
            ' _Ilosc_Dokumentow" becomes "SrT_NrInwent, (SELECT COUNT(...) ... ) as
            ' _Ilosc_Dokumentow". The alias keeps the result column under the token's name, and
            ' SrT_SrTID ties the subquery to the current asset row. COUNT already gives 0 for an
            ' asset with no matching history.
            _Kolumny = _Kolumny.Replace("_Ilosc_Dokumentow", "(SELECT COUNT(tbl_Ilosc_Dokumentow.SrH_SrHID) AS _Ilosc_Dokumentow FROM CDN.TrwaleHist as tbl_Ilosc_Dokumentow " & " WHERE " & " ((tbl_Ilosc_Dokumentow.SrH_TypDokumentu = 3) AND (tbl_Ilosc_Dokumentow.SrH_SrTID = SrT_SrTID)) " & IIf(_Warunek2.Trim() <> "", " and ( " & _Warunek2 & " )", "") & " ) as _Ilosc_Dokumentow")
            ' isnull(SUM(...),0) makes an asset with no matching type-3 history rows report 0
            ' rather than NULL. The replacements run in sequence over text that has already been
            ' expanded, so text inserted by one step must not contain a later token; this text
            ' contains "_KwotaUm" but not "_KwotaAm".
            _Kolumny = _Kolumny.Replace("_KwotaUm", "(SELECT isnull(SUM(tbl_KwotaUm.SrH_KwotaUm),0) AS _KwotaUm FROM CDN.TrwaleHist as tbl_KwotaUm" & " WHERE " & " ((tbl_KwotaUm.SrH_TypDokumentu = 3) AND (tbl_KwotaUm.SrH_SrTID = SrT_SrTID)) " & IIf(_Warunek2.Trim() <> "", " and ( " & _Warunek2 & " )", "") & " ) as _KwotaUm")
            ' Same pattern as _KwotaUm, summing SrH_KwotaAm. It runs last, so its inserted text is
            ' not scanned again.
            _Kolumny = _Kolumny.Replace("_KwotaAm", "(SELECT isnull(SUM(tbl_KwotaAm.SrH_KwotaAm),0) AS _KwotaAm FROM CDN.TrwaleHist as tbl_KwotaAm" & " WHERE " & " ((tbl_KwotaAm.SrH_TypDokumentu = 3) AND (tbl_KwotaAm.SrH_SrTID = SrT_SrTID)) " & IIf(_Warunek2.Trim() <> "", " and ( " & _Warunek2 & " )", "") & " ) as _KwotaAm")
            ' In the sort text the subquery is inserted without an "as" alias, so ORDER BY gets an
            ' expression, not a column definition. _Warunek2 is applied here too, so the sort uses
            ' the same filtered values the columns show.
            _Sortowanie = _Sortowanie.Replace("_Ilosc_Dokumentow", "(SELECT COUNT(tbl_Ilosc_Dokumentow.SrH_SrHID) AS _Ilosc_Dokumentow FROM CDN.TrwaleHist as tbl_Ilosc_Dokumentow" & " WHERE " & " ((tbl_Ilosc_Dokumentow.SrH_TypDokumentu = 3) AND (tbl_Ilosc_Dokumentow.SrH_SrTID = SrT_SrTID)) " & IIf(_Warunek2.Trim() <> "", " and ( " & _Warunek2 & " )", "") & " ) ")
            ' Same expansion as the _KwotaUm column, without an alias, keeping the sort consistent
            ' with the displayed sum.
            _Sortowanie = _Sortowanie.Replace("_KwotaUm", "(SELECT isnull(SUM(tbl_KwotaUm.SrH_KwotaUm),0) AS _KwotaUm FROM CDN.TrwaleHist as tbl_KwotaUm " & " WHERE " & " ((tbl_KwotaUm.SrH_TypDokumentu = 3) AND (tbl_KwotaUm.SrH_SrTID = SrT_SrTID)) " & IIf(_Warunek2.Trim() <> "", " and ( " & _Warunek2 & " )", "") & " ) ")
            ' Same expansion as the _KwotaAm column, without an alias.
            _Sortowanie = _Sortowanie.Replace("_KwotaAm", "(SELECT isnull(SUM(tbl_KwotaAm.SrH_KwotaAm),0) AS _KwotaAm FROM CDN.TrwaleHist as tbl_KwotaAm " & " WHERE " & " ((tbl_KwotaAm.SrH_TypDokumentu = 3) AND (tbl_KwotaAm.SrH_SrTID = SrT_SrTID)) " & IIf(_Warunek2.Trim() <> "", " and ( " & _Warunek2 & " )", "") & " ) ")

            ' The expanded column and sort texts go to Pobierz_Liste together with the asset-level
            ' _Warunek, which is not wrapped in any base filter.
            Return Pobierz_Liste("JK_pobierz_liste_srodkow_trwalych_pagination", _KEY, Me, "Srodki_Trwale", "Srodek_Trwaly", False, "cdn.Trwale", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            ' A blank value becomes the word "empty", so the error text shows something visible
            ' instead of an empty gap.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            ' The message carries the values after the "empty" substitution, not the raw blank
            ' input.
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If

    End Function
#End Region

#Region " JK_pobierz_liste_srodkow_trwalych "
    ''' <summary>
    ''' Non-paginated form of the fixed-asset list, with the same table and list names and zeros for
    ''' start and count.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_srodkow_trwalych(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        ' No token expansion happens here, so _Ilosc_Dokumentow, _KwotaUm and _KwotaAm reach the
        ' query as written and must be real column names if used.
        Return Pobierz_Liste("JK_pobierz_liste_srodkow_trwalych", _KEY, Me, "Srodki_Trwale", "Srodek_Trwaly", False, "cdn.Trwale", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)
    End Function
#End Region

#Region " JK_pobierz_liste_dokumentow_srodka_trwalego_pagination "
    ''' <summary>
    ''' Lists history documents from cdn.TrwaleHist; the caller supplies the condition that picks an
    ''' asset.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dokumentow_srodka_trwalego_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        ' Same paging guard as the other lists; conversion to Integer runs only when both values
        ' are numeric.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            Return Pobierz_Liste("JK_pobierz_liste_dokumentow_srodka_trwalego_pagination", _KEY, Me, "Srodek_Trwaly_Dokumenty", "Srodek_Trwaly_Dokument", False, "cdn.TrwaleHist", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            ' As in the fixed-asset list, blank paging values are shown as "empty" in the error
            ' message.
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_liste_dokumentow_srodka_trwalego "
    ''' <summary>
    ''' Non-paginated form of the history document list, passing zeros for start and count.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dokumentow_srodka_trwalego(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        Return Pobierz_Liste("JK_pobierz_liste_dokumentow_srodka_trwalego", _KEY, Me, "Srodek_Trwaly_Dokumenty", "Srodek_Trwaly_Dokument", False, "cdn.TrwaleHist", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)
    End Function
#End Region

#Region " JK_pobierz_liste_wyposazenia_pagination "
    ''' <summary>
    ''' Equipment list from cdn.Wyposazenie. Columns, condition and sort come only from the caller.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_wyposazenia_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' There is no base filter, so an empty _Warunek leaves the rows unfiltered at this
            ' level.
            Return Pobierz_Liste("JK_pobierz_liste_wyposazenia_pagination", _KEY, Me, "Wyposazenie", "Wyposazenie_Przedmiot", False, "cdn.Wyposazenie", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_liste_wyposazenia "
    ''' <summary>
    ''' Non-paginated form of the equipment list, with the same names and zeros for start and count.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_wyposazenia(_Kolumny As String, _Warunek As String, _Sortowanie As String, _KEY As String) As String
        Return Pobierz_Liste("JK_pobierz_liste_wyposazenia", _KEY, Me, "Wyposazenie", "Wyposazenie_Przedmiot", False, "cdn.Wyposazenie", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)
    End Function
#End Region

#Region " JK_pobierz_liste_kst_pagination "
    ''' <summary>
    ''' Lists cdn.KRST rows under the names Grupy_KŚT and Grupa_KŚT.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_kst_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' This is the only call in this file that passes True as the sixth argument to
            ' Pobierz_Liste; every other call passes False.
            Return Pobierz_Liste("JK_pobierz_liste_kst_pagination", _KEY, Me, "Grupy_KŚT", "Grupa_KŚT", True, "cdn.KRST", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))

        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_liste_miejsc_uzytkowania_ST_pagination "
    ''' <summary>
    ''' Lists cdn.TrwaleMiejscaUzytkowania rows with caller-defined columns, condition and sort.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_miejsc_uzytkowania_ST_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' The list and item names here are joined words without underscores, unlike the other
            ' lists, so clients must use them exactly as written.
            Return Pobierz_Liste("JK_pobierz_liste_miejsc_uzytkowania_ST_pagination", _KEY, Me, "TrwaleMiejscaUzytkowania", "TrwaleMiejsceUzytkowania", False, "cdn.TrwaleMiejscaUzytkowania", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_liste_grup_ST_pagination "
    ''' <summary>
    ''' Lists cdn.Grupy rows using the same paging pattern as the other lists.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_grup_ST_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' The table, condition and sort go through unchanged; only whitespace is trimmed.
            Return Pobierz_Liste("JK_pobierz_liste_grup_ST_pagination", _KEY, Me, "Grupy_ST", "Grupa_ST", False, "cdn.Grupy", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region " JK_pobierz_liste_srodkow_transportu_pagination "
    ''' <summary>
    ''' Lists cdn.AutoEwid rows using the same paging pattern as the other lists.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_srodkow_transportu_pagination(_Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, _KEY As String) As String
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' Paging values are converted with CType only after both have passed IsNumeric.
            Return Pobierz_Liste("JK_pobierz_liste_srodkow_transportu_pagination", _KEY, Me, "Srodki_Transportu", "Srodek_Transportu", False, "cdn.AutoEwid", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CType(_Od, Integer), CType(_Ile, Integer))
        Else
            If _Od.Trim = "" Then _Od = "empty"
            If _Ile.Trim = "" Then _Ile = "empty"
            ' Same error format as every other paginated list in this class.
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region


End Class

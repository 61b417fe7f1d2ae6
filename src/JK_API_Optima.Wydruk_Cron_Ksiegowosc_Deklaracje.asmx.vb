Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.Services.Description
Imports System.Xml.Serialization
Imports System.Web.HttpServerUtility
Imports System.Data.SqlClient

Partial Class JK_API_Optima
    Inherits System.Web.Services.WebService

#Region "CDN_SKNEwidencje: Deklaracje"

#Region "Wydruk_Spis"
    ''' <summary>
    ''' Lists the print definitions for the caller's page of rows. It joins each print to its print
    ''' sets and their attachments, keeps only rows with Wdr_Rodzaj=1, and orders them by
    ''' attachment, set name and print name. _Wydruk_TYP is 0 when the set is standard and 1
    ''' otherwise.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Wydruk_Spis(ByVal _Warunek As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        ' Both paging values must pass IsNumeric before CInt converts them. Any non-numeric text
        ' goes to the error branch, so the query is never built.
        If IsNumeric(_Od) And IsNumeric(_Ile) Then
            ' A non-blank caller condition is trimmed, wrapped in parentheses and joined with
            ' "and". For example, a condition of Wdr_ID=5 gives the filter "Wdr_Rodzaj=1 and
            ' (Wdr_ID=5)". A blank condition leaves only "Wdr_Rodzaj=1". The parentheses keep an
            ' OR inside the caller's condition from escaping the fixed Wdr_Rodzaj test.
            Return Pobierz_Liste("JK_Wydruk_Spis", _KEY, Me, "Wydruki_Spis", "Wydruk", True, "CDN.Wydruki INNER JOIN CDN.WdrPodlaczeniaWydrukow ON CDN.Wydruki.Wdr_ID = CDN.WdrPodlaczeniaWydrukow.WdPW_WdrID AND  CDN.Wydruki.Wdr_Standardowy = CDN.WdrPodlaczeniaWydrukow.WdPW_Standardowy INNER JOIN CDN.WdrZestawy ON CDN.WdrPodlaczeniaWydrukow.WdPW_WdZID = CDN.WdrZestawy.WdZ_ID AND  CDN.WdrPodlaczeniaWydrukow.WdPW_Standardowy = CDN.WdrZestawy.WdZ_Standardowy INNER JOIN CDN.WdrPodlaczeniaZestawow ON CDN.WdrZestawy.WdZ_ID = CDN.WdrPodlaczeniaZestawow.WdPZ_WdZID", "CDN.WdrZestawy.WdZ_Nazwa AS Nazwa_Zestawu, CDN.Wydruki.Wdr_Nazwa AS Nazwa_Wydruku, CASE WHEN WdZ_Standardowy = 1 THEN 0 ELSE 1 END AS _Wydruk_TYP, CDN.Wydruki.Wdr_ID AS _Wydruk_ID", "Wdr_Rodzaj=1" & IIf(_Warunek.Trim() <> "", " and (" & _Warunek.Trim() & ")", ""), "CDN.WdrPodlaczeniaZestawow.WdPZ_ProcID, CDN.WdrPodlaczeniaZestawow.WdPZ_KontID, CDN.WdrPodlaczeniaZestawow.WdPZ_Lp, Nazwa_Zestawu,  Nazwa_Wydruku", CInt(_Od), CInt(_Ile))
        Else
            ' A blank value is replaced with the word "empty" only for the error text below, so
            ' the message never shows an empty "_Od:=".
            If _Od.Trim() = "" Then _Od = "empty"
            If _Ile.Trim() = "" Then _Ile = "empty"
            ' One message covers both values, because the caller cannot tell from the branch which
            ' value failed.
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region "CODSync"
    ''' <summary>
    ''' Reads the result, the finished flag and the success flag of a queued job. A row is found
    ''' only if the job ID and the key of the session the job belongs to both match. A client
    ''' therefore needs both values that the queuing call handed out.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Cron_ID As String (par.wymagany), _Cron_KEY As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Sprawdz_Cron(ByVal _Cron_ID As String, _Cron_KEY As String, ByVal _KEY As String) As String
        ' _Czy_Integer gives _Odp_OK for a whole number and otherwise an error response. The error
        ' response is returned unchanged by the Else branch.
        _Last_Error = _Czy_Integer("JK_Sprawdz_Cron", _Cron_ID, Me)
        If _Last_Error = _Odp_OK Then
            ' Both keys are written to the log as *** so they never reach the log file, while the
            ' job ID stays visible for tracing.
            _writeFileLOG("JK_Sprawdz_Cron  _Cron_ID:=" & _Cron_ID & " _Cron_KEY:=***" & " _KEY:=***", Me)
            Try
                ' The job ID is placed in the SQL text directly because it has already passed the
                ' integer check. The session key is quoted with each single quote doubled, so a
                ' key such as ab'c becomes 'ab''c'.
                Return Pobierz_Liste("JK_Sprawdz_Cron", _KEY, Me, "Stany_Cron_ów", "Stan_Cron_a", True, "JK_Cron INNER JOIN JK_Session ON JK_Cron.JK_Cron_SessionID = JK_Session.JK_Session_ID", "JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie", "JK_Cron_ID = " & _Cron_ID & " and JK_Session_KEY ='" & Replace(_Cron_KEY, "'", "''") & "'", "", 0, 0)
            Catch ex As Exception
                ' Any exception thrown while building or running the query becomes a failure
                ' response, with its message after a fixed prefix.
                Return Return_Blad("BŁĄD sprawdzenia Cron-a! " & ex.Message)
            End Try
        Else
            Return _Last_Error
        End If
    End Function
#End Region

#Region "Duze_Obiekty"

#End Region


#Region "Deklaracje"
    ''' <summary>
    ''' Passes the header, items, extra amounts and payments, each a JSON text, through to
    ''' GenerujDokumenty.dodaj_zapis_VAT, and returns its response as the web method's result.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany),  _JSON_KwotyDod As String (par.opcjonalny),_JSON_Platnosci  As String (par.opcjonalny),_KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_zapis_VAT(ByVal _JSON_Nag As String, ByVal _JSON_Elem As String, ByVal _JSON_KwotyDod As String, ByVal _JSON_Platnosci As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.dodaj_zapis_VAT(_JSON_Nag, _JSON_Elem, _JSON_KwotyDod, _JSON_Platnosci, "JK_dodaj_zapis_VAT", Me, _KEY)
    End Function
    ''' <summary>
    ''' Does the same work as JK_dodaj_zapis_VAT but as a Sub. The response text is written straight
    ''' into the HTTP response rather than returned as the method's value. It passes the same method
    ''' name, so both entry points report as JK_dodaj_zapis_VAT.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany),  _JSON_KwotyDod As String (par.opcjonalny),_JSON_Platnosci  As String (par.opcjonalny),_KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Sub JK_JSON_dodaj_zapis_VAT(ByVal _JSON_Nag As String, ByVal _JSON_Elem As String, ByVal _JSON_KwotyDod As String, ByVal _JSON_Platnosci As String, ByVal _KEY As String)
        ' Nothing is returned, so the written text is the whole answer the caller receives from
        ' this call.
        Context.Response.Write(GenerujDokumenty.dodaj_zapis_VAT(_JSON_Nag, _JSON_Elem, _JSON_KwotyDod, _JSON_Platnosci, "JK_dodaj_zapis_VAT", Me, _KEY))
    End Sub

    ''' <summary>
    ''' Deletes a VAT register entry by its ID. Any text that is not a whole number is refused
    ''' before the delete routine runs.
    ''' </summary>
    <WebMethod(Description:="Parametry: _VaN_VaNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_zapis_VAT(ByVal _VaN_VaNID As String, ByVal _KEY As String) As String
        ' _Last_Error holds the outcome of each step in turn. Each step runs only while the
        ' previous one left _Odp_OK, and whatever it holds at the end is the response.
        _Last_Error = _Czy_Integer("JK_usun_zapis_VAT", _VaN_VaNID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.usun_zapis_VAT(CInt(_VaN_VaNID), "JK_usun_zapis_VAT", Me, _KEY)
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Does not post anything itself. After checking the register type, entry ID and posting scheme
    ''' ID as integers and the posting date as a date, it queues a background job through
    ''' Dodaj_Do_Cron. The job's progress is read later with JK_Sprawdz_Cron.
    ''' </summary>
    <WebMethod(Description:="Parametry: _rejestr_Z_S As String (par.wymagany), _DataKs As String (par.wymagany), _VaN_VaNId As String (par.wymagany), _SKN_SKNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_ksieguj_VAT_do_KH(ByVal _rejestr_Z_S As String, ByVal _DataKs As String, ByVal _VaN_VaNId As String, ByVal _SKN_SKNID As String, ByVal _KEY As String) As String
        Dim _dateKs As DateTime
        ' The integer checks run in parameter order and stop at the first failure, so the response
        ' names only the first bad value.
        _Last_Error = _Czy_Integer("JK_ksieguj_VAT_do_KH", _rejestr_Z_S, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_ksieguj_VAT_do_KH", _VaN_VaNId, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = _Czy_Integer("JK_ksieguj_VAT_do_KH", _SKN_SKNID, Me)
                If _Last_Error = _Odp_OK Then
                    Try
                        ' CDate is used only to test that the text can be read as a date. The job
                        ' below receives the caller's original text, not the parsed _dateKs.
                        _dateKs = CDate(_DataKs)
                        _Last_Error = _Odp_OK
                    Catch ex As Exception
                        _Last_Error = Return_Blad("_DataKs nie jest typu DATETIME")
                    End Try
                End If
                ' The job arguments are the four values joined with #. For example, register 1,
                ' entry 15 and scheme 3 give "1#", the date text, then "#15#3".
                If _Last_Error = _Odp_OK Then
                    '1#2021-08-20#2#2
                    If _Last_Error = _Odp_OK Then _Last_Error = Dodaj_Do_Cron(_rejestr_Z_S & "#" & _DataKs & "#" & _VaN_VaNId & "#" & _SKN_SKNID, "JK_ksieguj_VAT_do_KH", _KEY)
                End If
            End If
        End If
        ' Gives either the first validation error or the response of Dodaj_Do_Cron.
        Return _Last_Error
    End Function
    ''' <summary>
    ''' Queues posting of one VAT register entry to the revenue and expense book as a background
    ''' job, rather than posting it during the request.
    ''' </summary>
    <WebMethod(Description:="Parametry: _VaN_VaNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_ksieguj_VAT_do_KPiR(ByVal _VaN_VaNID As String, ByVal _KEY As String) As String
        ' Only the entry ID is checked. The job string starts with the fixed value 2 followed by #
        ' and the ID, so ID 40 is queued as "2#40".
        _Last_Error = _Czy_Integer("JK_ksieguj_VAT_do_KPiR", _VaN_VaNID, Me)
        If _Last_Error = _Odp_OK Then
            '2#2
            _Last_Error = Dodaj_Do_Cron(2 & "#" & _VaN_VaNID, "JK_ksieguj_VAT_do_KPiR", _KEY)
        End If
        ' Gives either the validation error or the response of Dodaj_Do_Cron.
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Both JSON texts go unchanged to GenerujDokumenty.dodaj_zapis_ED. Any validation of them
    ''' happens there.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON_Nag As String (par.wymagany), _JSON_KwotyDod As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_zapis_ED(ByVal _JSON_Nag As String, ByVal _JSON_KwotyDod As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.dodaj_zapis_ED(_JSON_Nag, _JSON_KwotyDod, "JK_dodaj_zapis_ED", Me, _KEY)
    End Function

    ''' <summary>
    ''' The ID must be a whole number, and it is converted with CInt before the delete routine is
    ''' called.
    ''' </summary>
    <WebMethod(Description:="Parametry: _EdN_EdNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_zapis_ED(ByVal _EdN_EdNID As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_zapis_ED", _EdN_EdNID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.usun_zapis_ED(CInt(_EdN_EdNID), "JK_usun_zapis_ED", Me, _KEY)
        Return _Last_Error
    End Function

    ''' <summary>
    ''' The whole entry arrives as a single JSON text and is passed on unchanged. This is unlike the
    ''' VAT entry, which takes separate header and item texts.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_zapis_KPiR(ByVal _JSON As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.dodaj_zapis_KPiR(_JSON, "JK_dodaj_zapis_KPiR", Me, _KEY)
    End Function

    ''' <summary>
    ''' Validates the ID, then deletes the book entry. Otherwise it returns the validation error.
    ''' </summary>
    <WebMethod(Description:="Parametry: _KPR_KPRID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_zapis_KPiR(ByVal _KPR_KPRID As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_zapis_KPiR", _KPR_KPRID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.usun_zapis_KPiR(CInt(_KPR_KPRID), "JK_usun_zapis_KPiR", Me, _KEY)
        Return _Last_Error
    End Function
#End Region

#Region "CDN_Zapisy"
    ''' <summary>
    ''' Adds a ledger posting for the object given by _Acc_OObId, built from a JSON header and JSON
    ''' items.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Acc_OObId As String (par.wymagany), _JSON_Nag As String (par.wymagany), _JSON_Elem As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_dekret_KH(ByVal _Acc_OObId As String, ByVal _JSON_Nag As String, ByVal _JSON_Elem As String, ByVal _KEY As String) As String
        ' The object ID is checked as an integer, but it is passed on as the original string, not
        ' through CInt.
        _Last_Error = _Czy_Integer("JK_dodaj_dekret_KH", _Acc_OObId, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = GenerujDokumenty.dodaj_dekret_KH(_Acc_OObId, _JSON_Nag, _JSON_Elem, "JK_dodaj_dekret_KH", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Validates the posting ID, then deletes that posting through GenerujDokumenty.usun_dekret_KH.
    ''' </summary>
    <WebMethod(Description:="Parametry: _DeN_DeNId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_dekret_KH(ByVal _DeN_DeNId As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_dekret_KH", _DeN_DeNId, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = GenerujDokumenty.usun_dekret_KH(CInt(_DeN_DeNId), "JK_usun_dekret_KH", Me, _KEY)
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Recalculates the ledger statement with the given ID during the request itself; no background
    ''' job is queued.
    ''' </summary>
    <WebMethod(Description:="Parametry: _ZKN_ZKNId As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przelicz_Zestawienie_KH(ByVal _ZKN_ZKNId As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_przelicz_Zestawienie_KH", _ZKN_ZKNId, Me)
        If _Last_Error = _Odp_OK Then
            ' The response of the recalculation is returned directly, without going through
            ' _Last_Error.
            Return GenerujDokumenty.przelicz_Zestawienie_KH(CInt(_ZKN_ZKNId), "JK_przelicz_Zestawienie_KH", Me, _KEY)
        Else
            Return _Last_Error
        End If
    End Function
#End Region

    ''' <summary>
    ''' The description calls both values Integer, but they arrive as strings and are converted only
    ''' after each passes _Czy_Integer.
    ''' </summary>
    <WebMethod(Description:="Parametry: _DkN_DkNID As Integer (par.wymagany), _Zablokuj As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_Deklaracja_Zablokuj(ByVal _DkN_DkNID As String, ByVal _Zablokuj As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_Deklaracja_Zablokuj", _DkN_DkNID, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_Deklaracja_Zablokuj", _Zablokuj, Me)
            ' The lock flag is passed on as a number. Its meaning is decided inside
            ' Module_Deklaracje.Deklaracja_Zablokuj.
            If _Last_Error = _Odp_OK Then _Last_Error = Module_Deklaracje.Deklaracja_Zablokuj(CInt(_DkN_DkNID), CInt(_Zablokuj), "JK_Deklaracja_Zablokuj", Me, _KEY)
        End If
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Declarations are not generated during the request. After the type, version and year-month
    ''' period pass the integer checks, a background job is queued whose state can be read with
    ''' JK_Sprawdz_Cron.
    ''' </summary>
    <WebMethod(Description:="Parametry: _DkN_TypDeklar As Integer (par.wymagany), _DkN_Wersja As Integer (par.wymagany), _DkN_RokMiesiac As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_generuj_deklaracje(ByVal _DkN_TypDeklar As String, ByVal _DkN_Wersja As String, ByVal _DkN_RokMiesiac As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_generuj_deklaracje", _DkN_TypDeklar, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_generuj_deklaracje", _DkN_Wersja, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = _Czy_Integer("JK_generuj_deklaracje", _DkN_RokMiesiac, Me)
                If _Last_Error = _Odp_OK Then
                    ' The job arguments are type#version#period. For example, type 5 and version 1
                    ' give "5#1#" followed by the period number.
                    _Last_Error = Dodaj_Do_Cron(_DkN_TypDeklar & "#" & _DkN_Wersja & "#" & _DkN_RokMiesiac, "JK_generuj_deklaracje", _KEY)
                End If
            End If
        End If
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Works like JK_generuj_deklaracje but limits the job to one employee, whose ID is the fourth
    ''' value checked.
    ''' </summary>
    <WebMethod(Description:="Parametry: _DkN_TypDeklar As Integer (par.wymagany), _DkN_Wersja As Integer (par.wymagany), _DkN_RokMiesiac As Integer (par.wymagany), _DkN_PraID As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_generuj_deklaracje_per_pracownik(ByVal _DkN_TypDeklar As String, ByVal _DkN_Wersja As String, ByVal _DkN_RokMiesiac As String, ByVal _DkN_PraID As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_generuj_deklaracje_per_pracownik", _DkN_TypDeklar, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_generuj_deklaracje_per_pracownik", _DkN_Wersja, Me)
            If _Last_Error = _Odp_OK Then
                _Last_Error = _Czy_Integer("JK_generuj_deklaracje_per_pracownik", _DkN_RokMiesiac, Me)
                If _Last_Error = _Odp_OK Then
                    _Last_Error = _Czy_Integer("JK_generuj_deklaracje_per_pracownik", _DkN_PraID, Me)
                    If _Last_Error = _Odp_OK Then
                        ' The employee ID is added as a fourth #-separated field. That lets the
                        ' job tell this request apart from the three-field request made by
                        ' JK_generuj_deklaracje.
                        _Last_Error = Dodaj_Do_Cron(_DkN_TypDeklar & "#" & _DkN_Wersja & "#" & _DkN_RokMiesiac & "#" & _DkN_PraID, "JK_generuj_deklaracje_per_pracownik", _KEY)
                    End If
                End If
            End If
        End If
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Validates the declaration ID, then deletes that one declaration through Module_Deklaracje.
    ''' </summary>
    <WebMethod(Description:="Parametry: _DkN_DkNID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_deklaracje(ByVal _DkN_DkNID As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_deklaracje", _DkN_DkNID, Me)
        If _Last_Error = _Odp_OK Then _Last_Error = Module_Deklaracje.usun_deklaracje(CInt(_DkN_DkNID), "JK_usun_deklaracje", Me, _KEY)
        Return _Last_Error
    End Function

    ''' <summary>
    ''' Deletes the declarations of one type for one year-month period. The period comes first in
    ''' both this method's parameters and the module call.
    ''' </summary>
    <WebMethod(Description:="Parametry: _DkN_RokMiesiac As String (par.wymagany), _DkN_TypDeklar As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_usun_deklaracje_rokmiesiac(ByVal _DkN_RokMiesiac As String, ByVal _DkN_TypDeklar As String, ByVal _KEY As String) As String
        _Last_Error = _Czy_Integer("JK_usun_deklaracje_rokmiesiac", _DkN_RokMiesiac, Me)
        If _Last_Error = _Odp_OK Then
            _Last_Error = _Czy_Integer("JK_usun_deklaracje_rokmiesiac", _DkN_TypDeklar, Me)
            ' Both values are checked before either is converted, so a bad type is reported only
            ' after the period has passed.
            If _Last_Error = _Odp_OK Then _Last_Error = Module_Deklaracje.usun_deklaracje_rokmiesiac(CInt(_DkN_RokMiesiac), CInt(_DkN_TypDeklar), "JK_usun_deklaracje_rokmiesiac", Me, _KEY)
        End If
        Return _Last_Error
    End Function

#Region "CDN_SKNEwidencje: Wyliczenie_VAT"
#End Region


#End Region

End Class

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports CDNBase
Imports System.Runtime.InteropServices
Imports JK_Bibliotekax_4.GlobalSettings
Imports JK_Bibliotekax_4.Util
Imports System.Xml.Serialization


Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService

#Region "Deklaracje"

    ''' <summary>
    ''' Lists the VAT-UE declarations from CDN.DeklNag one page at a time, with a fixed column list
    ''' built here. Every row is held to declaration types 11 and 22, and the caller's filter can
    ''' only narrow that set further.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_deklaracji_VAT_UE_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        ' And does not short-circuit, so both paging texts are always tested. IsNumeric also
        ' accepts fractions, and CInt rounds them to the nearest even number: "2.5" becomes 2 and
        ' "3.5" becomes 4. Text outside the Integer range still passes IsNumeric, but CInt then
        ' throws.
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' DkN_RokMiesiac holds year and month as one number: 202403 % 100 gives month 3 and
            ' 202403 / 100 gives year 2024. Types 15–20 show 'Roczna' instead of a month name.
            ' Korekta is the number as text when DkN_Numer is above 0, and empty for types 11 and
            ' 22 otherwise. The trimmed _Warunek is wrapped in its own parentheses and joined with
            ' and, so "DkN_RokMiesiac = 202403" gives " (DkN_TypDeklar IN(11, 22)) and
            ' (DkN_RokMiesiac = 202403)". An OR inside the caller's text therefore cannot widen
            ' the type filter.
            Return Pobierz_Liste("JK_pobierz_liste_deklaracji_VAT_UE_pagination", _KEY, Me, "Deklaracje_VAT_UE", "Deklaracja_VAT_UE", False, " CDN.DeklNag ",
                                " DkN_DkNId, case when DkN_TypDeklar IN(15,16,17,18,19,20) then 'Roczna' else lower(CDN.MiesiacSlownie(DkN_RokMiesiac%100)) end AS [Miesiac], DkN_RokMiesiac%100 AS [MiesiacFlt], DkN_RokMiesiac/100 AS [Rok], " _
                              & "DkN_Wersja, CASE WHEN DkN_Numer>0 THEN CAST(DkN_Numer AS VARCHAR(3)) ELSE CASE WHEN DkN_TypDeklar IN(11,22) THEN '' ELSE CAST(DkN_Numer AS VARCHAR(3)) END END AS [Korekta], DkN_TS_Zal, " _
                              & "CASE DkN_Zablokowana WHEN 0 THEN 'obliczona' ELSE 'zamknięta' END AS [Status], CDN.StatusEDeklaracji(DkN_DkNID) AS [StatusEDeklaracji], DkN_EDekl_DataWyslania, DkN_EDekl_Status, DkN_Zablokowana, DkN_Finalna, " _
                              & "DkN_DekID, DkN_PreDekId, DkN_TypDeklar, DkN_RokMiesiac, DkN_Numer ",
                                        " (DkN_TypDeklar IN(11, 22))" & IIf(_Warunek.Trim() <> "", " and (" + _Warunek.Trim() + ")", ""), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Unlike the list methods below, blank paging values are not replaced with "empty"
            ' here. A blank _Od therefore shows in the message as "IsNumeric(_Od:=)=false".
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Lists declarations of types 1, 11 and 22 one page at a time. The query reads three single
    ''' elements of each declaration through joins on CDN.DeklElem.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_deklaracji_VAT_7_UE_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' All three joins are LEFT OUTER, so a declaration that lacks element 10000, 10005 or
            ' 1 is still listed, with NULL in that alias. The Wersja column is adjusted from B
            ' when DkN_Wersja is 10 or more: 0 keeps it, 1 subtracts 9 (15 becomes 6) and 2
            ' subtracts 6. Below 10, only a C value of 2 subtracts 6. Korekta is 'Z' for type 402
            ' and 'S' for type 403, and is NULL for types 11 and 22. For type 1 it is blank when
            ' DkN_Numer is 0. DkN_Kwota is text, and '---' for every type but 1.
            Return Pobierz_Liste("JK_pobierz_liste_deklaracji_VAT_7_UE_pagination", _KEY, Me, "Deklaracje_VAT_7_UE", "Deklaracja_VAT_7_UE", False, " CDN.DeklNag  " &
                                                                 " LEFT OUTER JOIN CDN.DeklElem AS B ON B.DkE_DkNID = DkN_DkNID AND B.DkE_Numer = 10000" &
                                                                 " LEFT OUTER JOIN CDN.DeklElem AS C ON C.DkE_DkNID = DkN_DkNID AND C.DkE_Numer = 10005" &
                                                                 " LEFT OUTER JOIN CDN.DeklElem AS D ON D.DkE_DkNID = DkN_DkNID AND D.DkE_Numer = 1",
                                " DkN_DkNID, " & _
                                "CASE WHEN DkN_TypDeklar IN (15, 16, 17, 18, 19, 20) THEN 'Roczna' ELSE lower(CDN.MiesiacSlownie(DkN_RokMiesiac % 100)) END AS Miesiac, " & _
                                "DkN_RokMiesiac % 100 AS MiesiacFlt, DkN_RokMiesiac / 100 AS Rok, " & _
                                "CASE WHEN DkN_Wersja >= 10 THEN CASE B.DkE_WartoscL WHEN 0 THEN DkN_Wersja WHEN 1 THEN DkN_Wersja - 9 WHEN 2 THEN DkN_Wersja - 6 END ELSE CASE C.DkE_WartoscL WHEN 2 THEN DkN_Wersja - 6 ELSE DkN_Wersja END END AS Wersja, " & _
                                "CASE DkN_TypDeklar WHEN 1 THEN (CASE DkN_Numer WHEN 0 THEN '' ELSE CAST(DkN_Numer AS VARCHAR(3)) END) WHEN 402 THEN 'Z' WHEN 403 THEN 'S' END AS Korekta, DkN_TS_Zal, " & _
                                "(CASE WHEN (DkN_TypDeklar = 1) THEN CAST(DkN_Kwota AS nvarchar(10)) ELSE '---' END) as DkN_Kwota, " & _
                                "CASE DkN_TypDeklar WHEN 1 THEN (CASE DkN_Zablokowana WHEN 0 THEN 'obliczona' ELSE 'zamknięta' END) ELSE (CASE DkN_Zablokowana WHEN 0 THEN 'obliczona' ELSE (CASE IsNull(D .DkE_WartoscL, 0) WHEN 0 THEN 'zamknięta' ELSE 'zamknięta/korekta' END) END) END AS Status, " & _
                                "CASE DkN_TypDeklar WHEN 1 THEN CDN.StatusEDeklaracji(DkN_DkNID) WHEN 402 THEN 'nie dotyczy' WHEN 403 THEN CDN.StatusEDeklaracji(DkN_DkNID) END AS StatusEDeklaracji, DkN_EDekl_DataWyslania, " & _
                                "DkN_Wersja, DkN_EDekl_Status, DkN_Zablokowana, DkN_Finalna, DkN_DekId, DkN_PreDekId, DkN_TypDeklar, " & _
                                "DkN_RokMiesiac, DkN_Numer",
                                "  (DkN_TypDeklar IN(1, 11, 22))" & IIf(_Warunek.Trim() <> "", " and (" + _Warunek.Trim() + ")", ""), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Reached when either paging text fails IsNumeric. Both values are echoed as given,
            ' blank ones included.
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

#End Region 'Deklaracje


#Region "Pracownicy"

    ''' <summary>
    ''' Pages through employees in cdn.Pracidx. The caller's columns, filter and sort go to
    ''' Pobierz_Liste after trimming, and this method builds no SQL of its own.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_pracownikow_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        ' Both tests always run, because And does not short-circuit. CInt below rounds fractional
        ' text such as "10.5" to 10 (banker's rounding).
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            Return Pobierz_Liste("JK_pobierz_liste_pracownikow_pagination", _KEY, Me, "Pracownicy", "Pracownik", False, "cdn.Pracidx", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Blank or whitespace-only paging values become the word "empty" so the message shows
            ' something visible. With a blank _Od and an _Ile of "abc", the message reads
            ' "IsNumeric(_Od:=empty)=false or IsNumeric(_Ile:=abc)=false". The reassignment
            ' changes only the local copy.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Returns the whole employee list without paging. It hands Pobierz_Liste 0 and 0 where the
    ''' paged variant passes _Od and _Ile.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_pracownikow(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, ByVal _KEY As String) As String

        ' Trim() from Microsoft.VisualBasic returns an empty string for Nothing. This method
        ' therefore tolerates omitted text arguments where the .Trim() calls elsewhere in this
        ' file would throw.
        Return Pobierz_Liste("JK_pobierz_liste_pracownikow", _KEY, Me, "Pracownicy", "Pracownik", False, "cdn.Pracidx", Trim(_Kolumny), Trim(_Warunek), Trim(_Sortowanie), 0, 0)

    End Function

    ''' <summary>
    ''' Reads employment rows from cdn.PracEtaty. No employee ID parameter exists, so the only way
    ''' to limit the rows to one employee is a condition in _Warunek.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_etaty_pracownika(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, ByVal _KEY As String) As String


        ' The result names "Pracownik_Etaty" and "Pracownik_Etat" are shared with the paged
        ' variant below, so both return the same shape.
        Return Pobierz_Liste("JK_pobierz_etaty_pracownika", _KEY, Me, "Pracownik_Etaty", "Pracownik_Etat", False, "cdn.PracEtaty", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)

    End Function

    ''' <summary>
    ''' The paged form of the employment query. It checks the paging texts first and reports invalid
    ''' ones without querying.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_etaty_pracownika_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' Only this call differs from the non-paged method: _Od and _Ile reach Pobierz_Liste
            ' as Integers.
            Return Pobierz_Liste("JK_pobierz_etaty_pracownika_pagination", _KEY, Me, "Pracownik_Etaty", "Pracownik_Etat", False, "cdn.PracEtaty", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Same "empty" substitution as the employee list, so messages from all paged list
            ' methods look alike.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Pages through payroll lists in cdn.ListyPlac, with caller-supplied columns, filter and sort.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_list_plac_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' The result names "Listy_Plac" and "Lista_Plac" match the non-paged method below.
            Return Pobierz_Liste("JK_pobierz_liste_list_plac_pagination", _KEY, Me, "Listy_Plac", "Lista_Plac", False, "cdn.ListyPlac", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Blank paging texts are swapped for "empty" before the error JSON is built.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Returns all payroll lists, passing 0 and 0 in place of the paging numbers.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_list_plac(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, ByVal _KEY As String) As String

        Return Pobierz_Liste("JK_pobierz_liste_list_plac", _KEY, Me, "Listy_Plac", "Lista_Plac", False, "cdn.ListyPlac", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)

    End Function

    ''' <summary>
    ''' Lists payouts from cdn.Wyplaty without paging. Any narrowing, for example to one payroll
    ''' list, must come through _Warunek.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_wyplat_pracownikow(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, ByVal _KEY As String) As String

        Return Pobierz_Liste("JK_pobierz_liste_wyplat_pracownikow", _KEY, Me, "Wyplaty_Pracownikow", "Wyplata_Pracownika", False, "cdn.Wyplaty", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)

    End Function

    ''' <summary>
    ''' Returns the items of payouts from cdn.WypElementy through Pobierz_Pozycje rather than
    ''' Pobierz_Liste. It takes no sort order and no paging numbers.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_elementy_wyplaty_pracownika(ByVal _Kolumny As String, _Warunek As String, ByVal _KEY As String) As String

        ' Pobierz_Pozycje receives a single result name, where the list calls pass both a
        ' collection name and an item name.
        Return Pobierz_Pozycje("JK_pobierz_elementy_wyplaty_pracownika", _KEY, Me, "Pozycje_wyplaty_pracownika", False, "cdn.WypElementy", _Kolumny.Trim(), _Warunek.Trim())

    End Function

    ''' <summary>
    ''' Pages through employee absences in cdn.PracNieobec. The result names passed here contain
    ''' Polish diacritics, unlike most others in this file.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_nieobecnosci_pracownikow_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' Columns, filter and sort are trimmed before the call. The .Trim() calls assume each
            ' of those arguments was sent.
            Return Pobierz_Liste("JK_pobierz_liste_nieobecnosci_pracownikow_pagination", _KEY, Me, "Nieobecności_Pracowników", "Nieobecność_Pracownika", False, "cdn.PracNieobec", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Substitutes "empty" for blank paging texts, as in the other paged methods.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Pages through civil contracts in cdn.Umowy. The result names again use Polish diacritics.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_umow_pracownikow_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' Paging numbers reach Pobierz_Liste only after IsNumeric accepted both texts and CInt
            ' converted them.
            Return Pobierz_Liste("JK_pobierz_liste_umow_pracownikow_pagination", _KEY, Me, "Umowy_Pracowników", "Umowa_Pracownika", False, "cdn.Umowy", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Blank paging texts become "empty" in the error message.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Returns all contracts from cdn.Umowy with 0 and 0 as paging numbers.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_umow_pracownikow(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, ByVal _KEY As String) As String

        ' This call passes the paged method's name as the first argument, together with the same
        ' table and result names as the paged call.
        Return Pobierz_Liste("JK_pobierz_liste_umow_pracownikow_pagination", _KEY, Me, "Umowy_Pracowników", "Umowa_Pracownika", False, "cdn.Umowy", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)

    End Function

    ''' <summary>
    ''' Lists payout types from cdn.TypWyplata in one response, without paging.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.opcjonalny), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_typow_wyplat(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, ByVal _KEY As String) As String

        ' The filter and sort are passed as given after trimming. An empty sort is allowed here,
        ' as the description marks it optional.
        Return Pobierz_Liste("JK_pobierz_liste_typow_wyplat", _KEY, Me, "Typy_Wyplat", "Typ_Wyplaty", False, "cdn.TypWyplata", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), 0, 0)

    End Function

    ''' <summary>
    ''' The paged form of the payout-type list. It uses the same table and result names as the
    ''' method above.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_typow_wyplat_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' The first argument passed here is "JJK_pobierz_liste_typow_wyplat_pagination", and
            ' it differs from this method's own name.
            Return Pobierz_Liste("JJK_pobierz_liste_typow_wyplat_pagination", _KEY, Me, "Typy_Wyplat", "Typ_Wyplaty", False, "cdn.TypWyplata", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Replaces blank paging values with "empty" before reporting.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Pages through absence types in cdn.TypNieobec, with caller-chosen columns, filter and sort.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_typow_nieobecnosci_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' "Typy_Nieobecnosci" and "Typ_Nieobecnosci" are written without diacritics, unlike
            ' the absence list above.
            Return Pobierz_Liste("JK_pobierz_liste_typow_nieobecnosci_pagination", _KEY, Me, "Typy_Nieobecnosci", "Typ_Nieobecnosci", False, "cdn.TypNieobec", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Blank paging texts are shown as "empty" in the returned error.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

    ''' <summary>
    ''' Pages through insurance titles in cdn.TytUbezp. The checks and the argument order are the
    ''' same as in every other paged list method in this file.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_tytulow_ubezpieczenia_pagination(ByVal _Kolumny As String, _Warunek As String, _Sortowanie As String, _Od As String, _Ile As String, ByVal _KEY As String) As String

        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' Columns, filter and sort are trimmed, and the paging texts are converted with CInt,
            ' before Pobierz_Liste builds and runs the query.
            Return Pobierz_Liste("JK_pobierz_liste_tytulow_ubezpieczenia_pagination", _KEY, Me, "Tytuly_Ubezpieczen", "Tytul_Ubezpieczenia", False, "cdn.TytUbezp", _Kolumny.Trim(), _Warunek.Trim(), _Sortowanie.Trim(), CInt(_Od), CInt(_Ile))
        Else
            ' Blank paging values are replaced with "empty" so the message never shows an empty
            ' value.
            If _Od.Trim() = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim() = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" + _Od + ")=false or IsNumeric(_Ile:=" + _Ile + ")=false")
        End If

    End Function

#End Region


End Class

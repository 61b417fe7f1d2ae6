Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports ADODB
Imports System.Net.Mail

Partial Public Class JK_API_Optima
    Inherits System.Web.Services.WebService


    '###############################################################################################################################################################################################################
    '###############################################################################################################################################################################################################
    '###############################################################################################################################################################################################################
    '####################################################### Generuj Dokumenty                                                                                            ##########################################
    '###############################################################################################################################################################################################################
    '###############################################################################################################################################################################################################
    '###############################################################################################################################################################################################################



#Region "JK_pobierz_liste_shematow_pagination"
    ''' <summary>
    ''' Checks that _Od and _Ile are numeric, then hands the query on cdn.SchKsiNag to
    ''' Pobierz_Liste. On bad input it returns a Return_Blad message and never calls Pobierz_Liste.
    ''' The Description text is published with the service for callers, so it has to change together
    ''' with the signature.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_shematow_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        ' Both checks always run, because And does not short-circuit. IsNumeric accepts forms that
        ' CInt can convert: "1e3" becomes 1000, and "2.5" becomes 2 by banker's rounding. A
        ' numeric string beyond the Integer range, such as "3000000000", passes this test but
        ' makes CInt throw an OverflowException, which this method does not catch.
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            ' This line uses the Trim function rather than the .Trim method, so a Nothing
            ' _Kolumny, _Warunek or _Sortowanie becomes an empty string here instead of throwing.
            ' The method name, the Schematy/Schemat labels and False are passed through to
            ' Pobierz_Liste unchanged.
            Return Pobierz_Liste("JK_pobierz_liste_shematow_pagination", _KEY, Me, "Schematy", "Schemat", False, "cdn.SchKsiNag", Trim(_Kolumny), Trim(_Warunek), Trim(_Sortowanie), CInt(_Od), CInt(_Ile))
        Else
            ' A blank or whitespace-only value is replaced with the word empty so the error text
            ' shows a visible marker. For example, _Od="" and _Ile="x" give
            ' "IsNumeric(_Od:=empty)=false or IsNumeric(_Ile:=x)=false". A non-blank value is
            ' echoed untrimmed. If _Od is Nothing, IsNumeric has already returned False and this
            ' .Trim call throws.
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            ' The same message is built whichever of the two checks failed, and it shows both
            ' current values.
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region

#Region "JK_pobierz_liste_kont_kh_pagination"
    ''' <summary>
    ''' Lists rows of cdn.konta restricted to one Acc_OObId value, with the caller's condition added
    ''' on top. All three numeric inputs are checked before anything is built.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Acc_OObId As String (par.wymagany), _Kolumny As String (par.opcjonalny), _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_kont_kh_pagination(ByVal _Acc_OObId As String, ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        ' The third check covers _Acc_OObId, which is concatenated into the SQL condition below.
        ' Only a value that passed IsNumeric reaches that point.
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True And IsNumeric(_Acc_OObId) = True Then
            ' The condition starts as "Acc_OObId = " plus the CInt value. If the trimmed caller
            ' condition is not blank, " and (...)" is added around it. For example, _Acc_OObId="5"
            ' and _Warunek="a=1 or b=2" give "Acc_OObId = 5 and (a=1 or b=2)", and the parentheses
            ' keep the caller's OR from escaping the id filter. A blank _Warunek gives just
            ' "Acc_OObId = 5". CInt also turns "5.0" into 5.
            Return Pobierz_Liste("JK_pobierz_liste_kont_kh_pagination", _KEY, Me, "Konta", "Konto", False, "cdn.konta", _Kolumny.Trim, "Acc_OObId = " & CInt(_Acc_OObId) & IIf(_Warunek.Trim <> "", " and (" & _Warunek.Trim & ")", ""), _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            ' The id gets the same blank-to-empty substitution, so the message reports all three
            ' values. For example, a blank id shows as "IsNumeric(_Acc_OObId:=empty)=false".
            If _Acc_OObId.Trim = "" Then
                _Acc_OObId = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false or IsNumeric(_Acc_OObId:=" & _Acc_OObId & ")=false")
        End If
    End Function
#End Region


#Region "JK_pobierz_liste_okresow_obrachunkowych_kh_pagination"
    ''' <summary>
    ''' Same validation and forwarding as the schema list, over cdn.OkresyObrach with no fixed
    ''' condition. Here the .Trim method is used, so Nothing in any text argument throws before
    ''' Pobierz_Liste is reached.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_okresow_obrachunkowych_kh_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            Return Pobierz_Liste("JK_pobierz_liste_okresow_obrachunkowych_kh_pagination", _KEY, Me, "Okresy", "Okres", False, "cdn.OkresyObrach", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false")
        End If
    End Function
#End Region


#Region "JK_pobierz_liste_obrotow_kh_pagination"
    ''' <summary>
    ''' Forwards a page of cdn.obroty under the Obroty/Obrot labels. Validation and error text match
    ''' the other list methods, apart from a trailing space in the message.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_obrotow_kh_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            Return Pobierz_Liste("JK_pobierz_liste_obrotow_kh_pagination", _KEY, Me, "Obroty", "Obrot", False, "cdn.obroty", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false ")
        End If
    End Function
#End Region

#Region "JK_pobierz_liste_zapisow_kh_pagination"
    ''' <summary>
    ''' Forwards a page of cdn.DekretyNag under the Zapisy/Zapis labels. The caller's condition is
    ''' passed through unchanged apart from trimming.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_zapisow_kh_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            Return Pobierz_Liste("JK_pobierz_liste_zapisow_kh_pagination", _KEY, Me, "Zapisy", "Zapis", False, "cdn.DekretyNag", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false ")
        End If
    End Function
#End Region


#Region "JK_pobierz_liste_pozycji_zapisow_kh_pagination"
    ''' <summary>
    ''' Forwards a page of cdn.DekretyElem under Pozycje/Pozycja. No link to a parent record is
    ''' added here, so any filtering by header has to come in through _Warunek.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_pozycji_zapisow_kh_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            Return Pobierz_Liste("JK_pobierz_liste_pozycji_zapisow_kh_pagination", _KEY, Me, "Pozycje", "Pozycja", False, "cdn.DekretyElem", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false ")
        End If
    End Function
#End Region


#Region "JK_pobierz_liste_dziennikow_kh_pagination"
    ''' <summary>
    ''' Forwards a page of cdn.Dzienniki under Dzienniki/Dziennik, with the same checks as the other
    ''' paginated lists.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kolumny As String (par.opcjonalny), _Kolumny As String (par.opcjonalny), _Warunek As String (par.opcjonalny), _Sortowanie As String (par.wymagany), _Od As Integer (par.wymagany), _Ile As Integer (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_pobierz_liste_dziennikow_kh_pagination(ByVal _Kolumny As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Od As String, ByVal _Ile As String, ByVal _KEY As String) As String
        If IsNumeric(_Od) = True And IsNumeric(_Ile) = True Then
            Return Pobierz_Liste("JK_pobierz_liste_dziennikow_kh_pagination", _KEY, Me, "Dzienniki", "Dziennik", False, "cdn.Dzienniki", _Kolumny.Trim, _Warunek.Trim, _Sortowanie.Trim, CInt(_Od), CInt(_Ile))
        Else
            If _Od.Trim = "" Then
                _Od = "empty"
            End If
            If _Ile.Trim = "" Then
                _Ile = "empty"
            End If
            Return Return_Blad("IsNumeric(_Od:=" & _Od & ")=false or IsNumeric(_Ile:=" & _Ile & ")=false ")
        End If
    End Function
#End Region


#Region "JK_zepnij_dokumenty"
    ''' <summary>
    ''' Passes both record IDs and both type strings to GenerujDokumenty.zepnij_dokumenty without
    ''' checking them here. Any validation of the IDs, the types or the key is left to that call.
    ''' Unlike the operator wrappers, this one passes no method-name label.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Lewe_ID_Dokumentu As String (par.wymagany), _TypDokumentu_Lewego As String (par.wymagany), _Prawe_ID_Dokumentu As String (par.wymagany), _TypDokumentu_Prawego As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_zepnij_dokumenty(ByVal _Lewe_ID_Dokumentu As String, ByVal _TypDokumentu_Lewego As String, ByVal _Prawe_ID_Dokumentu As String, ByVal _TypDokumentu_Prawego As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.zepnij_dokumenty(_Lewe_ID_Dokumentu, _TypDokumentu_Lewego, _Prawe_ID_Dokumentu, _TypDokumentu_Prawego, Me, _KEY)
    End Function
#End Region

#Region "JK_operator_dodaj"
    ''' <summary>
    ''' Delegates to GenerujDokumenty.operator_dodaj, passing its own WebMethod name as a label
    ''' along with Me and the key. This wrapper validates nothing.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kod_Operatora As String (par.wymagany), _Nazwisko_Operatora As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_operator_dodaj(ByVal _Kod_Operatora As String, ByVal _Nazwisko_Operatora As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.operator_dodaj(_Kod_Operatora, _Nazwisko_Operatora, "JK_operator_dodaj", Me, _KEY)
    End Function
#End Region

#Region "JK_operator_zablokuj"
    ''' <summary>
    ''' Same delegation shape, forwarding only the operator code, the label, Me and the key to
    ''' GenerujDokumenty.operator_zablokuj.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kod_Operatora As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_operator_zablokuj(ByVal _Kod_Operatora As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.operator_zablokuj(_Kod_Operatora, "JK_operator_zablokuj", Me, _KEY)
    End Function
#End Region


#Region "JK_operator_odblokuj"
    ''' <summary>
    ''' Counterpart of JK_operator_zablokuj, forwarding the same arguments to
    ''' GenerujDokumenty.operator_odblokuj.
    ''' </summary>
    <WebMethod(Description:="Parametry: _Kod_Operatora As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":[""tablica JSON""],""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_operator_odblokuj(ByVal _Kod_Operatora As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.operator_odblokuj(_Kod_Operatora, "JK_operator_odblokuj", Me, _KEY)
    End Function
#End Region

#Region "JK_dodaj_firme"
    ''' <summary>
    ''' Does not create the company itself. It checks that the key belongs to a live session,
    ''' inserts a JK_Cron row describing the request, and returns that row's JK_Cron_ID. The row's
    ''' end time and result are written as empty strings and its two flags as 0.
    ''' </summary>
    <WebMethod(Description:="Parametry: _NazaBazy As String (par.wymagany), _NazaBazyWzoru As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: NazaBazy As String (20) Unikalna NazaBazy firmy. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_firme(ByVal _NazaBazy As String, ByVal _NazaBazyWzoru As String, ByVal _KEY As String) As String
        Dim ret As String
        Dim DtSes As DataTable
        Dim Wartosci As String

        ' The key is written to this log line as ***, while the two database names are logged as
        ' received.
        _writeFileLOG("JK_wykonaj_kopie_firmy  _NazaBazy:=" & _NazaBazy & "  _NazaBazyWzoru:=" & _NazaBazyWzoru & "  _KEY:=***", Me)
        Try


            ' A session counts only if its key matches, JK_Session_Arch is 0, and JK_Session_Time
            ' is at or after the current server time, so that column acts as an expiry. Single
            ' quotes in the key are doubled before it is placed in the literal. Now is formatted
            ' with 24-hour HH, so 2 pm compares as 14:00:00.
            DtSes = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
            ' If several session rows share the key, only the first returned row is used.
            If DtSes.Rows.Count > 0 Then
                ' The values follow the column list below in order: session ID, the action text
                ' 'Dodanie_Firmy', start time, empty end and result, 0 and 0 for the flags, then
                ' one N'' string. That string joins the name, the template name, the action text
                ' and the key with '#'. For example, "Firma", "Wzor" and key "k" give
                ' N'Firma#Wzor#Dodanie_Firmy#k'. Quotes in each part are doubled so the literal
                ' stays closed.
                Wartosci = DtSes.Rows(0)("JK_Session_ID") & ",'Dodanie_Firmy','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "','','',0,0,N'" & Replace(_NazaBazy, "'", "''") & "#" & Replace(_NazaBazyWzoru, "'", "''") & "#" & "Dodanie_Firmy" & "#" & Replace(_KEY, "'", "''") & "'"

                ' Tabela_Insert_Local receives the table, columns, values and JK_Cron_ID twice.
                ' Its returned value is placed unquoted after "JK_Cron_ID": and wrapped by
                ' Return_OK_Tekst, so the JSON is only well-formed when that value is numeric
                ' text.
                ret = Return_OK_Tekst("{""JK_Cron_ID"":" & Tabela_Insert_Local("JK_Cron", "JK_Cron_SessionID, JK_Cron_Dzialanie, JK_Cron_Start, JK_Cron_Koniec, JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie, JK_Cron_JSON", Wartosci, "JK_Cron_ID", "JK_Cron_ID", True) & "}")
            Else
                ' Reached for an unknown key, an archived session, or a session whose time has
                ' passed; all three give the same message.
                ret = Return_Blad("Sesja wygasła.")
            End If


        Catch ex As Exception
            ' Any exception from the lookup or the insert is caught here. It is reported with the
            ' same login-failure prefix followed by the exception message, so database errors also
            ' appear under that text.
            ret = Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
        End Try

        Return ret
    End Function
#End Region

#Region "JK_wykonaj_kopie_firmy"
    ''' <summary>
    ''' Same session check and JK_Cron insert as JK_dodaj_firme, but with the action 'BackUP_Firmy'.
    ''' The database name comes from the session row, not from the caller.
    ''' </summary>
    <WebMethod(Description:="Parametry: _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_wykonaj_kopie_firmy(ByVal _KEY As String) As String
        _writeFileLOG("JK_wykonaj_kopie_firmy" & " _KEY:=***", Me)

        Dim ret As String
        Dim DtSes As DataTable
        Dim Wartosci As String

        Try


            DtSes = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
            If DtSes.Rows.Count > 0 Then
                ' The payload is the trimmed JK_Session_Baza, then '#', then the key with doubled
                ' quotes. For example, Baza "Firma " and key "k" give N'Firma#k'. There is no
                ' template part here, unlike the company-adding payload.
                Wartosci = DtSes.Rows(0)("JK_Session_ID") & ",'BackUP_Firmy','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "','','',0,0,N'" & DtSes.Rows(0)("JK_Session_Baza").ToString.Trim & "#" & Replace(_KEY, "'", "''") & "'"

                ret = Return_OK_Tekst("{""JK_Cron_ID"":" & Tabela_Insert_Local("JK_Cron", "JK_Cron_SessionID, JK_Cron_Dzialanie, JK_Cron_Start, JK_Cron_Koniec, JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie, JK_Cron_JSON", Wartosci, "JK_Cron_ID", "JK_Cron_ID", True) & "}")
            Else
                ret = Return_Blad("Sesja wygasła.")
            End If


        Catch ex As Exception
            ret = Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
        End Try

        Return ret
    End Function
#End Region

#Region "JK_przywroc_kopie_firmy"
    ''' <summary>
    ''' After the same session check, records a 'Restore_Firmy' request in JK_Cron for the named
    ''' database. The payload is name#key, e.g. N'Firma#k', and the new JK_Cron_ID is returned.
    ''' </summary>
    <WebMethod(Description:="Parametry: _NazaBazy As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_przywroc_kopie_firmy(ByVal _NazaBazy As String, ByVal _KEY As String) As String
        _writeFileLOG("JK_przywroc_kopie_firmy  _NazaBazy:=" & _NazaBazy & " _KEY:=***", Me)

        Dim ret As String
        Dim DtSes As DataTable
        Dim Wartosci As String

        Try


            DtSes = Tabela_Select_Local("*", "JK_Session", "JK_Session_KEY='" & Replace(_KEY, "'", "''") & "' and JK_Session_Arch=0 and JK_Session_Time >= '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "'", "", True, 0, 0)
            If DtSes.Rows.Count > 0 Then
                Wartosci = DtSes.Rows(0)("JK_Session_ID") & ",'Restore_Firmy','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "','','',0,0,N'" & Replace(_NazaBazy, "'", "''") & "#" & Replace(_KEY, "'", "''") & "'"

                ret = Return_OK_Tekst("{""JK_Cron_ID"":" & Tabela_Insert_Local("JK_Cron", "JK_Cron_SessionID, JK_Cron_Dzialanie, JK_Cron_Start, JK_Cron_Koniec, JK_Cron_Rezultat, JK_Cron_Zakonczony, JK_Cron_Poprawnie, JK_Cron_JSON", Wartosci, "JK_Cron_ID", "JK_Cron_ID", True) & "}")
            Else
                ret = Return_Blad("Sesja wygasła.")
            End If


        Catch ex As Exception
            ret = Return_Blad("BŁĄD logowania do Optimy! " & ex.Message)
        End Try

        Return ret
    End Function
#End Region

#Region "JK_edytuj_pieczatke_firmy"
    ''' <summary>
    ''' Passes the JSON text, its own method name, Me and the key to
    ''' GenerujDokumenty.edytuj_pieczatke_firmy, and returns that string unchanged.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_pieczatke_firmy(ByVal _JSON As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.edytuj_pieczatke_firmy(_JSON, "JK_edytuj_pieczatke_firmy", Me, _KEY)
    End Function
#End Region

#Region "JK_dodaj_kategorie"
    ''' <summary>
    ''' Forwards the JSON to GenerujDokumenty.dodaj_kategorie. The Description names Kat_KodOgolny
    ''' as the required field, but nothing in this wrapper parses or checks _JSON.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _KEY As String (par.wymagany). Pola wymagane w _JSON: Kat_KodOgolny As String (20) Unikalny kod kategorii. Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_dodaj_kategorie(ByVal _JSON As String, ByVal _KEY As String) As String
        Return GenerujDokumenty.dodaj_kategorie(_JSON, "JK_dodaj_kategorie", Me, _KEY)
    End Function
#End Region


#Region "JK_edytuj_kategorie"
    ''' <summary>
    ''' Unlike the other category wrapper, this one validates the ID before delegating.
    ''' </summary>
    <WebMethod(Description:="Parametry: _JSON As String (par.wymagany), _Kat_KatID As String (par.wymagany), _KEY As String (par.wymagany). Zwracana wartość: wykonanie poprawne {""success"":true,""results"":{""ID rekordu""},""totalcount"":0}, jeśli błąd {""success"":false,""results"":{""error"":""komunikat błędu""},""totalcount"":0}")>
    Public Function JK_edytuj_kategorie(ByVal _JSON As String, ByVal _Kat_KatID As String, ByVal _KEY As String) As String
        ' _Czy_Integer returns _Odp_OK when the ID passes. Otherwise its message becomes the
        ' result and edytuj_kategorie is never called. _Last_Error is not declared in this method,
        ' so one shared field carries both the validation outcome and the final answer.
        _Last_Error = _Czy_Integer("JK_edytuj_kategorie", _Kat_KatID, Me)
        If _Last_Error = _Odp_OK Then
            ' CInt is reached only after the check, so the conversion runs on text that
            ' _Czy_Integer already accepted.
            _Last_Error = GenerujDokumenty.edytuj_kategorie(CInt(_Kat_KatID), _JSON, "JK_edytuj_kategorie", Me, _KEY)
        End If
        Return _Last_Error
    End Function
#End Region

End Class

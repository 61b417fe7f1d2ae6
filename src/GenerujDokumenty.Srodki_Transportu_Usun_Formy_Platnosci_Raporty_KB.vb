' Deletes vehicle records, adds, edits and deletes payment forms, and adds cash/bank reports
' through COM collections obtained from Sesja.CreateObject. Every public function checks the
' session key with Czy_Sessja_Aktywna, logs in with Logowanie_Do_Optimy, changes one collection,
' calls Sesja.Save and logs out with Wylogowanie_Z_Optimy. Each returns a result string from
' Return_OK, Return_OK_Tekst or Return_Blad, or the login result unchanged when login fails. The
' add and edit functions decode their JSON with dekoduj_dane and copy recognised fields onto the
' record before saving.
Imports System.Drawing.Imaging
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.Security
Imports System.Globalization

Partial Module GenerujDokumenty


#Region "Platnosci"

    ''' <summary>
    ''' Deletes the vehicle whose AuE_AuEID matches. The integer is concatenated into a filter
    ''' string, so 12 gives "AuE_AuEID=12".
    ''' </summary>
    Public Function usun_srodek_transportu(ByVal _AuE_AuEID As Integer, _Funkcja_Wolajaca As String, _form As Object, ByVal _KEY As String) As String

        ' The key is checked before any login, so an expired session returns an error and never
        ' opens a session.
        If Czy_Sessja_Aktywna(_KEY) = False Then
            Return Return_Blad("Sesja wygasła.")
        End If
        Dim wynikXML As String


        ' Any result other than _Odp_OK is returned to the caller as it stands. No logout is
        ' attempted on that path.
        Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If wynik_logowania = _Odp_OK Then
            Try
                Dim Samochody As CDNSrtb.Samochody
                Samochody = Sesja.CreateObject("CDN.Samochody")
                Samochody.Delete("AuE_AuEID=" & _AuE_AuEID)
                Sesja.Save()
                ' Logout happens in both the success path and the Catch, so the session is closed
                ' whether Delete or Save throws or not.
                Wylogowanie_Z_Optimy(_form)
                wynikXML = Return_OK()
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                wynikXML = Return_Blad(ex.Message)
            End Try
        Else
            wynikXML = wynik_logowania
        End If

        Return wynikXML

    End Function

    ''' <summary>
    ''' Creates a payment form with AddNew, copies the recognised fields from the JSON onto it,
    ''' saves it and returns the new ID as JSON text. The call is logged with its JSON before the
    ''' session check, so calls rejected for an expired key are logged as well.
    ''' </summary>
    Public Function dodaj_forme_platnosci(ByVal _JSON As String, _Funkcja_Wolajaca As String, _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = False Then
            Return Return_Blad("Sesja wygasła.")
        End If

        Dim dane As ArrayList
        ' Each decoded element is read with element(1) as the field name and element(2) as the
        ' value.
        dane = dekoduj_dane(_JSON)

        Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If wynik_logowania = _Odp_OK Then
            Try


                Dim fp As OP_KASBOLib.FormyPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci")
                Dim _formaPlatnosci As OP_KASBOLib.FormaPlatnosci
                _formaPlatnosci = fp.AddNew

                For Each element As Object In dane
                    ' Matching ignores case and surrounding spaces because both sides are trimmed
                    ' and upper-cased, so "fpl_nazwa " matches "FPL_NAZWA". Unknown names are
                    ' ignored, and a blank value leaves the field untouched. If a name appears
                    ' twice, the later value wins.
                    Select Case element(1).ToString.Trim.ToUpper
                        Case "FPl_Nazwa".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Nazwa = element(2).ToString.Trim
                        Case "FPl_Typ".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Typ = element(2).ToString.Trim
                        Case "FPl_BRaId".Trim.ToUpper
                            ' The account ID is parsed with the invariant culture, so " 7 "
                            ' becomes the filter "BRa_BRaID=7". Text that is not an integer
                            ' throws, and the Catch turns that into an error result.
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Rachunek = Sesja.CreateObject("CDN.Rachunki").item("BRa_BRaID=" & Integer.Parse(element(2).ToString.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                        Case "FPl_Termin".Trim.ToUpper
                            ' Termin and Nieaktywny receive the trimmed text. Any conversion to
                            ' the property's type happens on assignment, and a failure ends up in
                            ' the Catch.
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Termin = element(2).ToString.Trim
                        Case "FPl_NieAktywny".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Nieaktywny = element(2).ToString.Trim
                    End Select
                Next

                ' The ID is read only after Save.
                Sesja.Save()

                Wylogowanie_Z_Optimy(_form)
                ' The JSON reply is built by string concatenation around the record's ID.
                Return Return_OK_Tekst("{""BRa_BRaID"":" & _formaPlatnosci.ID & "}")
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return wynik_logowania
        End If


    End Function
    ''' <summary>
    ''' Works like dodaj_forme_platnosci but loads the existing record matching
    ''' "FPl_FPlId=&lt;id&gt;". Fields absent from the JSON or sent blank keep their stored values.
    ''' </summary>
    Public Function edytuj_forme_platnosci(_FPl_FPlId As Integer, ByVal _JSON As String, _Funkcja_Wolajaca As String, _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = False Then
            Return Return_Blad("Sesja wygasła.")
        End If

        Dim dane As ArrayList
        dane = dekoduj_dane(_JSON)

        Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If wynik_logowania = _Odp_OK Then
            Try


                Dim fp As OP_KASBOLib.FormyPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci")
                Dim _formaPlatnosci As OP_KASBOLib.FormaPlatnosci
                _formaPlatnosci = fp.Item("FPl_FPlId=" & _FPl_FPlId)

                For Each element As Object In dane
                    Select Case element(1).ToString.Trim.ToUpper
                        Case "FPl_Nazwa".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Nazwa = element(2).ToString.Trim
                        Case "FPl_Typ".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Typ = element(2).ToString.Trim
                        Case "FPl_BRaId".Trim.ToUpper
                            ' The same invariant-culture parse as in the add path. A non-integer
                            ' value aborts the whole edit before Save.
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Rachunek = Sesja.CreateObject("CDN.Rachunki").item("BRa_BRaID=" & Integer.Parse(element(2).ToString.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                        Case "FPl_Termin".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Termin = element(2).ToString.Trim
                        Case "FPl_NieAktywny".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then _formaPlatnosci.Nieaktywny = element(2).ToString.Trim
                    End Select
                Next

                Sesja.Save()

                Wylogowanie_Z_Optimy(_form)
                Return Return_OK_Tekst("{""BRa_BRaID"":" & _formaPlatnosci.ID & "}")
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return wynik_logowania
        End If


    End Function

    ''' <summary>
    ''' Deletes the payment form matching "FPl_FPlId=&lt;id&gt;". It takes no JSON and writes no log
    ''' entry, unlike the add and edit functions.
    ''' </summary>
    Public Function usun_forme_platnosci(ByVal _FPl_FPlId As Integer, _Funkcja_Wolajaca As String, _form As Object, ByVal _KEY As String) As String

        If Czy_Sessja_Aktywna(_KEY) = False Then
            Return Return_Blad("Sesja wygasła.")
        End If
        Dim wynikXML As String


        Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If wynik_logowania = _Odp_OK Then
            Try
                Dim fp As OP_KASBOLib.FormyPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci")
                fp.Delete("FPl_FPlId=" & _FPl_FPlId)
                Sesja.Save()
                Wylogowanie_Z_Optimy(_form)
                wynikXML = Return_OK()
            Catch ex As Exception
                Wylogowanie_Z_Optimy(_form)
                wynikXML = Return_Blad(ex.Message)
            End Try
        Else
            wynikXML = wynik_logowania
        End If

        Return wynikXML

    End Function

#End Region

#Region "Raporty Kasjer"

    ''' <summary>
    ''' Creates a cash/bank report with AddNew, fills the recognised BRp_ fields, saves it and
    ''' returns its ID. The JSON is logged before the session check.
    ''' </summary>
    Public Function dodaj_raport_KB(ByVal _JSON As String, _Funkcja_Wolajaca As String, _form As Object, ByVal _KEY As String) As String
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = False Then
            Return Return_Blad("Sesja wygasła.")
        End If

        Dim dane As ArrayList
        dane = dekoduj_dane(_JSON)

        Dim wynik_logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
        If wynik_logowania = _Odp_OK Then
            Try


                Dim raporty As OP_KASBOLib.RaportyKB = Sesja.CreateObject("CDN.RaportyKB")
                Dim nowyRaportKB As OP_KASBOLib.RaportKB
                nowyRaportKB = raporty.AddNew

                For Each element As Object In dane
                    Select Case element(1).ToString.Trim.ToUpper

                        Case "BRp_BRaID".Trim.ToUpper
                            ' The account is looked up by parsed integer ID exactly as for payment
                            ' forms, so a bad number ends in the Catch.
                            If element(2).ToString.Trim <> "" Then nowyRaportKB.Rachunek = Sesja.CreateObject("CDN.Rachunki").item("BRa_BRaID=" & Integer.Parse(element(2).ToString.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                        Case "BRp_NumerObcy".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then nowyRaportKB.NumerObcy = element(2).ToString.Trim
                        Case "BRp_DataDok".Trim.ToUpper
                            ' The incoming BRp_DataDok field sets the report's DataOtw property.
                            If element(2).ToString.Trim <> "" Then nowyRaportKB.DataOtw = element(2).ToString.Trim
                        Case "BRp_DataZam".Trim.ToUpper
                            If element(2).ToString.Trim <> "" Then nowyRaportKB.DataZam = element(2).ToString.Trim
                        Case "BRp_Zamkniety".Trim.ToUpper
                            ' Zamkniety gets the trimmed text. If this field is absent or blank,
                            ' the report keeps whatever closed state AddNew gave it.
                            If element(2).ToString.Trim <> "" Then nowyRaportKB.Zamkniety = element(2).ToString.Trim

                    End Select
                Next

                Sesja.Save()

                Wylogowanie_Z_Optimy(_form)
                ' The ID is read after Save and wrapped as {"BRp_BRpID":<id>}.
                Return Return_OK_Tekst("{""BRp_BRpID"":" & nowyRaportKB.ID & "}")
            Catch ex As Exception
                ' Logout precedes the error result here too, matching every other function in the
                ' module.
                Wylogowanie_Z_Optimy(_form)
                Return Return_Blad(ex.Message)
            End Try
        Else
            Return wynik_logowania
        End If


    End Function


#End Region

End Module

' Creates a new contract for an existing employee in Optima through its COM session objects,
' driven by a JSON payload of field/value pairs. The call is logged, the session key is checked,
' the payload is decoded into records and the Optima login is made before anything is written. One
' pass over the records first creates the contract from the employee id, then sets each known
' field on it or on its insurance sub-object. The whole session is saved once, the user is logged
' out on both success and failure, and the new contract id comes back as JSON. The employee id
' record must come before every other field, because only that record creates the contract object.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Imports JK_Bibliotekax_4.ModuleFK
Imports JK_Bibliotekax_4.Module_Magazyn_Demon
Imports JK_Bibliotekax_4.ModuleKalendarz
Imports JK_Bibliotekax_4.Module_Optima
Imports JK_Bibliotekax_4.ModulePlatnoscOnline

Partial Module GenerujDokumenty

#Region "Generowanie Umow z Optimy"
    ''' <summary>
    ''' Returns the text from Return_OK_Tekst with the new contract id, a Return_Blad error text, or
    ''' the unchanged login response when logging into Optima fails. _Funkcja_Wolajaca labels the
    ''' log entry and is passed on to the login, and _form is handed to logging and logout.
    ''' </summary>
    Public Function dodaj_umowe_CP(_JSON As String,
                                    _Funkcja_Wolajaca As String,
                                    _form As Object,
                                    _KEY As String) As String
        ' The full payload is logged before the session check, so rejected calls are recorded too.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)
        ' Nothing is decoded or sent to Optima unless the session key is still active; otherwise
        ' the expired-session error below is returned.
        If Czy_Sessja_Aktywna(_KEY) = True Then
            Dim _odp_Logowanie As String
            ' Each decoded record is read by index further down: element 1 holds the field name
            ' and element 2 its value, and both are trimmed before use.
            Dim _Dane_Umowa As ArrayList = dekoduj_dane(_JSON)
            ' Only the exact _Odp_OK reply counts as a successful login; any other reply is
            ' returned to the caller as it stands.
            _odp_Logowanie = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_Logowanie = _Odp_OK Then
                ' Everything from here on, including the check for a missing employee id, runs
                ' inside this Try, so a failed conversion or COM call becomes an error response
                ' after logout.
                Try
                    ' Employees are looked up in this collection by a filter string rather than by
                    ' index.
                    Dim _Obj_Pracownicy As CDNPrac.Pracownicy = Sesja.CreateObject("CDN.Pracownicy")
                    Dim objNumer As New OP_KASBOLib.Numerator

                    ' Both stay Nothing until a UMW_PraId record with a value is met; a field
                    ' record that arrives earlier dereferences Nothing and the whole call fails
                    ' through the outer Catch.
                    Dim _Pracownik As CDNPrac.Pracownik
                    Dim _Umowa As CDNPrac.Umowa
                    Dim _Pole As String = ""
                    Dim _Wartosc As String = ""
                    ' Records are applied in payload order. A repeated field overwrites the
                    ' earlier value on the same contract. A second UMW_PraId points _Umowa at a
                    ' newly added contract, and the id returned is that of the last one.
                    For Each Rekord In _Dane_Umowa
                        _Pole = Rekord(1).ToString.Trim
                        _Wartosc = Rekord(2).ToString.Trim
                        ' Both the incoming name and each case label are upper-cased, so the match
                        ' ignores case: "umw_praid" selects the first case. Names with no case
                        ' fall to Case Else and are ignored without error.
                        Select Case _Pole.ToUpper()
                            Case "UMW_PraId".Trim.ToUpper()
                                ' An empty employee id creates no contract, which later trips the
                                ' missing-field check before saving.
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' The id is converted with CInt and then formatted with the
                                    ' invariant culture, so a value of 15 builds the filter
                                    ' "PRA_PraId=15". A non-numeric value throws and ends the call
                                    ' with an error.
                                    _Pracownik = _Obj_Pracownicy("PRA_PraId=" + CInt(_Wartosc).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                    ' The contract is created through the employee's own contract
                                    ' collection, which attaches it to that employee; every later
                                    ' field is written to this object.
                                    _Umowa = _Pracownik.Umowy.AddNew
                                End If
                            Case "UMW_DzlId".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.DzlId = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_DdfId".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    Try
                                        objNumer = _Umowa.Numerator
                                    Catch ex As Exception
                                    End Try
                                End If
                            Case "UMW_TwpId".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' This lookup has no inner Try, unlike the title and
                                    ' insurance-type lookups below, so an unknown component type
                                    ' id aborts the whole call.
                                    _Umowa.Skladnik.TypSkladnika = Sesja.CreateObject("CDNPlCfg.TypySkladnikow").item("TWP_TwpId = " + CInt(Rekord(2).ToString.Trim).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                End If
                            Case "UMW_TumId".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' A failed title lookup is swallowed: the contract keeps its
                                    ' default title and the remaining records are still applied.
                                    Try
                                        Dim objTytUmow As CDNSlow.TytUmowyColl = Sesja.CreateObject("CDN.TytUmowyColl")
                                        _Umowa.TumId = objTytUmow("TUM_TumId = " + CInt(Rekord(2).ToString.Trim).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                    Catch ex As Exception
                                    End Try
                                End If
                            Case "UMW_TyuId".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' As with the title, an unknown insurance type id is ignored
                                    ' rather than failing the request.
                                    Try
                                        _Umowa.Ubezp.TyUb4 = Sesja.CreateObject("CDN.TyUb4Coll").Item("TYU_TyuId = " + CInt(Rekord(2).ToString.Trim).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                    Catch ex As Exception
                                    End Try
                                End If
                            Case "UMW_ListaPlacSymbol".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    Try
                                        _Umowa.ListaPlacSymbol = Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_DDfID = " + CInt(Rekord(2).ToString.Trim).ToString(System.Globalization.CultureInfo.InvariantCulture))
                                    Catch ex As Exception
                                    End Try
                                End If
                            Case "UMW_DataOd".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' CDate parses the text with the current culture's date
                                    ' settings, so the caller's date format has to be one that
                                    ' culture accepts.
                                    _Umowa.Okres.Od = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_DataDo".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Okres.Do = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_Tytul".Trim.ToUpper()
                                ' Unlike most fields, the title has no empty check, so an empty
                                ' value overwrites it with an empty string.
                                _Umowa.Tytul = Rekord(2).ToString.Trim
                            Case "UMW_Wartosc".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' CDec also uses the current culture, so the decimal separator
                                    ' in the payload must be the one that culture expects.
                                    _Umowa.Wartosc = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_Rodzaj".Trim.ToUpper()
                                _Umowa.Rodzaj = Rekord(2).ToString.Trim
                            Case "UMW_Splacono".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Splacono = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_WgBrutto".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' Flag fields arrive as integer text, for example "1" or "0",
                                    ' and are converted with CInt; text that CInt cannot convert
                                    ' fails the call.
                                    _Umowa.WgBrutto = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestZUS".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.JestZUS = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_Brutto".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Brutto = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_Fis".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.FIS = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_Zus".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.ZUS = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_PomnZUS".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.PomnZUS = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_StawkaPodatku".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.StawkaPodatku = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_KosztyKwota".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.KosztyKwota = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_KosztyProc".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.KosztyProcent = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ZusOd".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' Insurance dates and flags are set on the contract's Ubezp
                                    ' sub-object, not on the contract itself.
                                    _Umowa.Ubezp.ZusOd = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestEmerytal".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestEmerytal = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestRentowe".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestRentowe = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestChorobowe".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestChorobowe = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestWypad".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestWypad = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_EmerOd".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.EmerOd = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_EmerDo".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.EmerDo = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_RentOd".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.RentOd = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_RentDo".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.RentDo = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ChorOd".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ChorOd = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ChorDo".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ChorDo = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_WypadDo".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.WypadDo = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_EmerKod".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.EmerKod = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_RentKod".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.RentKod = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ChorKod".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ChorKod = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_WypadKod".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.WypadKod = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ZdrowOd".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ZdrowOd = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ZdrowDobrOd".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ZdrowDobrOd = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ZdrowDo".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ZdrowDo = CDate(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ZdrowKwotaPierwSkl".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ZdrowKwotaPierwSkl = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_ZdrowKod".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.ZdrowKod = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestDobrEmerytal".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestDobrEmerytal = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestDobrRentowe".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestDobrRentowe = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestDobrChorobowe".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestDobrChorobowe = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_JestDobrZdrow".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.JestDobrZdrow = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_OgraniczSklZdrow".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.OgraniczSklZdrow = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_KwotaNastWyp".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.KwotaNastWyp = CDec(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_Splacona".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Splacona = CInt(Rekord(2).ToString.Trim)
                                End If
                            Case "UMW_Symbol".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    ' The symbol is only overwritten when a value is sent, so an
                                    ' empty entry leaves whatever the new contract already has.
                                    _Umowa.Symbol = Rekord(2).ToString.Trim
                                End If
                            Case "UMW_Opis".Trim.ToUpper()
                                ' The description has no empty check, so an empty value clears it,
                                ' like the title.
                                _Umowa.Opis = Rekord(2).ToString.Trim
                            Case "UMW_NaliczajFundusze".Trim.ToUpper()
                                If Not Rekord(2).ToString.Trim = "" Then
                                    _Umowa.Ubezp.NaliczajFundusze = CInt(Rekord(2).ToString.Trim)
                                End If
                            ' Unrecognised field names are skipped silently, so a misspelt field
                            ' name produces no error and its value is dropped.
                            Case Else
                        End Select
                    Next
                    ' Saving happens once, after all fields are applied, and only when UMW_PraId made a contract.
                    If IsNothing(_Umowa) Then Throw New Exception("Brak wymaganego pola UMW_PraId.")
                    ' All pending changes in the Optima session are written in one call after
                    ' every record has been applied. If the save throws, the Catch below logs out
                    ' and returns the error text, and no id is returned.
                    Sesja.Save()
                    'odloguj z Sesji
                    Wylogowanie_Z_Optimy(_form)
                    ' The id is read from the contract after saving and joined into the JSON by
                    ' string concatenation, so an id of 42 yields {"UMW_UmwId":42}.
                    Return Return_OK_Tekst("{""UMW_UmwId"":" & _Umowa.ID & "}")
                Catch ex As Exception
                    ' The failure path logs out as well, so the Optima login made above does not
                    ' stay open after an exception.
                    Wylogowanie_Z_Optimy(_form)
                    ' The exception message becomes the error text, including the missing
                    ' UMW_PraId message raised before saving.
                    Return Return_Blad(ex.Message)
                End Try
            Else
                ' The login reply is passed back unchanged, so the caller sees why the login was
                ' refused.
                Return _odp_Logowanie
            End If
        Else
            ' Returned when the session key check fails; in that case the payload has been logged
            ' but not decoded.
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

#End Region

End Module

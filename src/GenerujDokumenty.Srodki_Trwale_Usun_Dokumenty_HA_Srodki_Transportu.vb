' Deletes fixed assets and trade/warehouse documents, and creates or edits vehicle records. The
' working functions follow one sequence: check the key with Czy_Sessja_Aktywna, log in with
' Logowanie_Do_Optimy, make the change through the shared Sesja object, commit it with Sesja.Save,
' then call Wylogowanie_Z_Optimy on both the success path and the exception path. Results are
' strings built by Return_OK, Return_OK_Tekst or Return_Blad. A login response other than _Odp_OK
' is passed back unchanged. dok_do_KPiR does none of this and only returns an error.
Partial Module GenerujDokumenty

    ''' <summary>
    ''' Deletes the fixed asset whose SrT_SrTID equals the given id and returns the result string.
    ''' </summary>
    Function usun_srodek_trwaly(ByVal _SrT_SrTID As Integer, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String


        ' An inactive key returns before logging in, so no logout is needed on that branch.
        If Czy_Sessja_Aktywna(_KEY) = True Then

            ' The Sesja calls below run only after this returns _Odp_OK.
            Dim _odp_loguj As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_loguj = _Odp_OK Then

                Try


                    '--------------------------------------------
                    Dim SrodkiTrwale As CDNSrtb.SrodkiTrwale = Sesja.CreateObject("CDN.SrodkiTrwale")
                    ' The record is chosen by a filter built from the integer id. For example, id
                    ' 15 gives "SrT_SrTID=15". Because the parameter is an Integer, only a number
                    ' reaches the filter text.
                    SrodkiTrwale.Delete("SrT_SrTID=" & _SrT_SrTID)
                    ' The deletion is committed only here. If Delete or Save throws, the Catch
                    ' returns the exception message instead of the OK result.
                    Sesja.Save()
                    '--------------------------------------------

                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK()

                Catch ex As Exception
                    ' Logging out in the Catch as well pairs every successful login with a logout,
                    ' even when the operation fails.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return _odp_loguj
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If


    End Function
    ''' <summary>
    ''' Ignores the document id, the register and every other argument. It always returns an error
    ''' result, without checking the session or logging in.
    ''' </summary>
    Function dok_do_KPiR(ByVal _TrN_TrNID As Integer, ByVal _Rejestr As String, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String

        Return Return_Blad("Jeszcze nie działa")

    End Function
    ''' <summary>
    ''' Follows the same sequence as usun_srodek_trwaly, but deletes a document from the
    ''' DokumentyHaMag collection chosen by TrN_TrNID.
    ''' </summary>
    Function usun_dokumentHA(ByVal _TrN_TrNID As Integer, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String


        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim _odp_loguj As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_loguj = _Odp_OK Then

                Try


                    '--------------------------------------------
                    Dim TRN As CDNHlmn.DokumentyHaMag = Sesja.CreateObject("CDN.DokumentyHaMag")
                    ' For example, id 7 gives the filter "TrN_TrNID=7".
                    TRN.Delete("TrN_TrNID=" & _TrN_TrNID)
                    Sesja.Save()

                    '--------------------------------------------

                    Wylogowanie_Z_Optimy(_form)
                    Return Return_OK()

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return _odp_loguj
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If


    End Function

    ''' <summary>
    ''' Creates a new vehicle record from the fields in _JSON and returns its id as the text
    ''' {"AuE_AuEID":n}.
    ''' </summary>
    Function dodaj_srodek_transportu(_JSON As String, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String

        ' The raw JSON is logged before the session check, so it is written even when the session
        ' has expired.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) = True Then

            ' Each decoded element is read below with pole(1) as the field name and pole(2) as its
            ' value.
            Dim t_Srodek_transportu As ArrayList = dekoduj_dane(_JSON)


            Dim _odp_loguj As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_loguj = _Odp_OK Then

                Try

                    '--------------------------------------------
                    Dim Samochody As CDNSrtb.Samochody = Sesja.CreateObject("CDN.Samochody")
                    ' AddNew supplies the unsaved record that the loop writes into.
                    Dim Samochod As CDNSrtb.Samochod = Samochody.AddNew()


                    For Each pole In t_Srodek_transportu

                        ' Names are matched ignoring case and surrounding spaces. For example, "
                        ' aue_marka" becomes "AUE_MARKA" and hits the AuE_Marka case. Names not
                        ' listed here are skipped without error.
                        Select Case pole(1).ToString.Trim.ToUpper

                            Case "AuE_Rejestracja".Trim.ToUpper
                                ' Empty or whitespace-only values are skipped, so a field cannot
                                ' be blanked through this path. Other values are trimmed and
                                ' assigned as strings.
                                If pole(2).ToString.Trim <> "" Then Samochod.Rejestracja = pole(2).ToString.Trim

                            Case "AuE_Marka".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Marka = pole(2).ToString.Trim

                            Case "AuE_KlasaPoj".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.KlasaPoj = pole(2).ToString.Trim

                            Case "AuE_Pojemnosc".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Pojemnosc = pole(2).ToString.Trim

                            Case "AuE_Pracownik".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Pracownik = pole(2).ToString.Trim

                            Case "AuE_Limit".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Limit = pole(2).ToString.Trim

                            Case "AuE_PrcId".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.PrcId = pole(2).ToString.Trim

                            Case "AuE_PrcNazwisko".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.PrcNazwisko = pole(2).ToString.Trim

                            Case "AuE_PrcAdres".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.PrcAdres = pole(2).ToString.Trim

                            Case "AuE_Opis".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Opis = pole(2).ToString.Trim

                            Case "AuE_Nieaktywny".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Nieaktywny = pole(2).ToString.Trim

                        End Select

                    Next

                    ' Commits the new record. Samochod.ID is read only after this call, for the
                    ' returned text.
                    Sesja.Save()
                    '--------------------------------------------

                    Wylogowanie_Z_Optimy(_form)
                    ' For example, an ID of 42 returns Return_OK_Tekst of {"AuE_AuEID":42}.
                    Return Return_OK_Tekst("{""AuE_AuEID"":" & Samochod.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return _odp_loguj
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If


    End Function
    ''' <summary>
    ''' Updates the existing vehicle chosen by _AuE_AuEID, using the same field-matching rules as
    ''' dodaj_srodek_transportu, and returns the same id text.
    ''' </summary>
    Function edytuj_srodek_transportu(_AuE_AuEID As Integer, _JSON As String, _Funkcja_Wolajaca As String, ByVal _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)
        If Czy_Sessja_Aktywna(_KEY) = True Then

            Dim t_Srodek_transportu As ArrayList = dekoduj_dane(_JSON)


            Dim _odp_loguj As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _odp_loguj = _Odp_OK Then

                Try

                    '--------------------------------------------
                    Dim Samochody As CDNSrtb.Samochody = Sesja.CreateObject("CDN.Samochody")
                    ' The record is fetched by indexing the collection with a filter. For example,
                    ' id 3 gives "AuE_AuEID=3". A failure in the lookup or in any later assignment
                    ' falls to the Catch.
                    Dim Samochod As CDNSrtb.Samochod = Samochody("AuE_AuEID=" & _AuE_AuEID)


                    For Each pole In t_Srodek_transportu

                        Select Case pole(1).ToString.Trim.ToUpper

                            Case "AuE_Rejestracja".Trim.ToUpper
                                ' Only fields that are present with non-blank values change.
                                ' Fields that are absent or blank keep their stored values.
                                If pole(2).ToString.Trim <> "" Then Samochod.Rejestracja = pole(2).ToString.Trim

                            Case "AuE_Marka".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Marka = pole(2).ToString.Trim

                            Case "AuE_KlasaPoj".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.KlasaPoj = pole(2).ToString.Trim

                            Case "AuE_Pojemnosc".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Pojemnosc = pole(2).ToString.Trim

                            Case "AuE_Pracownik".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Pracownik = pole(2).ToString.Trim

                            Case "AuE_Limit".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Limit = pole(2).ToString.Trim

                            Case "AuE_PrcId".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.PrcId = pole(2).ToString.Trim

                            Case "AuE_PrcNazwisko".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.PrcNazwisko = pole(2).ToString.Trim

                            Case "AuE_PrcAdres".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.PrcAdres = pole(2).ToString.Trim

                            Case "AuE_Opis".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Opis = pole(2).ToString.Trim

                            Case "AuE_Nieaktywny".Trim.ToUpper
                                If pole(2).ToString.Trim <> "" Then Samochod.Nieaktywny = pole(2).ToString.Trim

                        End Select

                    Next

                    ' Commits all assignments made in the loop at once.
                    Sesja.Save()
                    '--------------------------------------------

                    Wylogowanie_Z_Optimy(_form)
                    ' Echoes the ID of the edited record in the same format that
                    ' dodaj_srodek_transportu returns.
                    Return Return_OK_Tekst("{""AuE_AuEID"":" & Samochod.ID & "}")

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                Return _odp_loguj
            End If
        Else
            ' Returned without logging in or out when the key is no longer active.
            Return Return_Blad("Sesja wygasła.")
        End If


    End Function


End Module

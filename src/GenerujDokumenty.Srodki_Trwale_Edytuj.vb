' Applies a list of field-name/value pairs, decoded from JSON, to one existing fixed-asset record
' looked up by its ID, then saves the session and returns a result string. Control passes through
' four stages: log the call, check the session key, log in with Logowanie_Do_Optimy, then fetch,
' edit and save the record. Every outcome ends as a string: Return_OK on success, Return_Blad for
' an expired session or an exception, or the login reply passed through unchanged.
Imports JK_API_Optima.Module1

Partial Module GenerujDokumenty

    ''' <summary>
    ''' _SrT_SrTID selects the record to edit, _KEY must belong to an active session, and
    ''' _Funkcja_Wolajaca and _form are passed on to logging and login.
    ''' </summary>
    Public Function edytuj_srodek_trwaly(_SrT_SrTID As Integer, _JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        ' Logging comes before the session check, so rejected calls are recorded with their raw
        ' JSON too.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        Dim _Wynik = ""
        ' An inactive session ends the call here, before any JSON decoding or login.
        If Czy_Sessja_Aktywna(_KEY) = True Then

            ' Each decoded element is read at index 1 for the field name and index 2 for the
            ' value; index 0 is not used in this method.
            Dim _ListaParametrow As System.Collections.ArrayList = dekoduj_dane(_JSON)

            ' Anything other than _Odp_OK is treated as a failure and becomes the method's result
            ' as it stands.
            Dim _Logowanie = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Logowanie = _Odp_OK Then

                Try

                    ' The lookup builds a filter from the ID; for example, 42 gives
                    ' "SrT_SrTID=42". A failure here goes to the Catch below.
                    Dim srTrw As CDNSrtb.SrodekTrwaly = Sesja.CreateObject("CDN.SrodkiTrwale").item("SrT_SrTID=" & _SrT_SrTID)

                    For Each _Element As Object In _ListaParametrow

                        ' Names are trimmed and uppercased on both sides, so " srt_typ" matches
                        ' "SrT_Typ". Names that match no branch are skipped without error, and a
                        ' repeated name lets its later value overwrite the earlier one.
                        Dim _NazwaPola As String = _Element(1).ToString.Trim.ToUpper
                        If _NazwaPola = "SrT_Typ".Trim.ToUpper Then
                            srTrw.Typ = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_Grupa".Trim.ToUpper Then
                            srTrw.Grupa = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_Lp".Trim.ToUpper Then
                        ElseIf _NazwaPola = "SrT_VaNID".Trim.ToUpper Then
                            ' The SrT_Lp branch just above has no body, so that field is accepted
                            ' but not applied. A blank value here, as in every guarded branch,
                            ' keeps the record's current value.
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.VaNId = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Dokument".Trim.ToUpper Then
                            ' Text fields without a guard are assigned even when blank, so an
                            ' empty value clears them.
                            srTrw.Dokument = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_DataZak".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                ' The trimmed string is assigned directly to the date property and
                                ' converted on assignment. A value that cannot be converted
                                ' throws, and the record is not saved.
                                srTrw.DataZak = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_DataPrz".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.DataPrz = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_DataAmo".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.DataAmo = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_DataUmo".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.DataUmo = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Nazwa".Trim.ToUpper Then
                            srTrw.Nazwa1 = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_KatID".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.KatID = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Kategoria".Trim.ToUpper Then
                            srTrw.KategoriaOpis = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_KRST".Trim.ToUpper Then
                            srTrw.KRST = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_NrInwent".Trim.ToUpper Then
                            srTrw.NrInwent = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_WartoscBilan".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.WartoscBilan = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_WartoscKoszt".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.WartoscKoszt = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Bilansowa".Trim.ToUpper Then
                            ' When the value is blank, IIf substitutes 0. For example, "" stores 0
                            ' and "1" stores "1". Unlike the guarded fields, a blank value resets
                            ' this one instead of keeping it.
                            srTrw.Bilansowa = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 0)
                        ElseIf _NazwaPola = "SrT_UlgaInwestyc".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.UlgaInwestyc = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Metoda".Trim.ToUpper Then
                            ' Both depreciation-method fields fall back to 1, not 0, when the
                            ' value is blank.
                            srTrw.Metoda = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 1)
                        ElseIf _NazwaPola = "SrT_MetodaBil".Trim.ToUpper Then
                            srTrw.MetodaBil = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 1)
                        ElseIf _NazwaPola = "SrT_Stawka".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.Stawka = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_StawkaBil".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.StawkaBil = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Wspolczynnik".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.Wspolczynnik = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_WspolczynnikBil".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.WspolczynnikBil = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Sezonowy".Trim.ToUpper Then
                            ' The seasonal flags follow the same blank-to-0 rule as SrT_Bilansowa.
                            srTrw.Sezonowy = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 0)
                        ElseIf _NazwaPola = "SrT_SezonowyBil".Trim.ToUpper Then
                            srTrw.SezonowyBil = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 0)
                        ElseIf _NazwaPola = "SrT_PrcID".Trim.ToUpper Then
                        ElseIf _NazwaPola = "SrT_PrcNazwisko".Trim.ToUpper Then
                        ElseIf _NazwaPola = "SrT_KontoGl".Trim.ToUpper Then
                            ' The SrT_PrcID and SrT_PrcNazwisko branches above are empty, so those
                            ' fields are ignored. Account fields are assigned even when blank.
                            srTrw.KontoGl = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_KontoUm".Trim.ToUpper Then
                            srTrw.KontoUm = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_KontoAmKoszt".Trim.ToUpper Then
                            srTrw.KontoAmKoszt = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_KontoAmRozn".Trim.ToUpper Then
                            srTrw.KontoAmRozn = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_DataLikw".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.DataLikw = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Stan".Trim.ToUpper Then
                            ' A blank value stores 0 rather than leaving the current state in
                            ' place.
                            srTrw.Stan = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 0)
                        ElseIf _NazwaPola = "SrT_Likwidacja".Trim.ToUpper Then
                            srTrw.Likwidacja = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_LikwDokument".Trim.ToUpper Then
                            srTrw.LikwDokument = _Element(2).ToString.Trim
                        ElseIf _NazwaPola = "SrT_LikwDekID".Trim.ToUpper Then
                            If _Element(2).ToString.Trim <> "" Then
                                srTrw.LikwDekID = _Element(2).ToString.Trim
                            End If
                        ElseIf _NazwaPola = "SrT_Rodzaj".Trim.ToUpper Then
                            srTrw.Rodzaj = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 0)
                        ElseIf _NazwaPola = "SrT_WZestawie".Trim.ToUpper Then
                        ElseIf _NazwaPola = "SrT_WBudowie".Trim.ToUpper Then
                            ' The empty SrT_WZestawie branch above means that field is never
                            ' applied. This flag takes 0 when the value is blank.
                            srTrw.WBudowie = IIf(_Element(2).ToString.Trim <> "", _Element(2).ToString.Trim, 0)
                        ElseIf _NazwaPola = "SrT_Opis".Trim.ToUpper Then
                            srTrw.Opis = _Element(2).ToString.Trim
                        End If

                    Next

                    ' Saving happens only after every pair has been applied, so an exception from
                    ' any assignment skips the save entirely.
                    Sesja.Save()

                    ' The logout runs before the result is built, on both the success path and the
                    ' Catch path.
                    Wylogowanie_Z_Optimy(_form)
                    _Wynik = Return_OK()

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    ' The exception text is returned to the caller inside the error result.
                    _Wynik = Return_Blad(ex.Message)
                End Try

            Else
                ' No logout happens on this path, because the login did not succeed.
                _Wynik = _Logowanie
            End If

        Else
            ' The fixed message "Sesja wygasła." is the only feedback returned for an expired
            ' session.
            _Wynik = Return_Blad("Sesja wygasła.")
        End If

        ' This is the single exit point, so every branch above sets _Wynik.
        Return _Wynik

    End Function

End Module

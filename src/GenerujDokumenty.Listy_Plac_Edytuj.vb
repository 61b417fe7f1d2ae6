' Edits an existing payroll list identified by its ID, taking field values from a JSON string and
' returning a result text. It first checks the session key, then decodes the JSON into name/value
' pairs and logs in through Logowanie_Do_Optimy. Next it loads the list, applies each recognised
' non-empty field, and saves the session once. Logout happens on both success and failure.
Imports System.Collections
Partial Module GenerujDokumenty

#Region "Listy plac"
    Public Function edytuj_liste_plac(ByVal _LPL_LplId As Integer, _
    ByVal _JSON As String, _
    ByVal _Funkcja_Wolajaca As String, _
    ByVal _form As Object, _
    ByVal _KEY As String) As String


        ' Logging happens before the session check, so calls with an expired key are recorded too.
        Module1._writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)
        Dim wynik As String = ""
        If Czy_Sessja_Aktywna(_KEY) = True Then
            ' Each decoded element is read with index 1 as the field name and index 2 as the
            ' value.
            Dim dane_naglowek As ArrayList = Module1.dekoduj_dane(_JSON)
            ' Any login result other than _Odp_OK is passed back to the caller unchanged in the
            ' Else branch.
            Dim Wynik_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If Wynik_Logowania = _Odp_OK Then
                Try
                    Dim ListyPlac As CDNWypb.ListyPlac = Sesja.CreateObject("CDNWyplaty.ListyPlac")
                    Dim ListaPlac As CDNWypb.ListaPlac = ListyPlac.Item("LPL_LplId=" & _LPL_LplId.ToString)

                    ' Fields are applied in JSON order. Names not listed below fall to Case Else
                    ' and are ignored, and empty values are skipped, so a field cannot be cleared
                    ' by sending an empty string.
                    For Each pole As Object In dane_naglowek

                        ' Matching is trimmed and case-insensitive: " lpl_nazwa " becomes
                        ' "LPL_NAZWA", which equals "LPL_Nazwa".Trim.ToUpper.
                        Select Case pole(1).ToString.Trim.ToUpper

                            Case "LPL_DzlId".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ' A value that is not an integer throws here. The Catch then
                                    ' returns the error and Sesja.Save is never reached.
                                    Dim dzlId As Integer = Integer.Parse(pole(2).ToString.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                                    ListaPlac.Dzial = Sesja.CreateObject("CDNPrac.Dzialy").Item("DZL_DzlId=" & dzlId.ToString(Globalization.CultureInfo.InvariantCulture))
                                End If

                            Case "LPL_Tryb".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.Tryb = pole(2).ToString.Trim
                                End If

                            Case "LPL_ParentId".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.ParentId = pole(2).ToString.Trim
                                End If

                            Case "LPL_DataOd".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.Okres.Od = pole(2).ToString.Trim
                                End If

                            Case "LPL_DataDo".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.Okres.Do = pole(2).ToString.Trim
                                End If

                            Case "LPL_DataDok".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.DataDok = pole(2).ToString.Trim
                                End If

                            Case "LPL_Nazwa".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.Nazwa = pole(2).ToString.Trim
                                End If

                            Case "LPL_DataDanych".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.DataDanych = pole(2).ToString.Trim
                                End If

                            Case "LPL_MiesiecyWstecz".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.MiesiecyWstecz = pole(2).ToString.Trim
                                End If

                            Case "LPL_Symbol".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.Symbol = pole(2).ToString.Trim
                                    ' The symbol also selects the document definition by the same
                                    ' text. Single quotes are doubled for the filter, so O'X
                                    ' becomes 'O''X'.
                                    ListaPlac.DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Symbol='" & pole(2).ToString.Trim.Replace("'", "''") & "'")
                                End If

                            Case "LPL_Oddelegowani".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.Oddelegowani = pole(2).ToString.Trim
                                End If

                            Case "LPL_Tymczasowi".Trim.ToUpper
                                If pole(2).ToString.Trim = "" Then
                                Else
                                    ListaPlac.Tymczasowi = pole(2).ToString.Trim
                                End If

                            Case Else


                        End Select
                    Next

                    ' All field changes are saved together in one call after the loop.
                    Sesja.Save()

                    Wylogowanie_Z_Optimy(_form)

                    ' The reply carries the edited list's ID, for example {"LPL_LplId":15}.
                    wynik = Module1.Return_OK_Tekst("{""LPL_LplId"":" & ListaPlac.ID & "}")

                Catch ex As Exception
                    ' Logging out here too keeps a failed edit from leaving the login open; the
                    ' exception message becomes the error text.
                    Wylogowanie_Z_Optimy(_form)
                    wynik = Module1.Return_Blad(ex.Message)
                End Try

            Else
                wynik = Wynik_Logowania
            End If
        Else
            ' With an expired session, neither decoding nor login is attempted.
            wynik = Module1.Return_Blad("Sesja wygasła.")
        End If

        edytuj_liste_plac = wynik
    End Function

#End Region
End Module

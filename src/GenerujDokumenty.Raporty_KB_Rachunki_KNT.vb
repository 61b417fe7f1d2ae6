' Changes and deletes report records reached through the shared `Sesja` object, and adds a bank
' account to a contractor through a stored procedure on the local database. Every function first
' checks `_KEY` with `Czy_Sessja_Aktywna` and returns an error text if the session has expired.
' The two report functions then log in, work through `Sesja`, call `Sesja.Save` and log out on
' both success and failure. All results are strings built by `Return_OK`, `Return_OK_Tekst` or
' `Return_Blad`.
Partial Module GenerujDokumenty

    Public Function edytuj_raport_KB(_BRp_BRpID As Integer, _JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        If Czy_Sessja_Aktywna(_KEY) Then

            Dim ArrayLista_dane As ArrayList
            ' Each decoded element is read by index: (1) is the field name and (2) is its value.
            ArrayLista_dane = dekoduj_dane(_JSON)

            Dim ret As String
            ret = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If ret = _Odp_OK Then

                Try
                    Dim RaportyKB As OP_KASBOLib.RaportyKB
                    RaportyKB = Sesja.CreateObject("CDN.RaportyKB")

                    Dim RaportKB As OP_KASBOLib.RaportKB
                    ' The report is looked up by a filter text, such as "BRp_BRpID=15" for id 15.
                    RaportKB = RaportyKB.Item("BRp_BRpID=" & _BRp_BRpID)

                    For Each el_pola As Object In ArrayLista_dane
                        ' Field names match after trimming and upper-casing, so case does not
                        ' matter. Names not listed below are ignored, and an empty value leaves
                        ' the property unchanged, so a field cannot be cleared this way.
                        Select Case el_pola(1).ToString.Trim.ToUpper
                            Case "BRp_BRaID".Trim.ToUpper
                                If el_pola(2).ToString.Trim <> "" Then
                                    ' The account id is parsed with the invariant culture. Text
                                    ' that is not an integer throws, which skips `Save` and
                                    ' returns the error from the Catch.
                                    Dim BRa_BRaID As Integer = Integer.Parse(el_pola(2).ToString.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                                    RaportKB.Rachunek = Sesja.CreateObject("CDN.Rachunki").Item("BRa_BRaID=" & BRa_BRaID)
                                End If

                            Case "BRp_NumerObcy".Trim.ToUpper
                                If el_pola(2).ToString.Trim <> "" Then
                                    RaportKB.NumerObcy = el_pola(2).ToString.Trim
                                End If

                            Case "BRp_DataDok".Trim.ToUpper
                                If el_pola(2).ToString.Trim <> "" Then
                                    ' Dates go to the object as trimmed strings, and the object's
                                    ' property does the conversion.
                                    RaportKB.DataOtw = el_pola(2).ToString.Trim
                                End If

                            Case "BRp_DataZam".Trim.ToUpper
                                If el_pola(2).ToString.Trim <> "" Then
                                    RaportKB.DataZam = el_pola(2).ToString.Trim
                                End If

                            Case "BRp_Zamkniety".Trim.ToUpper
                                If el_pola(2).ToString.Trim <> "" Then
                                    RaportKB.Zamkniety = el_pola(2).ToString.Trim
                                End If

                        End Select
                    Next

                    ' Saving comes after all fields are set, so a failure on any field saves none
                    ' of them.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    ' The reply carries the report's id as JSON, for example {"BRp_BRpID":15}.
                    edytuj_raport_KB = Return_OK_Tekst("{""BRp_BRpID"":" & RaportKB.ID & "}")

                Catch ex As Exception
                    ' Logging out here as well keeps the login from staying open after an error.
                    Wylogowanie_Z_Optimy(_form)
                    edytuj_raport_KB = Return_Blad(ex.Message)
                End Try

            Else
                ' `ret` is the login's own error text and is passed back unchanged.
                edytuj_raport_KB = ret
            End If

        Else
            edytuj_raport_KB = Return_Blad("Sesja wygasła.")
        End If

    End Function

    Public Function usun_raport_KB(_BRp_BRpID As Integer, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        If Czy_Sessja_Aktywna(_KEY) Then

            Dim ret As String
            ret = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If ret = _Odp_OK Then

                Try
                    Dim RaportyKB As OP_KASBOLib.RaportyKB
                    RaportyKB = Sesja.CreateObject("CDN.RaportyKB")

                    ' Deletion uses the same filter form as the lookup in `edytuj_raport_KB`.
                    RaportyKB.Delete("BRp_BRpID=" & _BRp_BRpID)

                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)

                    usun_raport_KB = Return_OK()

                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    usun_raport_KB = Return_Blad(ex.Message)
                End Try

            Else
                usun_raport_KB = ret
            End If

        Else
            usun_raport_KB = Return_Blad("Sesja wygasła.")
        End If

    End Function

    Public Function dodaj_rachunek_KNT(_KntID As Integer, _Fpl_Nazwa As String, _BNa_Numer As String, _Opis As String, _RachunekNr As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        _writeFileLOG(_Funkcja_Wolajaca & " (_KntID = " & _KntID & ", _Fpl_Nazwa = " & _Fpl_Nazwa & ", _BNa_Numer = " & _BNa_Numer & ", _Opis = " & _Opis & ", _RachunekNr = " & _RachunekNr & " )", _form)

        ' Unlike the report functions, this one does not log in and uses local SQL only.
        If Czy_Sessja_Aktywna(_KEY) Then

            Dim nr_porzadku As Integer
            ' Finds the highest existing order number among this contractor's payment schemes.
            ' `isnull` turns "none" into 0, so the first account gets 1, and a maximum of 3 gives
            ' 4.
            Dim dt As DataTable = Tabela_Select_Local("isnull(max(Spl_LiczbaPorz),0) as Spl_LiczbaPorz", "CDN.SchematPlatnosci", "Spl_PodmiotId = " & _KntID & " and Spl_PodmiotTyp = 1", "", False, 0, 0)

            nr_porzadku = 1
            If dt.Rows.Count > 0 Then
                nr_porzadku = dt.Rows(0).Item("Spl_LiczbaPorz") + 1
            End If

            Dim sSQL As String
            sSQL = "Declare @IdParam int, @Warnings nvarchar(1000) " & vbCrLf

            ' Single quotes in the text arguments are doubled so the SQL literals stay intact,
            ' e.g. O'Neil becomes O''Neil; the two integers are inserted as they are.
            sSQL = sSQL & " exec CDN.ImportKntRach " & _KntID & " ,NULL ,NULL ,NULL ,'" & Replace(_Fpl_Nazwa, "'", "''") & "',NULL ,'" & Replace(_BNa_Numer, "'", "''") & "',NULL ,'" & Replace(_Opis, "'", "''") & "',0," & nr_porzadku & ",1,'" & Replace(_RachunekNr, "'", "''") & "',NULL ,1 ,@IdParam ,@Warnings " & vbCrLf
            sSQL = sSQL & " select @IdParam, @Warnings " & vbCrLf

            ' The selected id and warnings are not read here, so `Return_OK` follows whenever this
            ' call returns without throwing.
            Call Tabela_WykonajPolecenie_ExecuteReader_Local(sSQL, False)

            dodaj_rachunek_KNT = Return_OK()

        Else

            dodaj_rachunek_KNT = Return_Blad("Sesja wygasła.")

        End If

    End Function

End Module

' Replaces one civil-law contract of an employee with a new contract built from decoded JSON
' name/value records, using the payroll COM objects created from the module's sessions. The call
' checks the session key, decodes the JSON and logs into the payroll system. Only then does it
' delete the old contract in a second session and fill a new contract in Sesja field by field.
' Both sessions are saved after the loop. Inside the Try the login is closed whether the work
' succeeds or fails, and the result goes back as reply text from Return_OK_Tekst or Return_Blad.
Imports System.Web
Imports ADODB

Partial Module GenerujDokumenty



#Region "PracownikNowyAPI"

#Region "CDN.Pracownicy - PracownikNowyUmowa"

    ''' <summary>
    ''' Replaces a civil-law contract rather than editing it in place. The old contract is deleted
    ''' in its own session and a new one is built in Sesja from the JSON fields; both are saved once
    ''' the new one is built. Returns the reply text: the new UMW_UmwId on success, otherwise an
    ''' error.
    ''' </summary>
    Public Function edytuj_umowe_CP(ByVal _PRA_PraId As Integer, _UMW_UmwId As Integer, _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        ' The caller name and the whole raw JSON are logged before the session key is checked, so
        ' rejected calls are logged too.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        Dim json_odp As String
        ' When the key check fails, nothing is decoded, logged into or changed, and the caller
        ' gets an expired-session error.
        If Czy_Sessja_Aktywna(_KEY) = True Then
            ' Decoding happens outside the Try blocks, so an exception thrown while decoding
            ' reaches the caller directly instead of becoming an error reply.
            Dim lista_JSON As ArrayList = dekoduj_dane(_JSON)

            Dim odp_logowania_optima As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If odp_logowania_optima = _Odp_OK Then
                Try
                    ' This collection belongs to Sesja, where the new contract is built. The
                    ' employee it returns is a different object from the one loaded in the
                    ' deletion session.
                    Dim Pracownicy As CDNPrac.Pracownicy = Sesja.CreateObject("CDN.Pracownicy")
                    ' The deletion runs in a separate session. Its Save comes after the new
                    ' contract is built, so a failure before that keeps the old contract.
                    Dim SesjaUsuwania As CDNBase.AdoSession = Login.CreateSession

                    ' Employee lookup and deletion are wrapped so that any failure is rethrown
                    ' unchanged to the outer Catch, which logs out and turns it into an error
                    ' reply.
                    Try
                        Dim Pracownicy_WUsun As CDNPrac.Pracownicy = SesjaUsuwania.CreateObject("CDN.Pracownicy")

                        '------------------------------- USUWANIE UMOWY -------------------------------
                        Dim PracownikWUsun As CDNPrac.Pracownik = Pracownicy_WUsun.Item("PRA_PraId=" & _PRA_PraId)

                        Dim listaUmow_WUsun As Object = PracownikWUsun.Umowy

                        ' Both ids are integers, so the filter is plain digits, e.g. _UMW_UmwId =
                        ' 7 gives "UMW_UmwId = 7". The deletion is only pending in SesjaUsuwania
                        ' until its Save.
                        listaUmow_WUsun.delete("UMW_UmwId = " & _UMW_UmwId)

                    Catch ex As Exception
                        ' Throw without an argument keeps the original exception and its stack.
                        ' Only its Message reaches the reply.
                        Throw
                    End Try


                    ' The same _PRA_PraId filter is used again, now in Sesja, because the new
                    ' contract must be attached to this session's copy of the employee.
                    Dim Pracownik As CDNPrac.Pracownik = Pracownicy.Item("PRA_PraId=" & _PRA_PraId)

                    ' AddNew on this list creates the blank contract that the loop fills. Fields
                    ' not present in the JSON are not copied from the deleted contract by this
                    ' code.
                    Dim listaUmow As Object = Pracownik.Umowy

                    '';''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '    BLOK DODAWANIA POSZCZEGÓLNYCH UMOW
                    '';''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Dim Umowa As CDNPrac.Umowa = listaUmow.AddNew


                    ' Each record is read with index 1 as the column name and index 2 as the
                    ' value. Records are applied in order, so a column that appears twice ends
                    ' with its later non-blank value.
                    For Each Rekord In lista_JSON
                        ' Matching is case- and space-insensitive because both sides are trimmed
                        ' and uppercased, e.g. " umw_dataod " becomes "UMW_DATAOD" and matches the
                        ' UMW_DataOd branch.
                        Dim column_name As String = Rekord(1).ToString.Trim.ToUpper

                        ' Every branch skips blank or whitespace-only values. Such a value leaves
                        ' the property as the new contract has it rather than clearing it.
                        If column_name = "UMW_DzlId".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' The id is assigned as trimmed text, and conversion is left to
                                ' the COM property. Unlike the lookups below, it is not parsed
                                ' here.
                                Umowa.DzlId = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_TwpId".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' The value must parse as an integer under invariant culture. For
                                ' example, "12" gives the filter "TWP_TwpId = 12". A non-numeric
                                ' value throws and ends the whole call with an error reply via the
                                ' outer Catch.
                                Umowa.Skladnik.TypSkladnika = Sesja.CreateObject("CDNPlCfg.TypySkladnikow").item("TWP_TwpId = " & Integer.Parse(Rekord(2).ToString.Trim, System.Globalization.CultureInfo.InvariantCulture))

                            End If

                        ElseIf column_name = "UMW_TumId".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' Only this lookup has its own Try. A bad number or a failed
                                ' lookup is silently ignored, TumId stays unset by this code, and
                                ' the loop goes on.
                                Try
                                    Dim TytulUmowy As CDNSlow.TytUmowyColl = Sesja.CreateObject("CDN.TytUmowyColl")
                                    Umowa.TumId = TytulUmowy.Item("TUM_TumId = " & Integer.Parse(Rekord(2).ToString.Trim, System.Globalization.CultureInfo.InvariantCulture))
                                Catch ex As Exception
                                End Try
                            End If


                        ElseIf column_name = "UMW_TyuId".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' The insurance type is fetched by TYU_TyuId and stored on the
                                ' contract's Ubezp object, not on the contract itself.
                                Umowa.Ubezp.TyUb4 = Sesja.CreateObject("CDN.TyUb4Coll").Item("TYU_TyuId = " & Integer.Parse(Rekord(2).ToString.Trim, System.Globalization.CultureInfo.InvariantCulture))
                            End If

                        ElseIf column_name = "UMW_ListaPlacSymbol".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' Although the column is named as a symbol, its value is parsed as
                                ' a numeric document-definition id. The object found by DDf_DDfID
                                ' is what gets assigned.
                                Umowa.ListaPlacSymbol = Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_DDfID = " & Integer.Parse(Rekord(2).ToString.Trim, System.Globalization.CultureInfo.InvariantCulture))
                            End If

                        ElseIf column_name = "UMW_DataOd".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' Start and end dates are handed over as trimmed text. Any date
                                ' format conversion or validation happens in the COM object, not
                                ' here.
                                Umowa.Okres.Od = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_DataDo".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Okres.Do = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Tytul".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Tytul = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Wartosc".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Wartosc = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Rodzaj".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Rodzaj = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Splacono".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Splacono = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_WgBrutto".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.WgBrutto = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestZUS".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.JestZUS = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Brutto".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Brutto = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Fis".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' The JSON key UMW_Fis is mapped to the property FIS.
                                Umowa.FIS = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Zus".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.ZUS = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_PomnZUS".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.PomnZUS = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_StawkaPodatku".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.StawkaPodatku = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_KosztyKwota".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.KosztyKwota = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_KosztyProc".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' The JSON key UMW_KosztyProc is mapped to the property
                                ' KosztyProcent, so the names differ.
                                Umowa.KosztyProcent = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ZusOd".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ZusOd = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestEmerytal".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestEmerytal = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestRentowe".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestRentowe = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestChorobowe".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestChorobowe = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestWypad".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestWypad = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_EmerOd".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.EmerOd = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_EmerDo".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.EmerDo = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_RentOd".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.RentOd = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_RentDo".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.RentDo = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ChorOd".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ChorOd = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ChorDo".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ChorDo = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_WypadDo".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.WypadDo = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_EmerKod".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.EmerKod = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_RentKod".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.RentKod = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ChorKod".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ChorKod = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_WypadKod".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.WypadKod = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ZdrowOd".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ZdrowOd = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ZdrowDobrOd".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ZdrowDobrOd = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ZdrowDo".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ZdrowDo = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ZdrowKwotaPierwSkl".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ZdrowKwotaPierwSkl = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_ZdrowKod".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.ZdrowKod = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestDobrEmerytal".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestDobrEmerytal = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestDobrRentowe".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestDobrRentowe = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestDobrChorobowe".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestDobrChorobowe = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_JestDobrZdrow".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.JestDobrZdrow = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_OgraniczSklZdrow".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Ubezp.OgraniczSklZdrow = Rekord(2).ToString.Trim
                            End If


                        ElseIf column_name = "UMW_KwotaNastWyp".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' The mapping returns to the contract itself for this field,
                                ' Splacona, Symbol and Opis.
                                Umowa.KwotaNastWyp = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Splacona".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Splacona = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Symbol".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Symbol = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_Opis".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                Umowa.Opis = Rekord(2).ToString.Trim
                            End If

                        ElseIf column_name = "UMW_NaliczajFundusze".Trim.ToUpper Then
                            If Rekord(2).ToString.Trim <> "" Then
                                ' This is the last recognised column. It is an insurance-level
                                ' setting again, so it goes to Ubezp.
                                Umowa.Ubezp.NaliczajFundusze = Rekord(2).ToString.Trim
                            End If


                        Else
                            ' Unrecognised column names are ignored without error. The value read
                            ' here is not used.
                            Dim message As String = Rekord(2).ToString.Trim

                        End If

                    Next Rekord


                    ' The deletion is saved first, then the new contract.
                    SesjaUsuwania.Save()
                    ' A failure in this Save lands in the outer Catch after the deletion session
                    ' has already been saved.
                    Sesja.Save()

                    ' The logout happens before the reply is built, so the contract's ID is read
                    ' after the logout.
                    Wylogowanie_Z_Optimy(_form)

                    ' The reply carries only the new id, e.g. Umowa.ID = 42 gives the text
                    ' {"UMW_UmwId":42}, which is passed to Return_OK_Tekst.
                    json_odp = Return_OK_Tekst("{""UMW_UmwId"":" & Umowa.ID & "}")
                Catch ex As Exception
                    ' The error path logs out as well, so a failed lookup, deletion or save does
                    ' not leave the payroll login open.
                    Wylogowanie_Z_Optimy(_form)
                    ' Only the exception message is returned.
                    json_odp = Return_Blad(ex.Message)
                End Try
            Else
                json_odp = odp_logowania_optima 'jezeli bład to zwraca informacje z jakim błedem
            End If
        Else
            ' The session-expired reply is built without any login or logout.
            json_odp = Return_Blad("Sesja wygasła.")
        End If

        ' The result is whatever reply text the branch above produced: success, login reply or
        ' error.
        Return json_odp
    End Function
#End Region


#End Region

End Module

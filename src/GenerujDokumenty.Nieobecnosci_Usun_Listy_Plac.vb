' Deletes an absence record or a payroll list by its ID, and creates a new payroll list from
' JSON-decoded parameters, all through COM business objects obtained from the shared session
' object Sesja. Each function checks the key with Czy_Sessja_Aktywna, logs in with
' Logowanie_Do_Optimy, works on objects created from Sesja, commits with Sesja.Save and then logs
' out with Wylogowanie_Z_Optimy. Once login has succeeded, logout runs on both the success path
' and the exception path, so an error does not leave the login open. Results are strings from
' Return_OK, Return_OK_Tekst or Return_Blad, or the login reply passed back unchanged.
Imports System.Collections
Imports System.Data.SqlClient
Imports CDNBase
Imports ADODB
Imports ADODB.ObjectStateEnum
Imports System.Runtime.InteropServices

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Removes the absence whose PNB_PnbId equals the argument; the filter is built by
    ''' concatenation, so an ID of 42 gives "PNB_PnbId=42". An inactive key returns an
    ''' expired-session error without logging in.
    ''' </summary>
    Function usun_nieobecnosc(_PNB_PnbId As Integer,
                    _Funkcja_Wolajaca As String,
                    _form As Object,
                    _KEY As String) As String

        Dim odp As String
        If Czy_Sessja_Aktywna(_KEY) = True Then
            'Logowanie do OPTIMY:
            odp = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            ' Any login reply other than _Odp_OK is returned as-is, and no logout is attempted
            ' because no login took place.
            If odp = _Odp_OK Then
                '---------------------------------------------------------------------------------------------
                Try
                    Dim nieo As OP_KALBLib.NieobecnosciServ
                    nieo = Sesja.CreateObject("CDN.Nieobecnosci")
                    nieo.Delete("PNB_PnbId=" & _PNB_PnbId)
                    ' Save commits the deletion; if Delete or Save throws, control goes to Catch,
                    ' which still logs out before returning the exception message.
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    '---------------------------------------------------------------------------------------------
                    Return Return_OK()
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Same check, login, delete, save and logout sequence as usun_nieobecnosc, applied to the
    ''' payroll-list collection with the filter "LPL_LplId=&lt;id&gt;".
    ''' </summary>
    Function usun_liste_plac(_LPL_LplId As Integer,
                    _Funkcja_Wolajaca As String,
                    _form As Object,
                    _KEY As String) As String

        Dim odp As String
        If Czy_Sessja_Aktywna(_KEY) = True Then
            'Logowanie do OPTIMY:
            odp = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If odp = _Odp_OK Then
                '---------------------------------------------------------------------------------------------
                Try
                    Dim LPL As CDNWypb.ListyPlac
                    LPL = Sesja.CreateObject("CDNWyplaty.ListyPlac")
                    LPL.Delete("LPL_LplId=" & _LPL_LplId)
                    Sesja.Save()
                    Wylogowanie_Z_Optimy(_form)
                    '---------------------------------------------------------------------------------------------
                    Return Return_OK()
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

    ''' <summary>
    ''' Builds one new payroll list from name/value pairs in _JSON and returns its ID as JSON; the
    ''' raw input is logged first, before the key is checked.
    ''' </summary>
    Function dodaj_liste_plac(_JSON As String,
                    _Funkcja_Wolajaca As String,
                    _form As Object,
                    _KEY As String) As String


        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        Dim odp As String
        If Czy_Sessja_Aktywna(_KEY) = True Then
            'Pobieram dane :
            Dim lista_parametrow As ArrayList = dekoduj_dane(_JSON)
            'Logowanie do OPTIMY:
            odp = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If odp = _Odp_OK Then
                '---------------------------------------------------------------------------------------------
                Try

                    'Tworzę obiekt ListPlac
                    Dim Obiekt_ListaPlac As CDNWypb.ListyPlac
                    Dim ListaPlac As CDNWypb.ListaPlac
                    Obiekt_ListaPlac = Sesja.CreateObject("CDNWyplaty.ListyPlac")
                    ' AddNew gives a fresh list whose fields are then filled only from the pairs
                    ' supplied.
                    ListaPlac = Obiekt_ListaPlac.AddNew()
                    ' Each element holds the field name at index 1 and the value at index 2; names
                    ' are trimmed and upper-cased, so " lpl_nazwa " matches LPL_Nazwa. Unknown
                    ' names are ignored, blank values leave the field as AddNew set it, and a
                    ' repeated name overwrites the earlier value.
                    For Each element In lista_parametrow
                        Select Case element(1).ToString.Trim.ToUpper
                            Case "LPL_DzlId".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ' The department is looked up by numeric ID; non-numeric text
                                    ' makes CInt throw, which ends in Catch with logout.
                                    ListaPlac.Dzial = Sesja.CreateObject("CDNPrac.Dzialy").item("DZL_DzlId=" & CInt(element(2).ToString.Trim))
                                End If
                            Case "LPL_Tryb".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.Tryb = element(2).ToString.Trim
                                End If
                            Case "LPL_ParentId".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.ParentId = element(2).ToString.Trim
                                End If
                            Case "LPL_DataOd".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ' CType parses the date text using the current culture, so the
                                    ' accepted format depends on the machine's regional settings.
                                    ListaPlac.Okres.Od = CType(element(2).ToString.Trim, Date)
                                End If
                            Case "LPL_DataDo".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.Okres.Do = CType(element(2).ToString.Trim, Date)
                                End If
                            Case "LPL_DataDok".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.DataDok = CType(element(2).ToString.Trim, Date)
                                End If
                            Case "LPL_Nazwa".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.Nazwa = element(2).ToString.Trim
                                End If
                            Case "LPL_DataDanych".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.DataDanych = CType(element(2).ToString.Trim, Date)
                                End If
                            Case "LPL_MiesiecyWstecz".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.MiesiecyWstecz = CInt(element(2).ToString.Trim)
                                End If
                            Case "LPL_Symbol".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.Symbol = element(2).ToString.Trim
                                    ' The symbol also selects the document definition with the
                                    ' same DDf_Symbol; single quotes are doubled, so A'B becomes
                                    ' 'A''B' inside the filter.
                                    ListaPlac.DefinicjaDokumentu = Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol='" & element(2).ToString.Trim.Replace("'", "''") & "'")
                                End If
                            Case "LPL_Oddelegowani".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.Oddelegowani = element(2).ToString.Trim
                                End If
                            Case "LPL_Tymczasowi".Trim.ToUpper
                                If element(2).ToString.Trim <> "" Then
                                    ListaPlac.Tymczasowi = element(2).ToString.Trim
                                End If

                        End Select
                    Next
                    ' Save commits the new list together with every field set in the loop.
                    Sesja.Save()
                    ' ListaPlac.ID is read after Save, so the reply, e.g. {"LPL_LplId":17},
                    ' carries the ID as it stands after saving.
                    Wylogowanie_Z_Optimy(_form)
                    '---------------------------------------------------------------------------------------------
                    Return Return_OK_Tekst("{""LPL_LplId"":" & ListaPlac.ID &
                                           "}")
                Catch ex As Exception
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return odp
            End If
        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

End Module

' Edits one existing absence record chosen by its id, applying field/value pairs decoded from a
' JSON string. Control passes through Czy_Sessja_Aktywna, then dekoduj_dane, then
' Logowanie_Do_Optimy, and only then through the shared Sesja object. The absence is loaded once
' to find its employee, then loaded again through that employee's working-time collection, and
' only that second copy is edited. Blank values are skipped, so only the fields that are supplied
' change. Sesja.Save is called before Wylogowanie_Z_Optimy, and every path that logs in also logs
' out.
Imports System.Collections
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Partial Module GenerujDokumenty

    ' ----------------------------------------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------------------------------------

    ' ----------------------------------------------------------------------------------------------------------
    ' ------------------------------------ NIEOBECNOSCI --------------------------------------------------------
    ' ----------------------------------------------------------------------------------------------------------

    Function edytuj_nieobecnosc(ByVal _PNB_PnbId As Integer, ByVal _JSON As String, ByVal _Funkcja_Wolajaca As String, ByVal _form As Object, ByVal _KEY As String) As String
        ' The caller's name and the raw JSON are logged before the session check, so rejected
        ' requests are recorded too.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        ' -----------------------------------------------------------------------------------------------------------------------
        If Czy_Sessja_Aktywna(_KEY) = True Then
            ' -----------------------------------------------------------------------------------------------------------------------
            Dim tab_dec As ArrayList = dekoduj_dane(_JSON)
            ' --------------------
            Dim Wynik_Logowania As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            ' Any login result other than _Odp_OK is returned to the caller unchanged by the Else
            ' branch, and no data is touched.
            If Wynik_Logowania = _Odp_OK Then
                ' --------------------
                Try
                    ' This is untyped, so it is late-bound. It holds the employee id read from the
                    ' absence's period recordset.
                    Dim PNB_PraId_Edytowane
                    ' This first lookup is used only to find which employee owns the absence. Its
                    ' Nieobecnosc object is never modified.
                    Dim _Nieobecnosci As OP_KALBLib.NieobecnosciServ = Sesja.CreateObject("CDN.Nieobecnosci")
                    ' The filter is built by concatenation, so id 57 gives "PNB_PnbId=57".
                    Dim Nieobecnosc As OP_KALBLib.Nieobecnosc = _Nieobecnosci.Item("PNB_PnbId=" & _PNB_PnbId)

                    ' numer pracownika, ktoremu chcemy wystawic nieobecnosc ("nasz" numer pracownika)
                    Dim _Okres = Nieobecnosc.Okres
                    Dim _Rekord_ADO_Okres = _Okres.Recordset
                    ' The employee id comes from the PNB_PraId column of the ADO recordset behind
                    ' the absence's Okres object.
                    PNB_PraId_Edytowane = _Rekord_ADO_Okres.Fields("PNB_PraId").Value

                    ' The filter has the form "PRA_PraId = " followed by the id read above, for
                    ' example "PRA_PraId = 12".
                    Dim Pracownik = Sesja.CreateObject("CDN.Pracownicy").Item("PRA_PraId = " & PNB_PraId_Edytowane)
                    Dim czas_pracy = Pracownik.CzasPracy
                    Dim Nieobecnosci = czas_pracy.Nieobecnosci


                    ' The same absence id is looked up again inside the employee's
                    ' CzasPracy.Nieobecnosci. Every setter below, and the ID returned at the end,
                    ' use this object.
                    Dim _Nieobecnosc As OP_KALBLib.Nieobecnosc = Nieobecnosci.Item("PNB_PnbId=" & _PNB_PnbId)
                    ' Each decoded row is read by index: wiersz(1) is the field name and wiersz(2)
                    ' is the value. Names that match no Case are ignored without error.
                    For Each wiersz In tab_dec
                        ' The name is trimmed and uppercased, and each label is uppercased the
                        ' same way. So " pnb_opis " matches PNB_Opis.
                        Select Case wiersz(1).ToString.Trim.ToUpper
                            Case "PNB_TyuId".Trim.ToUpper
                                ' The type id is trimmed, converted with CInt and resolved through
                                ' TyUb4Coll. A non-numeric value throws, and the Catch then logs
                                ' out and returns the error.
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.TyUb4 = Sesja.CreateObject("CDN.TyUb4Coll").Item("TYU_TyuId = " & CInt(wiersz(2).ToString.Trim))
                            Case "PNB_Tryb".Trim.ToUpper
                                ' Like every field below, the value is applied as a trimmed string
                                ' only when it is not blank. An empty or whitespace-only value
                                ' leaves the property as it was, so a field cannot be cleared this
                                ' way.
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Tryb = wiersz(2).ToString.Trim
                            Case "PNB_NaPodstPoprzNB".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.NaPodstPoprzNB = wiersz(2).ToString.Trim
                            Case "PNB_OkresOd".Trim.ToUpper
                                ' This writes the start date onto the period of the edited
                                ' absence. The start and end are applied in whatever order their
                                ' rows appear in the decoded data.
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Okres.Od = wiersz(2).ToString.Trim
                            Case "PNB_Seria".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Seria = wiersz(2).ToString.Trim
                            Case "PNB_Numer".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Numer = wiersz(2).ToString.Trim
                            Case "PNB_OkresDo".Trim.ToUpper
                                ' This writes the end date onto the same Okres object that
                                ' PNB_OkresOd changes.
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Okres.Do = wiersz(2).ToString.Trim
                            Case "PNB_Opis".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Opis = wiersz(2).ToString.Trim
                            Case "PNB_RozliczWDniu".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.RozliczWDniu = wiersz(2).ToString.Trim
                            Case "PNB_RozliczData".Trim.ToUpper
                                ' This is applied only when supplied. It is independent of
                                ' PNB_RozliczWDniu, which has its own row.
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.RozliczData = wiersz(2).ToString.Trim
                            Case "PNB_KodNieobecnosci".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.KodNieobecnosci = wiersz(2).ToString.Trim
                            Case "PNB_ZwolnWystawione".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.ZwolnWystawione = wiersz(2).ToString.Trim
                            Case "PNB_ZwolnDostarczone".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.ZwolnDostarczone = wiersz(2).ToString.Trim
                            Case "PNB_PomnZasilek".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.PomnZasilek = wiersz(2).ToString.Trim
                            Case "PNB_PrzedluzenieOZ".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.PrzedluzenieOZ = wiersz(2).ToString.Trim
                            Case "PNB_KontynuacjaOZ".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.KontynuacjaOZ = wiersz(2).ToString.Trim
                            Case "PNB_PierwszyDzienChor".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.PierwszyDzienChor = wiersz(2).ToString.Trim
                            Case "PNB_UrlopNaZadanie".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.UrlopNaZadanie = wiersz(2).ToString.Trim
                            Case "PNB_Przyczyna".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Przyczyna = wiersz(2).ToString.Trim
                            Case "PNB_DniPracy".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.DniPracy = wiersz(2).ToString.Trim
                            Case "PNB_DniKalend".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.DniKalend = wiersz(2).ToString.Trim
                            Case "PNB_Calodzienna".Trim.ToUpper
                                ' This is set from its own row only. Nothing here ties it to
                                ' PNB_Godz or to the day counts.
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Calodzienna = wiersz(2).ToString.Trim
                            Case "PNB_Godz".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.Godz = wiersz(2).ToString.Trim
                            Case "PNB_WymiarL".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.WymiarL = wiersz(2).ToString.Trim
                            Case "PNB_WymiarM".Trim.ToUpper
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.WymiarM = wiersz(2).ToString.Trim
                            Case "PNB_ZlecZasilekPIT".Trim.ToUpper
                                ' This is the last recognised field. Any later names fall through
                                ' the Select.
                                If wiersz(2).ToString.Trim <> "" Then _Nieobecnosc.ZlecZasilekPIT = wiersz(2).ToString.Trim
                        End Select
                    Next
                    ' All the assignments are saved together here. If a setter throws partway
                    ' through the loop, this line is not reached. The result text then has the
                    ' form {"PNB_PnbId":57}, built from the edited object's ID.
                    Sesja.Save()
                    ' zabezpieczenie przed brakiem // oproznianie '
                    Wylogowanie_Z_Optimy(_form)
                    ' ------------------------------------------------------------------------------------------------
                    Return (Return_OK_Tekst("{""PNB_PnbId"":" & _Nieobecnosc.ID & "}"))
                    ' ------------------------------------------------------------------------------------------------
                Catch ex As Exception
                    ' The logout is repeated in the Catch so that the session is closed on the
                    ' error path as well as on success.
                    Wylogowanie_Z_Optimy(_form)
                    ' Only the exception message is passed to Return_Blad.
                    Return (Return_Blad(ex.Message))
                End Try
                ' -----------------------------------------------------------------------------------------------------------------------
            Else
                ' -----------------------------------------------------------------------------------------------------------------------
                Return (Wynik_Logowania)
                ' -----------------------------------------------------------------------------------------------------------------------
            End If
            ' -----------------------------------------------------------------------------------------------------------------------
        Else
            ' -----------------------------------------------------------------------------------------------------------------------
            Return (Return_Blad("Sesja wygasła."))
            ' -----------------------------------------------------------------------------------------------------------------------
        End If
        ' -----------------------------------------------------------------------------------------------------------------------
    End Function

End Module

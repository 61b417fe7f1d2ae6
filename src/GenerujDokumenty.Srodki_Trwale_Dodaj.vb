' Turns a JSON list of named field values into one new SrodekTrwaly record and saves it through
' the shared Sesja object, answering with a JSON reply that carries the new record's ID or an
' error text. dodaj_srodek_trwaly logs the raw request and checks the session key. It then decodes
' the JSON into name/value pairs and calls Logowanie_Do_Optimy. Next it creates the SrodkiTrwale
' collection, adds one item, copies each recognised pair onto it, and calls Sesja.Save. Every path
' that got past the login calls Wylogowanie_Z_Optimy before returning, whether it succeeds or
' fails.
Imports System
Imports System.Linq.Enumerable
Imports System.Net.Mail
Imports System.Net.Json


Imports Microsoft.Win32

Imports ADODB

Imports System.Globalization.CultureInfo

Partial Module GenerujDokumenty

    ''' <summary>
    ''' Returns a reply string from Return_OK_Tekst or Return_Blad, or the login reply unchanged.
    ''' _KEY only gates access, while _Funkcja_Wolajaca and _form are passed on for logging and for
    ''' login and logout.
    ''' </summary>
    Function dodaj_srodek_trwaly(_JSON As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        'przykład: [{"SrT_Lp":"",
        '            "SrT_Typ":"3",
        '            "SrT_Grupa":"K",
        '            "SrT_Symbol":"NST000",
        '            "SrT_Nazwa":"Szkoła",
        '            "SrT_DataZak":"2014-01-01",
        '            "SrT_DataPrz":"2014-02-01",
        '            "SrT_DataAmo":"",
        '            "SrT_DataUmo":"",
        '            "SrT_KatID":"",
        '            "SrT_Kategoria":"Budowle, budynki i lokale",
        '            "SrT_KRST":"",
        '            "SrT_NrInwent":"N0000001",
        '            "SrT_WartoscBilan":"31000000",
        '            "SrT_WartoscKoszt":"11597",
        '            "SrT_Bilansowa":"1",
        '            "SrT_UlgaInwestyc":"0",
        '            "SrT_Metoda":"1",
        '            "SrT_MetodaBil":"1",
        '            "SrT_Stawka":"2",
        '            "SrT_StawkaBil":"2",
        '            "SrT_Wspolczynnik":"0",
        '            "SrT_WspolczynnikBil":"0",
        '            "SrT_Sezonowy":"0",
        '            "SrT_SezonowyBil":"0",
        '            "SrT_PrcID":"",
        '            "SrT_PrcNazwisko":"",
        '            "SrT_KontoGl":"130-10",
        '            "SrT_KontoUm":"",
        '            "SrT_KontoAmKoszt":"",
        '            "SrT_KontoAmRozn":"",
        '            "SrT_DataLikw":"",
        '            "SrT_Stan":"0",
        '            "SrT_Likwidacja":"",
        '            "SrT_LikwDokument":"",
        '            "SrT_LikwDekID":"",
        '            "SrT_Rodzaj":"0",
        '            "SrT_WZestawie":"0",
        '            "SrT_WBudowie":"1",
        '            "SrT_Opis":"",
        '            "SrT_Elem_13":"101"
        '           }]

        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON = " & _JSON & ")", _form)

        ' With an inactive key nothing is decoded and no login happens; the caller gets the "Sesja
        ' wygasła." error at the end.
        If Czy_Sessja_Aktywna(_KEY) Then
            ' Each decoded element is read below as element(1) for the field name and element(2)
            ' for its value. This call runs before the Try, so any exception it raises reaches the
            ' caller directly; no logout is needed because no login has happened yet.
            Dim _ListaParametrow As ArrayList = dekoduj_dane(_JSON)

            ' Any reply other than _Odp_OK is handed back to the caller as it stands, without a
            ' logout call.
            Dim _odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            If _odp = _Odp_OK Then
                Try
                    ' AddNew only adds the item to this collection; nothing is stored until
                    ' Sesja.Save runs after the loop.
                    Dim _SrodkiTrwale As CDNSrtb.SrodkiTrwale = Sesja.CreateObject("CDN.SrodkiTrwale")

                    Dim _SrodekTrwaly As CDNSrtb.SrodekTrwaly = _SrodkiTrwale.AddNew()

                    ' Names are trimmed and upper-cased on both sides, so "srt_nazwa" matches
                    ' "SrT_Nazwa". Names with no Case are ignored. Pairs are applied in JSON
                    ' order, so a repeated name keeps its last value.
                    For Each _element In _ListaParametrow
                        Select Case _element(1).ToString.Trim.ToUpper
                            Case "SrT_Typ".Trim.ToUpper
                                _SrodekTrwaly.Typ = _element(2).ToString.Trim
                            Case "SrT_Grupa".Trim.ToUpper
                                _SrodekTrwaly.Grupa = _element(2).ToString.Trim
                            Case "SrT_Lp".Trim.ToUpper
                            Case "SrT_VaNID".Trim.ToUpper
                                ' For this field and every other one guarded by a blank check, an
                                ' empty value leaves the property as AddNew set it. A filled value
                                ' is passed as a string and converted to the property's type on
                                ' assignment.
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.VaNId = _element(2).ToString.Trim

                            Case "SrT_Dokument".Trim.ToUpper
                                ' Plain text fields are assigned even when empty, so "" overwrites
                                ' whatever AddNew set.
                                _SrodekTrwaly.Dokument = _element(2).ToString.Trim
                            Case "SrT_DataZak".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.DataZak = _element(2).ToString.Trim
                            Case "SrT_DataPrz".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.DataPrz = _element(2).ToString.Trim
                            Case "SrT_DataAmo".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.DataAmo = _element(2).ToString.Trim
                            Case "SrT_DataUmo".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.DataUmo = _element(2).ToString.Trim
                            Case "SrT_Nazwa".Trim.ToUpper
                                _SrodekTrwaly.Nazwa1 = _element(2).ToString.Trim

                            Case "SrT_KatID".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.KatID = _element(2).ToString.Trim
                            Case "SrT_Kategoria".Trim.ToUpper
                                _SrodekTrwaly.KategoriaOpis = _element(2).ToString.Trim
                            Case "SrT_KRST".Trim.ToUpper
                                _SrodekTrwaly.KRST = _element(2).ToString.Trim
                            Case "SrT_NrInwent".Trim.ToUpper
                                _SrodekTrwaly.NrInwent = _element(2).ToString.Trim

                            Case "SrT_WartoscBilan".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.WartoscBilan = _element(2).ToString.Trim
                            Case "SrT_WartoscKoszt".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.WartoscKoszt = _element(2).ToString.Trim
                            Case "SrT_Bilansowa".Trim.ToUpper
                                ' Unlike the guarded fields, this one is always written: blank
                                ' becomes 0, and otherwise the trimmed text is used.
                                ' "SrT_Bilansowa":"" sets 0, and "1" sets "1".
                                _SrodekTrwaly.Bilansowa = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 0)
                            Case "SrT_UlgaInwestyc".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.UlgaInwestyc = _element(2).ToString.Trim
                            Case "SrT_Metoda".Trim.ToUpper
                                ' Blank falls back to 1 here and for MetodaBil, not 0. An empty
                                ' "SrT_Metoda" therefore still sets Metoda to 1.
                                _SrodekTrwaly.Metoda = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 1)
                            Case "SrT_MetodaBil".Trim.ToUpper
                                _SrodekTrwaly.MetodaBil = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 1)
                            Case "SrT_Stawka".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.Stawka = _element(2).ToString.Trim
                            Case "SrT_StawkaBil".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.StawkaBil = _element(2).ToString.Trim
                            Case "SrT_Wspolczynnik".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.Wspolczynnik = _element(2).ToString.Trim
                            Case "SrT_WspolczynnikBil".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.WspolczynnikBil = _element(2).ToString.Trim
                            Case "SrT_Sezonowy".Trim.ToUpper
                                ' Same blank-to-0 rule as Bilansowa, for both seasonal flags.
                                _SrodekTrwaly.Sezonowy = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 0)
                            Case "SrT_SezonowyBil".Trim.ToUpper
                                _SrodekTrwaly.SezonowyBil = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 0)

                            Case "SrT_PrcID".Trim.ToUpper
                            Case "SrT_PrcNazwisko".Trim.ToUpper
                            Case "SrT_KontoGl".Trim.ToUpper
                                ' Account fields are copied verbatim after trimming, so the sample
                                ' "130-10" is stored as given.
                                _SrodekTrwaly.KontoGl = _element(2).ToString.Trim
                            Case "SrT_KontoUm".Trim.ToUpper
                                _SrodekTrwaly.KontoUm = _element(2).ToString.Trim
                            Case "SrT_KontoAmKoszt".Trim.ToUpper
                                _SrodekTrwaly.KontoAmKoszt = _element(2).ToString.Trim
                            Case "SrT_KontoAmRozn".Trim.ToUpper
                                _SrodekTrwaly.KontoAmRozn = _element(2).ToString.Trim

                            Case "SrT_DataLikw".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.DataLikw = _element(2).ToString.Trim
                            Case "SrT_Stan".Trim.ToUpper
                                ' Stan, Rodzaj and WBudowie also default to 0 when blank. The
                                ' sample's "SrT_WBudowie":"1" sets it to "1".
                                _SrodekTrwaly.Stan = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 0)
                            Case "SrT_Likwidacja".Trim.ToUpper
                                _SrodekTrwaly.Likwidacja = _element(2).ToString.Trim
                            Case "SrT_LikwDokument".Trim.ToUpper
                                _SrodekTrwaly.LikwDokument = _element(2).ToString.Trim
                            Case "SrT_LikwDekID".Trim.ToUpper
                                If _element(2).ToString.Trim <> "" Then _SrodekTrwaly.LikwDekID = _element(2).ToString.Trim

                            Case "SrT_Rodzaj".Trim.ToUpper
                                _SrodekTrwaly.Rodzaj = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 0)
                            Case "SrT_WZestawie".Trim.ToUpper
                            Case "SrT_WBudowie".Trim.ToUpper
                                _SrodekTrwaly.WBudowie = IIf(_element(2).ToString.Trim <> "", _element(2).ToString.Trim, 0)
                            Case "SrT_Opis".Trim.ToUpper
                                _SrodekTrwaly.Opis = _element(2).ToString.Trim
                        End Select
                    Next

                    ' Persists the new item together with every property set above. If any
                    ' assignment or the save itself throws, control goes to the Catch.
                    Sesja.Save()

                    ' The logout comes after the save, so the session stays open for the whole
                    ' write.
                    Wylogowanie_Z_Optimy(_form)

                    ' The ID is read after the save and joined unquoted. An ID of 57 gives
                    ' {"SrT_SrTID":57}, which is wrapped by Return_OK_Tekst.
                    Return Return_OK_Tekst("{""SrT_SrTID"":" & _SrodekTrwaly.ID & "}")

                Catch ex As Exception
                    ' The Catch covers CreateObject, AddNew, every property assignment and Save.
                    ' Each failure logs out first, then returns the exception message through
                    ' Return_Blad.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try
            Else
                Return _odp
            End If

        Else
            Return Return_Blad("Sesja wygasła.")
        End If

    End Function

End Module

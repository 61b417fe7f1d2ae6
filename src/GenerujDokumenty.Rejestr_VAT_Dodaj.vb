' Builds and saves one VAT register document through the CDN COM objects of an Optima session. Its
' input is four JSON payloads of name/value rows: the header, the VAT lines, optional extra
' amounts and an optional payment schedule. The function checks the session key, logs in, and
' takes a blank document from the CDN.RejestryVat collection. It then applies each payload in
' turn, matching row names in Select Case blocks and assigning converted values to the document or
' its child objects. Login must come first because every lookup goes through the shared Sesja
' object, and Sesja.Save follows all mapping. Once logged in, each path through the Try logs out
' and returns text from Return_OK_Tekst or Return_Blad.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Security.Cryptography
Imports Microsoft.SqlServer.Server
Imports ADODB
Imports ProjectKAndIWT.JsonSerializerExternal
Imports System.Runtime.InteropServices
Imports ProjectKAndIWT
Imports System.Net.Json
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.SessionState
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb

Imports CDNBase.EnumTypes
Imports CDNBase
Imports CDNSlow.EnumTypes
Imports CDNHlmn.EnumTypes
Imports CDNPlcfg.EnumTypes
Imports CDNPrac.EnumTypes
Imports CDNHeal.EnumTypes
Imports CDNBase.Functions
Imports OP_KASBOLib
Imports CDNBase.CDNOlap
Imports CDNError.EnumTypes
Imports CDNBaza.Functions
Imports CDNSlow
Imports CDNSrtb.EnumTypes
Imports CDNHlmn
Imports CDNWypb
Imports CDNWypb.EnumTypes
Imports CDNWypb.Functions
Imports CDNRVAT.EnumTypes
Imports CDNRVAT.Functions
Imports CDNKPR.EnumTypes
Imports CDNKPRR.EnumTypes
Imports CDNDeklaracje.Functions
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports CDNHeal2

Partial Module GenerujDokumenty

    ''' <param name="_JSON_Nag">Nagłówek rozrachunku VAT, reprezentowany jako JSON.</param>
    ''' <param name="_JSON_Elem">Lista elementów rozrachunku VAT, reprezentowana jako JSON.</param>
    ''' <param name="_Funkcja_Wolajaca">Identyfikator funkcji która wołą, wykorzystywane podczas logowania.</param>
    ''' <param name="_form">Referencja do formularza.</param>
    ''' <param name="_KEY">Klucz sesji, identyfikuje użytkownika aplikacji WebAPI</param>
    Public Function dodaj_zapis_VAT(_JSON_Nag As String, _JSON_Elem As String, _JSON_KwotyDod As String, _JSON_Platnosci As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String

        ' Only the header and element payloads are written into this log line; the extra-amount
        ' and payment payloads are not logged here.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", _form)

        ' Holds the text returned at the end; the success path, the Catch, the failed-login branch
        ' and the expired-session branch each assign it.
        Dim wynik_Metody As String

        ' Receives the text from Logowanie_Do_Optimy; it is compared with _Odp_OK, and any other
        ' value is returned to the caller unchanged.
        Dim odpowiedz_Login As String

        ' Login and all document work happen only when Czy_Sessja_Aktywna returns True for _KEY; a
        ' False result goes straight to the "Sesja wygasła." error without touching Sesja.
        If Czy_Sessja_Aktywna(_KEY) Then
            ' NIE MA AKTYWNEJ SESSJI, trzeba się zalogować, aby go nawiązać

            odpowiedz_Login = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)

            ' Only an answer equal to _Odp_OK opens the Try block; any other answer becomes the
            ' method result as it is.
            If odpowiedz_Login = _Odp_OK Then
                ' Odp_OK -> "OK"

                ' PROCEDURA WYWOŁYWANA Z PETLI WATKI, MOZE SIE WISIEC JESLI WYSTAPI BLAD, KTORY JEST NIE DO OBSLUZENIA.
                ' W TAKIM WYPADKU PROBA WYLOGOWANIA NIE MA SENSU, ALE TRZEBA ZABIC WIESZACY SIE PROCES Z NIEZAWARTYMI TRANSAKCJAMI
                ' ABY NIE ZAJMOWAĆ LICENCJI W OPTIMIE I NIE DOPROWADZIĆ DO SYTUACJI, KTOREJ SKUTKIEM MOZE BYC KONIECZNOSC WYLACZENIA OPTIMY.
                Try
                    ' Stays Nothing until AddNew fills it; every mapping step writes into this one
                    ' document object, and its ID is read for the result after saving.
                    Dim SubiektDokumentyVAT As CDNRVAT.VAT = Nothing ' OBIEKT DOKUMENTU WYSŁANY (WEJSCIOWY)
                    ' The collection object from which the new document is taken; it is not used
                    ' again after AddNew.
                    Dim SubiektRejestryVAT As CDNRVAT.RejestryVAT = Nothing ' OBIEKT DOKUMENTU WYSŁANY (WEJSCIOWY)


                    ' Any failure in this or a later CreateObject call ends in the Catch below,
                    ' which logs out and returns the exception message.
                    SubiektRejestryVAT = Sesja.CreateObject("CDN.RejestryVat")
                    ' AddNew returns a blank document, and the header, lines, extra amounts and
                    ' payments are all set on it before the single Sesja.Save call.
                    SubiektDokumentyVAT = SubiektRejestryVAT.AddNew

                    ' 1. ZMAPOWANIE NAGŁÓWKA

                    Dim wartosc_String As String = ""
                    ' Reused for each of the four payloads: dekoduj_dane turns a JSON string into
                    ' rows, which are read below as TR(1) for the column name and TR(2) for its
                    ' value.
                    Dim dane_JSON As ArrayList = Nothing

                    dane_JSON = dekoduj_dane(_JSON_Nag)

                    wartosc_String = ""

                    ' Rows are applied in payload order, so when two rows share a column name the
                    ' later one wins. Rows whose names match no Case are ignored without error.
                    For Each TR As Object In dane_JSON

                        ' The header value is trimmed and upper-cased once, and that same text is
                        ' assigned. String fields such as Rejestr, Dokument, the contractor names
                        ' and address parts are therefore stored in capitals; for example
                        ' "Warszawa " is written as "WARSZAWA".
                        wartosc_String = TR(2).ToString.Trim.ToUpper

                        ' Blank values are skipped rather than assigned, so a column sent as "" or
                        ' as spaces leaves that property as AddNew left it.
                        If wartosc_String <> "" Then

                            '31 TYP NUMERIC 
                            '32 TypDokumentu NUMERIC
                            '33 Rodzaj NUMERIC
                            '34 Rejestr VARCHAR
                            '35 RokMies NUMERIC
                            '36 Lp NUMERIC
                            '37 DataObowiazkuPodatkowego DATETIME
                            '38 DataPrawaOdliczenia DATETIME
                            '39 DataZap DATETIME
                            '40 DataWys DATETIME
                            '41 DataOpe DATETIME
                            '42 DataKur DATETIME
                            '43 KursDoKsiegowania DOUBLE
                            '44 DataKurDoVAT DATETIME
                            '45 DeklRokMies NUMERIC
                            '46 DeklRokMiesKasa NUMERIC
                            '47 RozliczacVAT7 NUMERIC
                            '48 RozliczacVATUE NUMERIC
                            '49 AutoVat7Kasa NUMERIC
                            '50 MetodaKasowa NUMERIC
                            '51 IdentKsieg VARCHAR
                            '52 IdentKsiegNumeracja VARCHAR
                            '53 IdentKsiegDDfID VARCHAR
                            '54 Dokument VARCHAR
                            '55 KorektaDo VARCHAR
                            '56 Korekta NUMERIC
                            '57 Fiskalna NUMERIC
                            '58 KorektaVAT NUMERIC
                            '59 Detal NUMERIC
                            '60 Wewnetrzna NUMERIC
                            '61 PodmiotTyp NUMERIC
                            '62 PodID VARCHAR
                            '63 KntNazwa1 VARCHAR
                            '64 KntNazwa2 VARCHAR
                            '65 KntNazwa3 VARCHAR
                            '66 KntKraj VARCHAR
                            '67 KntWojewodztwo VARCHAR
                            '68 KntPowiat VARCHAR
                            '69 KntGmina VARCHAR
                            '70 KntUlica VARCHAR
                            '71 KntNrDomu VARCHAR
                            '72 KntNrLokalu VARCHAR
                            '73 KntMiasto VARCHAR
                            '74 KntKodPocztowy VARCHAR
                            '75 KntPoczta VARCHAR
                            '76 KntAdres2 VARCHAR
                            '77 KntNipKraj VARCHAR
                            '78 KntNipE VARCHAR
                            '79 Pesel VARCHAR
                            '80 KntKonto VARCHAR
                            '81 Finalny NUMERIC
                            '82 Export NUMERIC
                            '83 PodatekVAT NUMERIC
                            '84 MalyPod NUMERIC
                            '85 Rolnik NUMERIC
                            '86 KatId NUMERIC
                            '87 Kategoria VARCHAR
                            '88 WzID NUMERIC
                            '89 Rozliczono NUMERIC
                            '90 Zaplacono NUMERIC
                            '91 FplID NUMERIC
                            '92 Termin DATETIME
                            '93 RazemNetto NUMERIC
                            '94 RazemNettoDoVAT NUMERIC
                            '95 RazemVAT NUMERIC
                            '96 RazemVATDoVAT NUMERIC
                            '97 RazemBrutto NUMERIC
                            '98 RazemBruttoDoVAT NUMERIC
                            '99 RazemBruttoWal NUMERIC
                            '100 WalID NUMERIC
                            '101 WalIDDoVAT NUMERIC
                            '102 KursNumer VARCHAR
                            '103 KursNumerDoVAT VARCHAR
                            '104 KursL DOUBLE
                            '105 KursLDoVAT DOUBLE
                            '106 KursM NUMERIC
                            '107 KursMDoVAT NUMERIC
                            '108 Zaplata NUMERIC
                            '109 WartoscZak NUMERIC
                            '110 AkcyzaWegiel NUMERIC
                            '111 AkcyzaWegiel_KolumnaKPR NUMERIC
                            '112 TrybNettoVAT NUMERIC
                            '113 PodmiotZalTyp NUMERIC
                            '114 PodZalId VARCHAR
                            '115 AppRowID VARCHAR
                            '116 AppID VARCHAR
                            '117 TrnID NUMERIC
                            '118 VanOrgId NUMERIC
                            '119 CloProc DOUBLE
                            '120 CloWart NUMERIC
                            '121 AkcyzaProc DOUBLE
                            '122 AkcyzaWart NUMERIC
                            '123 PodImpProc NUMERIC
                            '124 PodImpWart NUMERIC
                            '125 KPRID NUMERIC
                            '126 RycID NUMERIC
                            '127 DekID NUMERIC
                            '128 PreDekID NUMERIC
                            '129 IdentKsiegNr NUMERIC
                            '131 IdentKsiegStr VARCHAR
                            '132 NettoWal NUMERIC
                            '133 VatWal NUMERIC
                            '134 Srw NUMERIC

                            Select Case TR(1).ToString.Trim.ToUpper

                                ' Each Case compares the upper-cased row name with an upper-cased
                                ' literal, so name matching ignores case and surrounding spaces:
                                ' "van_typ" and " VaN_Typ" both reach this branch.
                                Case Is = "VaN_Typ".Trim.ToUpper
                                    ' CInt rounds a fractional text to a whole number, with halves
                                    ' going to even. It throws InvalidCastException on non-numeric
                                    ' text, which aborts the whole document through the Catch.
                                    SubiektDokumentyVAT.Typ = CInt(wartosc_String)

                                Case Is = "VaN_Rodzaj".Trim.ToUpper
                                    SubiektDokumentyVAT.Rodzaj = CInt(wartosc_String)

                                Case Is = "VaN_Rejestr".Trim.ToUpper
                                    SubiektDokumentyVAT.Rejestr = wartosc_String

                                Case Is = "VaN_RokMies".Trim.ToUpper
                                    SubiektDokumentyVAT.RokMies = CInt(wartosc_String)

                                ' Rows with this name, and with every later Case that has no
                                ' statement, are matched but their value is dropped.
                                Case Is = "VaN_Lp".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_DataObowiazkuPodatkowego".Trim.ToUpper
                                    ' CDate parses with the server's current culture, so the order
                                    ' of day and month in the text depends on that culture;
                                    ' unparseable text throws and ends in the Catch.
                                    SubiektDokumentyVAT.DataObowiazkuPodatkowego = CDate(wartosc_String)

                                Case Is = "VaN_DataPrawaOdliczenia".Trim.ToUpper
                                    SubiektDokumentyVAT.DataPrawaOdliczenia = CDate(wartosc_String)

                                Case Is = "VaN_DataZap".Trim.ToUpper
                                    SubiektDokumentyVAT.DataZap = CDate(wartosc_String)

                                Case Is = "VaN_DataWys".Trim.ToUpper
                                    SubiektDokumentyVAT.DataWys = CDate(wartosc_String)

                                Case Is = "VaN_DataOpe".Trim.ToUpper
                                    SubiektDokumentyVAT.DataOpe = CDate(wartosc_String)

                                Case Is = "VaN_DataKur".Trim.ToUpper
                                    SubiektDokumentyVAT.DataKur = CDate(wartosc_String)

                                Case Is = "VaN_KursDoKsiegowania".Trim.ToUpper
                                    ' KursDoKsiegowania goes through CInt, so a fractional text is
                                    ' rounded to a whole number before assignment.
                                    SubiektDokumentyVAT.KursDoKsiegowania = CInt(wartosc_String)

                                Case Is = "VaN_DataKurDoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.DataKurDoVAT = CDate(wartosc_String)

                                Case Is = "VaN_DeklRokMies".Trim.ToUpper
                                    SubiektDokumentyVAT.DeklRokMies = CInt(wartosc_String)

                                Case Is = "VaN_DeklRokMiesKasa".Trim.ToUpper
                                    SubiektDokumentyVAT.DeklRokMiesKasa = CInt(wartosc_String)

                                Case Is = "VaN_RozliczacVat7".Trim.ToUpper
                                    ' The row name VaN_RozliczacVat7 sets the property
                                    ' RozliczacVAT; the payload name and the COM property name
                                    ' differ here.
                                    SubiektDokumentyVAT.RozliczacVAT = CInt(wartosc_String)

                                Case Is = "VaN_RozliczacVatUE".Trim.ToUpper
                                    SubiektDokumentyVAT.RozliczacVATUE = CInt(wartosc_String)

                                Case Is = "VaN_AutoVat7Kasa".Trim.ToUpper
                                    SubiektDokumentyVAT.AutoVat7Kasa = CInt(wartosc_String)

                                Case Is = "VaN_MetodaKasowa".Trim.ToUpper
                                    SubiektDokumentyVAT.MetodaKasowa = CInt(wartosc_String)

                                Case Is = "VaN_IdentKsieg".Trim.ToUpper
                                    SubiektDokumentyVAT.IdentKsieg = wartosc_String

                                Case Is = "VaN_IdentKsiegNumeracja".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_IdentKsiegDDfID".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_Dokument".Trim.ToUpper
                                    SubiektDokumentyVAT.Dokument = wartosc_String

                                Case Is = "VaN_KorektaDo".Trim.ToUpper
                                    SubiektDokumentyVAT.KorektaDo = wartosc_String

                                Case Is = "VaN_Korekta".Trim.ToUpper
                                    SubiektDokumentyVAT.Korekta = CInt(wartosc_String)

                                Case Is = "VaN_Fiskalna".Trim.ToUpper
                                    SubiektDokumentyVAT.Fiskalna = CInt(wartosc_String)

                                Case Is = "VaN_KorektaVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.KorektaVAT = CInt(wartosc_String)

                                Case Is = "VaN_Detal".Trim.ToUpper
                                    SubiektDokumentyVAT.Detal = CInt(wartosc_String)

                                Case Is = "VaN_Wewnetrzna".Trim.ToUpper
                                    SubiektDokumentyVAT.Wewnetrzna = CInt(wartosc_String)

                                Case Is = "VaN_PodmiotTyp".Trim.ToUpper
                                    SubiektDokumentyVAT.PodmiotTyp = CInt(wartosc_String)

                                Case Is = "VaN_PodID".Trim.ToUpper
                                    ' The contractor is fetched from CDN.Kontrahenci with a filter
                                    ' built from the value. CInt forces the value to an integer
                                    ' first, so "15" becomes "Knt_KnTid=15", and a non-numeric
                                    ' value throws before the lookup. The object is assigned to
                                    ' Podmiot before PodID is set.
                                    SubiektDokumentyVAT.Podmiot = Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & CInt(wartosc_String).ToString())
                                    SubiektDokumentyVAT.PodID = CInt(wartosc_String)

                                Case Is = "VaN_KntNazwa1".Trim.ToUpper
                                    SubiektDokumentyVAT.Nazwa1 = wartosc_String

                                Case Is = "VaN_KntNazwa2".Trim.ToUpper
                                    SubiektDokumentyVAT.Nazwa2 = wartosc_String

                                Case Is = "VaN_KntNazwa3".Trim.ToUpper
                                    SubiektDokumentyVAT.Nazwa3 = wartosc_String

                                Case Is = "VaN_KntKraj".Trim.ToUpper
                                    ' Address parts are written through Podmiot.Adres, so they act
                                    ' on the contractor object set by a VaN_PodID row earlier in
                                    ' the payload. The Nazwa1 to Nazwa3 fields above are set on
                                    ' the document directly instead.
                                    SubiektDokumentyVAT.Podmiot.Adres.Kraj = wartosc_String

                                Case Is = "VaN_KntWojewodztwo".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.Wojewodztwo = wartosc_String

                                Case Is = "VaN_KntPowiat".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.Powiat = wartosc_String

                                Case Is = "VaN_KntGmina".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.Gmina = wartosc_String

                                Case Is = "VaN_KntUlica".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.Ulica = wartosc_String

                                Case Is = "VaN_KntNrDomu".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.NrDomu = wartosc_String

                                Case Is = "VaN_KntNrLokalu".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.NrLokalu = wartosc_String

                                Case Is = "VaN_KntMiasto".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.Miasto = wartosc_String

                                Case Is = "VaN_KntKodPocztowy".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.KodPocztowy = wartosc_String

                                Case Is = "VaN_KntPoczta".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.Poczta = wartosc_String

                                Case Is = "VaN_KntAdres2".Trim.ToUpper
                                    SubiektDokumentyVAT.Podmiot.Adres.Dodatkowe = wartosc_String

                                Case Is = "VaN_KntNipKraj".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_KntNipE".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_Pesel".Trim.ToUpper
                                    SubiektDokumentyVAT.Pesel = wartosc_String

                                Case Is = "VaN_KntKonto".Trim.ToUpper
                                    SubiektDokumentyVAT.KntKonto = wartosc_String

                                Case Is = "VaN_Finalny".Trim.ToUpper
                                    SubiektDokumentyVAT.Finalny = CInt(wartosc_String)

                                Case Is = "VaN_Export".Trim.ToUpper
                                    SubiektDokumentyVAT.Export = CInt(wartosc_String)

                                Case Is = "VaN_PodatekVat".Trim.ToUpper
                                    SubiektDokumentyVAT.PodatekVAT = CInt(wartosc_String)

                                Case Is = "VaN_MalyPod".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_Rolnik".Trim.ToUpper
                                    SubiektDokumentyVAT.Rolnik = CInt(wartosc_String)

                                Case Is = "VaN_KatID".Trim.ToUpper
                                    ' The category object is loaded by ID through CDN.Kategorie
                                    ' and assigned as an object; the VaN_Kategoria row below sets
                                    ' the description text separately.
                                    SubiektDokumentyVAT.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID = " & CInt(wartosc_String).ToString())

                                Case Is = "VaN_Kategoria".Trim.ToUpper
                                    SubiektDokumentyVAT.KategoriaOpis = wartosc_String

                                Case Is = "VaN_WzID".Trim.ToUpper
                                    SubiektDokumentyVAT.WzID = CInt(wartosc_String)

                                Case Is = "VaN_Rozliczono".Trim.ToUpper
                                    SubiektDokumentyVAT.Rozliczono = CInt(wartosc_String)

                                Case Is = "VaN_Zaplacono".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_FplID".Trim.ToUpper
                                    ' The header payment form is looked up by ID in
                                    ' CDN.FormyPlatnosci; it is separate from the per-installment
                                    ' FormaPlatnosci set in the payments step.
                                    SubiektDokumentyVAT.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(wartosc_String).ToString())

                                Case Is = "VaN_Termin".Trim.ToUpper
                                    SubiektDokumentyVAT.Termin = CDate(wartosc_String)

                                Case Is = "VaN_RazemNetto".Trim.ToUpper
                                    ' Header amounts are converted with CDec as sent, without the
                                    ' dot-to-comma swap used for lines, so their decimal separator
                                    ' must match the server's culture.
                                    SubiektDokumentyVAT.RazemNetto = CDec(wartosc_String)

                                Case Is = "VaN_RazemNettoDoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.RazemNettoDoVAT = CDec(wartosc_String)

                                Case Is = "VaN_RazemVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.RazemVAT = CDec(wartosc_String)

                                Case Is = "VaN_RazemVATDoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.RazemVATDoVAT = CDec(wartosc_String)

                                Case Is = "VaN_RazemBrutto".Trim.ToUpper
                                    SubiektDokumentyVAT.RazemBrutto = CDec(wartosc_String)

                                Case Is = "VaN_RazemBruttoDoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.RazemBruttoDoVAT = CDec(wartosc_String)

                                Case Is = "VaN_RazemBruttoWal".Trim.ToUpper
                                    SubiektDokumentyVAT.RazemBruttoWal = CDec(wartosc_String)

                                Case Is = "VaN_Waluta".Trim.ToUpper
                                    ' Both currency rows take a WNa_WNaID number and assign a
                                    ' CDN.Waluty object; VaN_Waluta and VaN_WalutaDoVAT are
                                    ' separate lookups with the same filter form.
                                    SubiektDokumentyVAT.Waluta = Sesja.CreateObject("CDN.Waluty").item("WNa_WNaID=" & CInt(wartosc_String).ToString())

                                Case Is = "VaN_WalutaDoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.WalutaDoVAT = Sesja.CreateObject("CDN.Waluty").item("WNa_WNaID=" & CInt(wartosc_String).ToString())

                                Case Is = "VaN_KursNumer".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_KursNumerDoVAT".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_KursL".Trim.ToUpper
                                    ' Exchange rates KursL and KursLDoVAT use CDbl, while KursM
                                    ' and KursMDoVAT below use CInt.
                                    SubiektDokumentyVAT.KursL = CDbl(wartosc_String)

                                Case Is = "VaN_KursLDoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.KursLDoVAT = CDbl(wartosc_String)

                                Case Is = "VaN_KursM".Trim.ToUpper
                                    SubiektDokumentyVAT.KursM = CInt(wartosc_String)

                                Case Is = "VaN_KursMDoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.KursMDoVAT = CInt(wartosc_String)

                                Case Is = "VaN_Zaplata".Trim.ToUpper
                                    SubiektDokumentyVAT.Zaplata = CDec(wartosc_String)

                                Case Is = "VaN_WartoscZak".Trim.ToUpper
                                    SubiektDokumentyVAT.WartoscZak = CDec(wartosc_String)

                                Case Is = "VaN_AkcyzaWegiel".Trim.ToUpper
                                    SubiektDokumentyVAT.AkcyzaWegiel = CDec(wartosc_String)

                                Case Is = "VaN_AkcyzaWegiel_KolumnaKPR".Trim.ToUpper
                                    SubiektDokumentyVAT.AkcyzaWegiel_KolumnaKPR = CInt(wartosc_String)

                                Case Is = "VaN_TrybNettoVAT".Trim.ToUpper
                                    SubiektDokumentyVAT.TrybNettoVAT = CInt(wartosc_String)

                                Case Is = "VaN_PodmiotZalTyp".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_PodZalId".Trim.ToUpper
                                    ' PodmiotZaliczkowy is loaded the same way as Podmiot, from
                                    ' CDN.Kontrahenci by Knt_KnTid.
                                    SubiektDokumentyVAT.PodmiotZaliczkowy = Sesja.CreateObject("CDN.Kontrahenci").item("Knt_KnTid=" & CInt(wartosc_String).ToString())

                                Case Is = "VaN_AppRowID".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_AppID".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_TrnID".Trim.ToUpper
                                    SubiektDokumentyVAT.TrNID = CInt(wartosc_String)

                                Case Is = "VaN_VanOrgId".Trim.ToUpper
                                    SubiektDokumentyVAT.VanOrgID = CInt(wartosc_String)

                                Case Is = "VaN_CloProc".Trim.ToUpper
                                    SubiektDokumentyVAT.CloProc = CDbl(wartosc_String)

                                Case Is = "VaN_CloWart".Trim.ToUpper
                                    SubiektDokumentyVAT.CloWart = CDec(wartosc_String)

                                Case Is = "VaN_AkcyzaProc".Trim.ToUpper
                                    SubiektDokumentyVAT.AkcyzaProc = CDbl(wartosc_String)

                                Case Is = "VaN_AkcyzaWart".Trim.ToUpper
                                    SubiektDokumentyVAT.AkcyzaWart = CDec(wartosc_String)

                                Case Is = "VaN_PodImpProc".Trim.ToUpper
                                    SubiektDokumentyVAT.PodImpProc = CDbl(wartosc_String)

                                Case Is = "VaN_PodImpWart".Trim.ToUpper
                                    SubiektDokumentyVAT.PodImpWart = CDec(wartosc_String)

                                Case Is = "VaN_KpRID".Trim.ToUpper
                                    SubiektDokumentyVAT.KprID = CInt(wartosc_String)

                                Case Is = "VaN_RycID".Trim.ToUpper
                                    SubiektDokumentyVAT.RycID = CInt(wartosc_String)

                                Case Is = "VaN_DekID".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_PreDekID".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_IdentKsiegNr".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_IdentKsiegStr".Trim.ToUpper
                                    ' nie używane

                                Case Is = "VaN_NettoWal".Trim.ToUpper
                                    ' The NettoWal and VatWal rows fill RazemNettoWal and
                                    ' RazemVATWal; the payload names are shorter than the property
                                    ' names.
                                    SubiektDokumentyVAT.RazemNettoWal = CDec(wartosc_String)

                                Case Is = "VaN_VatWal".Trim.ToUpper
                                    SubiektDokumentyVAT.RazemVATWal = CDec(wartosc_String)

                                ' VaN_Srw is matched but has no statement, so its value is
                                ' dropped.
                                Case Is = "VaN_Srw".Trim.ToUpper

                            End Select
                        End If

                    Next

                    ' 2. ZMAPOWANIE ELEMENTÓW

                    '138 StToS NUMERIC
                    '139 StToNr NUMERIC
                    '140 StSkas NUMERIC
                    '141 StSklad NUMERIC
                    '142 StKurs DOUBLE
                    '143 StKursL DOUBLE
                    '144 StKursM NUMERIC
                    '145 StBrutto DECIMAL
                    '146 StBruttoWal DECIMAL
                    '147 StNetto DECIMAL
                    '148 StNettoWal DECIMAL
                    '149 StVAT DECIMAL
                    '150 StVATWal DECIMAL
                    '151 StNettoPo DECIMAL
                    '152 StNettoPoWal DECIMAL
                    '153 StVATPo DECIMAL
                    '154 StVATPoWal DECIMAL
                    '155 StProcent DOUBLE
                    '156 StTyp NUMERIC
                    '157 StTypDzialalnosci NUMERIC
                    '158 StTypSkryty NUMERIC
                    '159 StFlaga NUMERIC
                    '160 StZrodlowa VARCHAR
                    '161 StSymbPrzych NUMERIC
                    '162 StKatID NUMERIC
                    '163 StKategoria VARCHAR
                    '164 StRodzajZakupu NUMERIC
                    '165 StOdliczenia NUMERIC
                    '166 StNetto NUMERIC
                    '167 StNettoDoVAT NUMERIC
                    '168 StVAT NUMERIC
                    '169 StVATDoVAT NUMERIC
                    '170 StNettoWal NUMERIC
                    '171 StVATWal NUMERIC
                    '172 StKat2ID NUMERIC
                    '173 StKat2Opis VARCHAR
                    '174 StKolumnaKPR NUMERIC
                    '175 StKolumnaRYC NUMERIC

                    Dim elementVAT As CDNRVAT.VATElement = Nothing
                    ' Elementy is held as a late-bound Object, so AddNew is resolved at run time,
                    ' and an error from it appears only when a VaT_KatID row is processed.
                    Dim elementyVAT As Object = SubiektDokumentyVAT.Elementy

                    ' The element payload is one flat list of rows for all lines; line boundaries
                    ' come only from VaT_KatID rows, as traced at that case below.
                    dane_JSON = dekoduj_dane(_JSON_Elem)
                    wartosc_String = ""

                    For Each TR As Object In dane_JSON

                        ' The upper-cased copy is used only for the emptiness test; the value is
                        ' re-read on the next step so element text keeps its case.
                        wartosc_String = TR(2).ToString.Trim.ToUpper

                        If wartosc_String <> "" Then

                            ' Trimmed but not upper-cased, so KatOpis, Kat2Opis and Zrodlowa are
                            ' stored as sent, unlike header text.
                            wartosc_String = TR(2).ToString.Trim

                            Select Case TR(1).ToString.Trim.ToUpper

                                ' Every decimal in the lines has each "." replaced by "," before
                                ' conversion, so "23.5" becomes "23,5". The parse then depends on
                                ' the server culture treating "," as the decimal separator.
                                Case Is = "VaT_Stawka".Trim.ToUpper
                                    elementVAT.Stawka = CDbl(wartosc_String.Replace(".", ","))

                                Case Is = "VaT_Flaga".Trim.ToUpper
                                    elementVAT.Flaga = CInt(wartosc_String)

                                Case Is = "VaT_Zrodlowa".Trim.ToUpper
                                    ' Zrodlowa is set on the StawkaObj child of the current line
                                    ' rather than on the line itself.
                                    elementVAT.StawkaObj.Zrodlowa = wartosc_String

                                Case Is = "VaT_RodzajZakupu".Trim.ToUpper
                                    elementVAT.RodzajZakupu = CInt(wartosc_String)

                                Case Is = "VaT_Odliczenia".Trim.ToUpper
                                    elementVAT.Odliczenia = CInt(wartosc_String)

                                Case Is = "VaT_Netto".Trim.ToUpper
                                    elementVAT.Netto = CDec(wartosc_String.Replace(".", ","))

                                Case Is = "VaT_NettoDoVAT".Trim.ToUpper
                                    ' Row names and target properties differ here: VaT_NettoDoVAT
                                    ' and VaT_VATDoVAT fill NettoSysDoVAT and VATSysDoVAT, and
                                    ' VaT_NettoWal and VaT_VATWal below fill NettoSys and VATSys.
                                    elementVAT.NettoSysDoVAT = CDec(wartosc_String.Replace(".", ","))

                                Case Is = "VaT_VAT".Trim.ToUpper
                                    elementVAT.VAT = CDec(wartosc_String.Replace(".", ","))

                                Case Is = "VaT_VATDoVAT".Trim.ToUpper
                                    elementVAT.VATSysDoVAT = CDec(wartosc_String.Replace(".", ","))

                                Case Is = "VaT_NettoWal".Trim.ToUpper
                                    elementVAT.NettoSys = CDec(wartosc_String.Replace(".", ","))

                                Case Is = "VaT_VATWal".Trim.ToUpper
                                    elementVAT.VATSys = CDec(wartosc_String.Replace(".", ","))

                                Case Is = "VaT_KatID".Trim.ToUpper
                                    ' Only a VaT_KatID row starts a new line: AddNew appends it,
                                    ' and every later row up to the next KatID edits it. Rows
                                    ' [KatID 5, Stawka 23, Netto 100.00, KatID 7, Stawka 8, Netto
                                    ' 50] give two lines, 23 with 100,00 and 8 with 50. A row
                                    ' before the first KatID meets elementVAT = Nothing and
                                    ' throws. A KatID sent blank is skipped, so its rows go to the
                                    ' previous line.
                                    elementVAT = elementyVAT.AddNew
                                    elementVAT.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(wartosc_String).ToString())

                                Case Is = "VaT_KatOpis".Trim.ToUpper
                                    elementVAT.KatOpis = wartosc_String

                                Case Is = "VaT_Kat2ID".Trim.ToUpper
                                    ' Kategoria2 is looked up the same way as Kategoria but does
                                    ' not start a new line.
                                    elementVAT.Kategoria2 = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(wartosc_String).ToString())

                                Case Is = "VaT_Kat2Opis".Trim.ToUpper
                                    elementVAT.Kat2Opis = wartosc_String

                                Case Is = "VaT_KolumnaKPR".Trim.ToUpper
                                    elementVAT.KolumnaKPR = CInt(wartosc_String)

                                Case Is = "VaT_KolumnaRYC".Trim.ToUpper
                                    elementVAT.KolumnaRYC = CInt(wartosc_String)

                            End Select
                        End If

                    Next


                    '3. KWOTY DODATKOWE

                    '192 KwID NUMERIC
                    '193 KwNazwa VARCHAR
                    '194 KwKwota NUMERIC
                    '195 KwSegment1 NUMERIC
                    '196 KwSegment2 NUMERIC
                    '197 Kdd_KatID 
                    '198 Kdd_Kat2ID 
                    '199 Kdd_KolumnaKPR 
                    '200 Kdd_KolumnaRYC 

                    If _JSON_KwotyDod.Trim <> "" Then

                        ' This block runs only for a non-blank payload. As with the lines, the
                        ' variable is Nothing until a Kdd_Kwota row calls AddNew.
                        Dim kwotaDodatkowa As CDNRVAT.KwotaDodatkowa = Nothing
                        Dim kwotyDodatkowe As Object = SubiektDokumentyVAT.KwotyDodatkowe

                        dane_JSON = dekoduj_dane(_JSON_KwotyDod)
                        wartosc_String = ""

                        For Each TR As Object In dane_JSON

                            ' Unlike the header and line payloads, the value here is never
                            ' upper-cased, even for the emptiness check.
                            wartosc_String = TR(2).ToString.Trim

                            If wartosc_String <> "" Then

                                Select Case TR(1).ToString.Trim.ToUpper

                                    ' Kdd_KontoWn and Kdd_KontoMa go into Segment1 and Segment2 as
                                    ' text. KolumnaKPR and KolumnaRYC below are also given the raw
                                    ' string and rely on implicit conversion to the property type.
                                    Case Is = "Kdd_KontoWn".Trim.ToUpper
                                        kwotaDodatkowa.Segment1 = wartosc_String

                                    Case Is = "Kdd_KontoMa".Trim.ToUpper
                                        kwotaDodatkowa.Segment2 = wartosc_String

                                    Case Is = "Kdd_Kwota".Trim.ToUpper
                                        ' Kdd_Kwota opens a new extra amount, so it must precede
                                        ' that entry's account, category and column rows. For
                                        ' example [Kwota 10.50, KontoWn 401] gives one entry of
                                        ' 10,50 with Segment1 401, while KontoWn sent first meets
                                        ' Nothing and throws.
                                        kwotaDodatkowa = kwotyDodatkowe.AddNew()
                                        kwotaDodatkowa.Kwota = CDec(wartosc_String.Replace(".", ","))

                                    Case Is = "Kdd_KatID".Trim.ToUpper
                                        kwotaDodatkowa.Kategoria = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(wartosc_String).ToString())

                                    Case Is = "Kdd_Kat2ID".Trim.ToUpper
                                        kwotaDodatkowa.Kategoria2 = Sesja.CreateObject("CDN.Kategorie").item("Kat_KatID=" & CInt(wartosc_String).ToString())

                                    Case Is = "Kdd_KolumnaKPR".Trim.ToUpper
                                        kwotaDodatkowa.KolumnaKPR = wartosc_String

                                    Case Is = "Kdd_KolumnaRYC".Trim.ToUpper
                                        kwotaDodatkowa.KolumnaRYC = wartosc_String

                                End Select
                            End If

                        Next
                    End If


                    '4. ZMAPOWANIE DANYCH PŁATNOŚCI

                    '201 BZd_Kwota DECIMAL
                    '202 BZd_Termin DATETIME
                    '203 BZd_FplID NUMERIC

                    If _JSON_Platnosci.Trim <> "" Then

                        ' Payment rows target the document's PlatnoscDokumentu and its ZdarzeniaKB
                        ' collection, which is held late-bound.
                        Dim platnoscDokumentu As OP_KASBOLib.PlatnoscDokumentu = Nothing
                        Dim zdarzeniaKasaBanku As Object = Nothing
                        Dim zdarzenieKB As OP_KASBOLib.ZdarzenieKB = Nothing

                        platnoscDokumentu = SubiektDokumentyVAT.PlatnoscDokumentu()
                        zdarzeniaKasaBanku = platnoscDokumentu.ZdarzeniaKB
                        ' A standalone ZdarzenieKBClass instance is created so zdarzenieKB is
                        ' never Nothing; rows apply to it until a BZd_Termin row replaces it with
                        ' an entry taken from the collection.
                        zdarzenieKB = New OP_KASBOLib.ZdarzenieKBClass()

                        ' Removes the entry at index 0 of ZdarzeniaKB, so the payload's
                        ' installments are added to the collection without it.
                        zdarzeniaKasaBanku.delete(0)

                        dane_JSON = dekoduj_dane(_JSON_Platnosci)
                        wartosc_String = ""

                        For Each TR As Object In dane_JSON

                            wartosc_String = TR(2).ToString.Trim

                            If wartosc_String <> "" Then

                                Select Case TR(1).ToString.Trim.ToUpper

                                    Case Is = "BZd_Kwota".Trim.ToUpper
                                        zdarzenieKB.Kwota = CDec(wartosc_String.Replace(".", ","))

                                    Case Is = "BZd_Termin".Trim.ToUpper
                                        ' BZd_Termin is the row that appends a new installment, so
                                        ' each installment's Termin must come before its Kwota and
                                        ' FplID. Rows [Termin, Kwota 200.00, FplID 3] give one
                                        ' installment of 200,00. A Kwota placed before the first
                                        ' Termin goes to the standalone object created above.
                                        zdarzenieKB = zdarzeniaKasaBanku.AddNew()
                                        zdarzenieKB.Termin = CDate(wartosc_String)

                                    Case Is = "BZd_FplID".Trim.ToUpper
                                        ' The installment's payment form is looked up by ID in
                                        ' CDN.FormyPlatnosci, in the same way as the header's
                                        ' VaN_FplID.
                                        zdarzenieKB.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(wartosc_String).ToString())

                                End Select
                            End If

                        Next
                    End If

                    ' Save is called once, after all four steps, so a conversion or lookup error
                    ' in any step reaches the Catch before this line runs.
                    Sesja.Save()

                    ' Logout follows the save on the success path, and the Catch repeats it on
                    ' failure, so every path through the Try ends with a logout attempt.
                    Wylogowanie_Z_Optimy(_form)

                    ' ID NIE WPADA JAKO STRING BO JEST BRAKI FILTOWANY DO TYPU LAUNKOWY INT
                    wynik_Metody = Return_OK_Tekst("{" & """VaN_VaNID""" & ":" & SubiektDokumentyVAT.ID & "}")

                Catch ex As Exception

                    ' WYLOGOWANIE W WYPADKU WYSTAPIENIA BLEDU
                    Wylogowanie_Z_Optimy(_form)
                    ' Only the exception message is passed to Return_Blad; neither the failing row
                    ' nor its column name is reported.
                    wynik_Metody = Return_Blad(ex.Message)

                End Try

            Else
                ' Passes the login answer through unchanged, so the caller sees the same text
                ' Logowanie_Do_Optimy produced.
                wynik_Metody = odpowiedz_Login
            End If

        Else
            ' SESJA REZULTAT PĘTLI THREAD NIE MA AKTYWNEJ SESJI, TRZEBA SIE ZALOGOWAC, ABY JĄ NAWIAZAC

            wynik_Metody = Return_Blad("Sesja wygasła.")
        End If

        ' Single exit for all branches, each of which returns text built by Return_OK_Tekst,
        ' Return_Blad or the login call.
        Return wynik_Metody

    End Function

End Module

' Creates one accounting entry (a decree) with its posting lines from two JSON payloads, and
' returns the new entry's ID as JSON text. The call is logged first. Then the caller's session key
' is checked and the shared `Sesja` is logged in. The header payload fills the decree's fields,
' and the element payload builds its lines in order. An account number that cannot be looked up is
' created in a second session and saved before the decree is posted. Finally `Sesja.Save` commits
' the decree and the routine logs out, on success and on failure alike.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports ADODB
Imports System.Reflection
Imports CDNBase
Imports CDNHeal
Imports CDNHeal2
Imports CDNPrac
Imports CDNPlcfg
Imports CDNSlow
Imports CDNSrtb
Imports CDNHlmn
Imports CDNWypb
Imports CDNKPRR
Imports CDNKH
Imports CDNRVAT
Imports JK_Bibliotekax_4
Imports OP_KALBLib
Imports OP_KALB2Lib
Imports OP_KASBOLib


Partial Module GenerujDokumenty

    ''' <summary>
    ''' `_Acc_OObId` is the accounting period ID. It is used both as the decree's period and as the
    ''' `ACC_OOBid` filter for every account lookup, so it must be numeric or the `CInt` calls
    ''' inside the element loop throw.
    ''' </summary>
    Function dodaj_dekret_KH(_Acc_OObId As String, _JSON_Nag As String, _JSON_Elem As String, _Funkcja_Wolajaca As String, _form As Object, _KEY As String) As String
        ' The complete header and element payloads are written to the log before any validation,
        ' so every call leaves a trace even when the session has expired.
        _writeFileLOG(_Funkcja_Wolajaca & " (_JSON_Nag = " & _JSON_Nag & ") (_JSON_Elem = " & _JSON_Elem & ")", _form)

        ' An inactive key short-circuits to the expired-session error without touching the shared
        ' `Sesja`.
        If Czy_Sessja_Aktywna(_KEY) = True Then
            ' Login must succeed before any `Sesja.CreateObject` call below; any response other
            ' than `_Odp_OK` is passed back to the caller unchanged.
            Dim _Odp As String = Logowanie_Do_Optimy(_Funkcja_Wolajaca, _form, _KEY)
            If _Odp = _Odp_OK Then
                ' Every exception from decoding, conversion, lookups or saving lands in the single
                ' Catch at the end. That Catch logs out and returns the exception message, so a
                ' partly built decree is never saved.
                Try

                    Dim _Dekret As CDNKH.Dekret
                    Dim _Dekrety As CDNKH.Dekrety
                    Dim _DekretyElementy As CDNKH.DekretElementy
                    Dim _DekretElement As CDNKH.DekretElement

                    Dim _Lista_Nag As Collections.ArrayList
                    Dim _Lista_Elem As Collections.ArrayList

                    Dim _Nazwa_Pola As String

                    ' `AddNew` on the decree collection gives a new, unsaved decree that lives in
                    ' `Sesja`. It is written to the database only by `Sesja.Save` after both
                    ' loops.
                    _Dekrety = DirectCast(Sesja.CreateObject("CDN.DEKRETY"), CDNKH.Dekrety)
                    _Dekret = DirectCast(_Dekrety.AddNew, CDNKH.Dekret)

                    ' `dekoduj_dane` yields a list of entries. Index 1 of each entry holds the
                    ' field name and index 2 holds its value, the same layout the element list
                    ' uses further down.
                    _Lista_Nag = dekoduj_dane(_JSON_Nag)

                    Dim _CollectionOkres = Sesja.CreateObject("CDN.Okresy")
                    Dim Okresy = _CollectionOkres.Item("OOb_Stan=0")

                    ' The period comes only from the parameter. A `DeN_OObId` entry in the header
                    ' payload matches its branch but sets nothing, so the payload cannot override
                    ' it.
                    _Dekret.OObId = _Acc_OObId

                    ' Field names are trimmed and upper-cased on both sides, so matching ignores
                    ' case. Names that match no branch are silently skipped, and so are values
                    ' that are empty after trimming, which leaves the defaults from `AddNew` in
                    ' place. Values are assigned as strings and converted implicitly to each
                    ' property's type, so text that does not convert, such as a non-numeric
                    ' amount, throws into the outer Catch.
                    For Each _ItemNag In _Lista_Nag
                        _Nazwa_Pola = _ItemNag(1).ToString.Trim.ToUpper
                        If _Nazwa_Pola = "DeN_Typ".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.TypDekretu = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_OObId".Trim.ToUpper Then
                        ElseIf _Nazwa_Pola = "DeN_DziId".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.DziID = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_OrgID".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.OrgID = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_Storno".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.Storno = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_NrDziennika".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.NrDziennika = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_NrKsiegi".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.NrKsiegi = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_IdentKsieg".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.IdentKsieg = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_Bufor".Trim.ToUpper Then
                            ' Any non-empty value turns the buffer flag on, even text such as "0";
                            ' there is no way to set it off through the payload.
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.Bufor = 1
                            End If
                        ElseIf _Nazwa_Pola = "DeN_DataDok".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.DataDok = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_DataWys".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.DataWys = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_DataOpe".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.DataOpe = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_Dokument".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.Dokument = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_PodmiotTyp".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.PodmiotTyp = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_PodmiotId".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.PodmiotID = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_KatId".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.KatID = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_Kategoria".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                ' A category description is written onto the decree's existing
                                ' `Kategoria` object rather than resolving a category by ID as
                                ' `DeN_KatId` does.
                                _Dekret.Kategoria.Opis = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_KwotaWn".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.KwotaWN = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_KwotaMa".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.KwotaMA = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_Zrodlo".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.Zrodlo = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_WzorzecTyp".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.WzorzecTyp = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_WzorzecId".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.WzorzecId = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_IdentKsiegStr".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.IdentKsiegText = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_Korekta".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.KorektaAktywna = _ItemNag(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeN_OpisKorekta".Trim.ToUpper Then
                            If _ItemNag(2).ToString.Trim <> "" Then
                                _Dekret.OpisKorekta = _ItemNag(2).ToString.Trim
                            End If
                        End If
                    Next

                    ' Element field names carry an eight-character line prefix such as "000001__".
                    ' That prefix is cut off before matching, so "000001__DeE_Kwota" is compared
                    ' as "DEE_KWOTA".
                    _Lista_Elem = dekoduj_dane(_JSON_Elem)
                    _DekretyElementy = DirectCast(_Dekret.Elementy, CDNKH.DekretElementy)

                    ' These flags are read when an account has to be created: a value of 1 ties
                    ' the new account to the decree's subject. They are not reset per line, so
                    ' once a flag is set it also applies to later lines that create accounts on
                    ' the same side.
                    Dim Kto_WN As Integer = 0
                    Dim Kto_MA As Integer = 0

                    For Each element In _Lista_Elem
                        ' `Mid` from position `Len("000001__") + 1` = 9 drops exactly the first
                        ' eight characters, whatever they contain.
                        _Nazwa_Pola = Mid(element(1).ToString.Trim.ToUpper, Len("000001__") + 1)
                        ' `DeE_Lp` opens a new line, and every following field until the next
                        ' `DeE_Lp` applies to that line. Any other field that arrives before the
                        ' first `DeE_Lp` finds `_DekretElement` unset and throws into the outer
                        ' Catch, so the payload must put `DeE_Lp` first for each line.
                        If _Nazwa_Pola = "DeE_Lp".Trim.ToUpper Then
                            _DekretElement = DirectCast(_DekretyElementy.AddNew, CDNKH.DekretElement)
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.Lp = element(2).ToString.Trim
                            End If

                        ElseIf _Nazwa_Pola = "KontoWN_Slownikowe".Trim.ToUpper Then
                            ' The flag is taken into account only if this entry comes before the
                            ' line's `DeE_KontoWn` entry, because the account is resolved at the
                            ' moment that entry is read. The string is converted implicitly to
                            ' Integer, and non-numeric text throws.
                            If element(2).ToString.Trim <> "" Then
                                Kto_WN = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "KontoMA_Slownikowe".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                Kto_MA = element(2).ToString.Trim
                            End If

                        ElseIf _Nazwa_Pola = "DeE_DataWys".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.DataWys = element(2).ToString.Trim
                            End If

                        ElseIf _Nazwa_Pola = "DeE_DataOpe".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.DataOpe = element(2).ToString.Trim
                            End If

                        ElseIf _Nazwa_Pola = "DeE_Dokument".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.Dokument = element(2).ToString.Trim
                            End If

                        ElseIf _Nazwa_Pola = "DeE_DataKur".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.DataKur = element(2).ToString.Trim
                            End If

                        ElseIf _Nazwa_Pola = "DeE_SlownikTyp".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.SlownikTyp = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_SlownikId".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.SlownikId = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_KatId".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.KatID = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_Kategoria".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.KategoriaKod = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_Kwota".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.Kwota = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_KwotaWal".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.KwotaWal = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_Waluta".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                ' The currency is resolved by its symbol, with single quotes
                                ' doubled so the value stays one literal inside the filter. If no
                                ' currency matches, `Item` fails and the request ends in the outer
                                ' Catch.
                                _DekretElement.Waluta = Sesja.CreateObject("CDN.Waluty").item("WNa_Symbol='" & element(2).ToString.Trim.Replace("'", "''") & "'")
                            End If
                        ElseIf _Nazwa_Pola = "DeE_FPlID".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                ' The payment form is looked up by numeric ID; `CInt` throws on
                                ' text such as "abc" before the lookup is even made.
                                _DekretElement.FormaPlatnosci = Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_FPlId=" & CInt(element(2).ToString.Trim))
                            End If
                        ElseIf _Nazwa_Pola = "DeE_Platnosci".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.Platnosci = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_Termin".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.Termin = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_KursL".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.KursL = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_KursM".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.KursM = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_KontoWn".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                ' The Catch below treats any failure of the lookup or of
                                ' `PodmiotKontaOK` as "account missing" and creates the account.
                                ' An account that exists but is rejected by `PodmiotKontaOK`
                                ' therefore also goes down the creation path.
                                Try
                                    ' Account numbers are matched upper-cased within the given
                                    ' period, with single quotes doubled for the filter text.
                                    Dim _KontoWn = Sesja.CreateObject("CDN.Konta").Item("ACC_OOBid = " & CInt(_Acc_OObId) & " and  ACC_Numer='" & element(2).ToString.Trim.ToUpper.Replace("'", "''") & "'")
                                    _DekretElement.PodmiotKontaOK(_KontoWn)
                                    _DekretElement.KontoWn = _KontoWn
                                Catch ex As Exception
                                    ' The new account is built in its own session so that it can
                                    ' be saved on its own. Because of this it is committed before,
                                    ' and independently of, the decree's later `Sesja.Save`, and
                                    ' it stays in the database even if the decree fails
                                    ' afterwards.
                                    Dim _Sesja_Konta As CDNBase.ISession = Login.CreateSession()
                                    Dim _Konta As CDNKH.Konta = _Sesja_Konta.CreateObject("CDN.Konta")
                                    Dim _Nowe_Konto As CDNKH.Konto
                                    _Nowe_Konto = _Konta.AddNew()
                                    _Nowe_Konto.OkresId = _Acc_OObId

                                    Dim _Slowniki = Sesja.CreateObject("CDN.Konta")
                                    ' The parent account number is the text before the last
                                    ' hyphen. For "201-2-KLIENT", `InStrRev` returns 6 and `Mid`
                                    ' takes 5 characters, giving the parent "201-2". A number with
                                    ' no hyphen makes `InStrRev` return 0, so the length becomes
                                    ' -1 and `Mid` throws. A parent that does not exist makes
                                    ' `Item` fail, and either way the outer Catch reports the
                                    ' error.
                                    Dim k_konto As CDNKH.Konto = _Slowniki.Item("ACC_OOBid = " & CInt(_Acc_OObId) & " and  ACC_Numer='" & Mid(element(2).ToString.Trim.ToUpper, 1, InStrRev(element(2).ToString.Trim.ToUpper, "-") - 1).Replace("'", "''") & "'")
                                    _Nowe_Konto.ParId = k_konto.ID

                                    ' With the flag at 1 the new account becomes a subject
                                    ' account: it carries the decree's subject type and ID, its
                                    ' name is the subject's first name line, and its segment is
                                    ' the subject's acronym. This needs `DeN_PodmiotTyp` and
                                    ' `DeN_PodmiotId` in the header. Otherwise the full requested
                                    ' number is used as the name.
                                    If Kto_WN = 1 Then
                                        _Nowe_Konto.SlownikTyp = _Dekret.PodmiotTyp
                                        _Nowe_Konto.SlownikId = _Dekret.PodmiotID
                                        _Nowe_Konto.Nazwa = _Dekret.Podmiot.Nazwa1
                                        _Nowe_Konto.Segment = _Dekret.Podmiot.Akronim
                                    Else
                                        _Nowe_Konto.Nazwa = element(2).ToString.Trim.ToUpper
                                    End If

                                    ' Saving here makes the account visible to the main session,
                                    ' which is why the lookup right after it can succeed.
                                    _Sesja_Konta.Save()

                                    ' The account is fetched again through `Sesja` so that the
                                    ' element is given an object from the same session as the
                                    ' decree. `PodmiotKontaOK` is not called on this retry path.
                                    Dim _KontoWn = Sesja.CreateObject("CDN.Konta").Item("ACC_OOBid = " & CInt(_Acc_OObId) & " and  ACC_Numer='" & element(2).ToString.Trim.ToUpper.Replace("'", "''") & "'")
                                    _DekretElement.KontoWn = _KontoWn
                                End Try

                            End If
                        ElseIf _Nazwa_Pola = "DeE_KontoMa".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                ' This mirrors the debit branch exactly for the credit side, but
                                ' gates subject binding with `Kto_MA`, which is set by
                                ' `KontoMA_Slownikowe`.
                                Try
                                    Dim _KontoMa = Sesja.CreateObject("CDN.Konta").Item("ACC_OOBid = " & CInt(_Acc_OObId) & " and  ACC_Numer='" & element(2).ToString.Trim.ToUpper.Replace("'", "''") & "'")
                                    _DekretElement.PodmiotKontaOK(_KontoMa)
                                    _DekretElement.KontoMa = _KontoMa
                                Catch ex As Exception
                                    Dim _Sesja_Konta As CDNBase.ISession = Login.CreateSession()
                                    Dim _Konta As CDNKH.Konta = _Sesja_Konta.CreateObject("CDN.Konta")
                                    Dim _Nowe_Konto As CDNKH.Konto
                                    _Nowe_Konto = _Konta.AddNew()
                                    _Nowe_Konto.OkresId = _Acc_OObId

                                    Dim _Slowniki = Sesja.CreateObject("CDN.Konta")
                                    ' The parent is derived with the same last-hyphen rule as on
                                    ' the debit side; for example "202-ABC" yields the parent
                                    ' "202".
                                    Dim k_konto As CDNKH.Konto = _Slowniki.Item("ACC_OOBid = " & CInt(_Acc_OObId) & " and  ACC_Numer='" & Mid(element(2).ToString.Trim.ToUpper, 1, InStrRev(element(2).ToString.Trim.ToUpper, "-") - 1).Replace("'", "''") & "'")
                                    _Nowe_Konto.ParId = k_konto.ID

                                    If Kto_MA = 1 Then
                                        _Nowe_Konto.SlownikTyp = _Dekret.PodmiotTyp
                                        _Nowe_Konto.SlownikId = _Dekret.PodmiotID
                                        _Nowe_Konto.Nazwa = _Dekret.Podmiot.Nazwa1
                                        _Nowe_Konto.Segment = _Dekret.Podmiot.Akronim
                                    Else
                                        _Nowe_Konto.Nazwa = element(2).ToString.Trim.ToUpper
                                    End If

                                    ' The credit-side account is committed here in its own
                                    ' session, before the decree exists in the database.
                                    _Sesja_Konta.Save()

                                    Dim _KontoMa = Sesja.CreateObject("CDN.Konta").Item("ACC_OOBid = " & CInt(_Acc_OObId) & " and  ACC_Numer='" & element(2).ToString.Trim.ToUpper.Replace("'", "''") & "'")
                                    _DekretElement.KontoMa = _KontoMa
                                End Try

                            End If
                        ElseIf _Nazwa_Pola = "DeE_DokumentTyp".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.DokumentTyp = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_DokumentId".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.DokumentID = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_Rozrachunki".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.Rozrachunki = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_TerminRoz".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.TerminRoz = element(2).ToString.Trim
                            End If
                        ElseIf _Nazwa_Pola = "DeE_Korekta".Trim.ToUpper Then
                            If element(2).ToString.Trim <> "" Then
                                _DekretElement.Korekta = element(2).ToString.Trim
                            End If
                        End If
                    Next

                    ' One save writes the decree header and all the lines added to its element
                    ' collection. `_Dekret.ID` is read only after this save, so the returned ID is
                    ' the stored record's ID.
                    Sesja.Save()

                    'Wylogowywanie
                    Wylogowanie_Z_Optimy(_form)

                    'zwracanie_daniae
                    Return Return_OK_Tekst("{""DeN_DeNId"":" & _Dekret.ID & "}")

                Catch ex As Exception
                    ' Logging out on failure keeps the shared login from staying open after an
                    ' exception. The exception message is returned as the error text, and any
                    ' accounts already saved in their own sessions remain.
                    Wylogowanie_Z_Optimy(_form)
                    Return Return_Blad(ex.Message)
                End Try

            Else
                ' The login routine has already built the error response, so it is returned as is
                ' and no logout is attempted.
                Return _Odp
            End If
        Else
            ' An expired or unknown key never reaches login, so nothing needs to be closed here.
            Return Return_Blad("Sesja wygasła.")
        End If
    End Function

End Module

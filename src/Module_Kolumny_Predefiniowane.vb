''' <summary>
''' Turns placeholder names inside a SQL text into ready SQL expressions: display labels for coded
''' columns, concatenated addresses and names, and correlated subqueries that fetch one value from
''' related CDN tables. Each private field holds the expression for one placeholder.
''' Predefiniowane_Kolumny rewrites the same string with one Replace call per field, each call
''' working on the text the previous one produced. Every expression names outer-query columns
''' without a table prefix, so a placeholder only works in a query whose FROM clause supplies those
''' columns. The caller chooses whether each expansion also gets an alias named after its
''' placeholder.
''' </summary>
Module Module_Kolumny_Predefiniowane

    ''' <summary>
    ''' Builds the contractor address as street, house number, optional "/flat", postal code and
    ''' town, separated by spaces. The "/" part is added only when the trimmed flat number is
    ''' non-empty, so house 5 with flat 2 gives "5/2" and house 5 with a blank flat gives just "5".
    ''' </summary>
    Private P_ADRES_KNT As String = "(rtrim(Knt_Ulica) + ' ' + rtrim(Knt_NrDomu) +  case when rtrim(Knt_NrLokalu)<>'' then '/' + rtrim(Knt_NrLokalu) else '' end + ' ' +  rtrim(Knt_KodPocztowy) + ' ' + rtrim(Knt_Miasto))"

    ''' <summary>
    ''' Maps knt_export codes 0 to 7 to fixed Polish labels. Any other value, including NULL, falls
    ''' through to 'błędna wartość'.
    ''' </summary>
    Private P_KNT_EXPORT As String = "(case when knt_export=0 then 'krajowy' when knt_export=1 then 'pozaunijny' when knt_export=2 then 'pozaunijny (zwrot VAT)' when knt_export=3 then 'wewnątrzunijny' when knt_export=4 then 'wewnątrzunijny trójstronny' when knt_export=5 then 'podatnikiem jest nabywca' when knt_export=6 then 'poza terytorium kraju' when knt_export=7 then 'poza terytorium kraju (stawka np)' else 'błędna wartość' end)"
    Private P_KNT_RODZAJ As String = "(case when KNT_RODZAJ=1 then 'odbiorca' when KNT_RODZAJ=2 then 'dostawca' when KNT_RODZAJ=3 then 'konkurencja' when KNT_RODZAJ=4 then 'partner' else 'błędna wartość' end)"
    Private P_KNT_FINALNY As String = "(case when KNT_FINALNY=0 then 'firma' when KNT_FINALNY=1 then 'odbiorca finalny' else 'błędna wartość' end)"

    ''' <summary>
    ''' Takes the first BnkZdarzenia row for document type 1 or 101 that matches the outer TrN row's
    ''' subject type, subject ID and document ID. Rozliczono 0 gives '-', 2 gives 'R' and any other
    ''' value gives '?'. Rozliczono 1 gives 'N' when BZd_KwotaRoz is 0 and 'C' otherwise. With no
    ''' matching row the column is NULL, and with several rows TOP (1) without ORDER BY keeps
    ''' whichever the server returns first.
    ''' </summary>
    Private P_TRN_ROZLICZONY As String = "(SELECT top (1) CASE BZd_Rozliczono WHEN 0 THEN '-' WHEN 1 THEN (CASE WHEN BZd_KwotaRoz = 0 THEN 'N' ELSE 'C' END) " &
                                        " WHEN 2 THEN 'R' ELSE '?' END AS P_DOK_ROZLICZONO FROM CDN.BnkZdarzenia WHERE (BZd_DokumentTyp = 1 OR BZd_DokumentTyp = 101) AND (BZd_PodmiotTyp = TrN_PodmiotTyp) AND (BZd_PodmiotID = TrN_PodID) AND (BZd_DokumentID = TrN_TrNID))"


    'SRODKI TRWALE

    Private P_SrMU_Nazwa As String = "(SELECT top (1) SrMU_Nazwa FROM CDN.TrwaleMiejscaUzytkowania WHERE SrMU_SrTID = SrT_SrTID Order BY SrMU_SrMUID DESC)"
    ''' <summary>
    ''' This lookup and the three below fetch one column from CDN.Trwale keyed on SrH_SrTID, so the
    ''' outer query must expose SrH_SrTID. The P_SrMU_Nazwa subquery above instead needs SrT_SrTID
    ''' and takes the row with the highest SrMU_SrMUID.
    ''' </summary>
    Private P_SrT_Nazwa As String = "(SELECT top (1) SrT_Nazwa FROM CDN.Trwale WHERE SrT_SrTID = SrH_SrTID )"
    Private P_SrT_NrInwent As String = "(SELECT top (1) SrT_NrInwent FROM CDN.Trwale  WHERE SrT_SrTID = SrH_SrTID )"
    Private P_SrT_WartoscBilan As String = "(SELECT top (1) SrT_WartoscBilan FROM CDN.Trwale  WHERE SrT_SrTID = SrH_SrTID )"
    Private P_SrT_WartoscKoszt As String = "(SELECT top (1) SrT_WartoscKoszt FROM CDN.Trwale  WHERE SrT_SrTID = SrH_SrTID )"

    '------------------------------------

    Private P_PLN_KorektaRecznaCzas As String = "(DATEDIFF(hour, CONVERT(DATETIME, '1899-12-30 00:00:00', 102), PLN_KorektaRecznaCzas)  )"
    ''' <summary>
    ''' Both PLN expressions count hour boundaries between the fixed base moment in the literal and
    ''' the stored value. A value one day and eight hours after the base gives 32. Because DATEDIFF
    ''' counts boundaries crossed, minutes are dropped, so 7 h 45 min gives 7.
    ''' </summary>
    Private P_PLN_EkwiwalentCzas As String = "(DATEDIFF(hour, CONVERT(DATETIME, '1899-12-30 00:00:00', 102), PLN_EkwiwalentCzas)  )"

    ''' <summary>
    ''' Reads the employment type from the first PracEtaty row for the outer PRI_PraId. The table
    ''' alias reuses the placeholder name, which is harmless because a single Replace call never
    ''' rescans what it inserted.
    ''' </summary>
    Private P_PRI_PREETARodzajZatrudnienia As String = "(SELECT     TOP (1) P_PRI_PREETARodzajZatrudnienia.PRE_ETARodzajZatrudnienia " &
                                     " FROM   CDN.PracEtaty as P_PRI_PREETARodzajZatrudnienia WHERE (P_PRI_PREETARodzajZatrudnienia.PRE_PraId = PRI_PraId ))"

    ''' <summary>
    ''' Employee registered address, built by the same street, number, optional "/flat", postcode
    ''' and town rule as P_ADRES_KNT, but from PRE_MLD columns.
    ''' </summary>
    Private P_ADRES_PRAC As String = "(rtrim(PRE_MLDUlica) + ' ' + rtrim(PRE_MLDNrDomu) +  case when rtrim(PRE_MLDNrLokalu)<>'' then '/' + rtrim(PRE_MLDNrLokalu) else '' end + ' ' +  rtrim(PRE_MLDKodPocztowy) + ' ' + rtrim(PRE_MLDMiasto))"

    ''' <summary>
    ''' Joins the tax office's two name parts with a space. The outer RTRIM removes the trailing
    ''' space left when the second part is empty. The outer query must supply PRE_PODUrzSkarbId.
    ''' </summary>
    Private P_URZAD_NAZWA As String = "(SELECT top (1)  RTRIM(RTRIM(Urz_Nazwa1) + ' ' + RTRIM(Urz_Nazwa2))  AS Expr1 from CDN.Urzedy where Urz_UrzId=PRE_PODUrzSkarbId)"
    Private P_URZAD_AKRONIM As String = "(SELECT top (1) Urz_Akronim from CDN.Urzedy where Urz_UrzId=PRE_PODUrzSkarbId)"

    ''' <summary>
    ''' Pads UMW_TyuId to four digits and appends two one-character flags taken from the employee's
    ''' PracEtaty row with the highest PRE_PreId. For example, TyuId 110 with PrawoER 0 and
    ''' StNiepelnosp 1 gives "011001". If there is no PracEtaty row, the subquery is NULL, so the
    ''' whole value becomes NULL.
    ''' </summary>
    Private P_TYT_UBEZP_UMW_PraId As String = "(format(UMW_TyuId,'0000') + (SELECT TOP (1) CAST(nijkjkjk.PRE_PrawoER AS varchar(1)) + CAST(nijkjkjk.PRE_StNiepelnosp AS varchar(1)) FROM  CDN.PracEtaty as nijkjkjk WHERE (nijkjkjk .PRE_PraId = UMW_PraId) ORDER BY nijkjkjk.PRE_PreId DESC))"


    ''' <summary>
    ''' Self-lookup that only resolves when the outer query refers to the table by the name
    ''' TytUbezp; it returns that row's TyUb4 padded to four digits.
    ''' </summary>
    Private P_TYU_TyUb4 As String = "(SELECT     TOP (1) format(tbl_P_TYU_TyUb4.TYU_TyUb4,'0000')   FROM   CDN.TytUbezp as tbl_P_TYU_TyUb4 WHERE (tbl_P_TYU_TyUb4.TYU_TyuId = TytUbezp.TYU_TyuId ))"
    ''' <summary>
    ''' Pads the code to four digits and appends TYU_Opis from its third character on, dropping the
    ''' first two characters of the description.
    ''' </summary>
    Private P_TYUTyUb4_Nazwa As String = "(format(TYU_TyUb4,'0000') + substring(TYU_Opis,3,600))"
    ''' <summary>
    ''' Produces the same code-plus-description label as P_TYUTyUb4_Nazwa. It matches PRE_UBZTyuId
    ''' against TYU_TyUb4, not against TYU_TyuId.
    ''' </summary>
    Private P_PREUBZTyuId_Nazwa As String = "(SELECT     TOP (1) format(P_PREUBZTyuId_Nazwa.TYU_TyUb4,'0000') + substring(P_PREUBZTyuId_Nazwa.TYU_Opis,3,600)  FROM   CDN.TytUbezp as P_PREUBZTyuId_Nazwa WHERE (P_PREUBZTyuId_Nazwa.TYU_TyUb4 = PRE_UBZTyuId ))"
    '-------------------------------------------------------------------------------------------
    Private P_NAZWISKO_IMIE_UMW_PraId As String = "(SELECT top (1) rtrim(rtrim(asdsd.PRI_Nazwisko) + ' ' + rtrim(asdsd.PRI_Imie1)) as sasa from CDN.Pracidx as asdsd where asdsd.PRI_PraId=UMW_PraId)"
    ''' <summary>
    ''' The three Pracidx lookups are keyed on UMW_PraId from the outer contract row. In the
    ''' combined surname-and-name form above, the outer rtrim drops the trailing space when the
    ''' first name is blank.
    ''' </summary>
    Private P_NAZWISKO_UMW_PraId As String = "(SELECT top (1) rtrim(asdsd.PRI_Nazwisko)  as sasa from CDN.Pracidx as asdsd where asdsd.PRI_PraId=UMW_PraId)"
    Private P_IMIE_UMW_PraId As String = "(SELECT top (1) rtrim(asdsd.PRI_Imie1) as sasa from CDN.Pracidx as asdsd where asdsd.PRI_PraId=UMW_PraId)"
    ''' <summary>
    ''' Takes the health-fund code from the first PracEtaty row for the employee, with no ordering.
    ''' </summary>
    Private P_NFZ_UMW_PraId As String = "(SELECT top (1) asdsd11.PRE_KodKasyChorych from CDN.PracEtaty as asdsd11 where asdsd11.PRE_PraId=UMW_PraId)"


    '------------------------------------------
    Private P_KwotaDekl_21900 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_21900.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_21900 where tab_P_KwotaDekl_21900.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_21900.PPK_Numer = 21900 ),0))"
    ''' <summary>
    ''' Each KwotaDekl field returns PPK_Wartosc for the declaration amount whose PPK_Numer matches
    ''' its suffix, for the outer PPM_PPMId. isnull turns a missing row into 0, so these columns can
    ''' be summed without NULL checks.
    ''' </summary>
    Private P_KwotaDekl_22300 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_22300.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_22300 where tab_P_KwotaDekl_22300.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_22300.PPK_Numer = 22300 ),0))"
    Private P_KwotaDekl_41200 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_41200.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_41200 where tab_P_KwotaDekl_41200.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_41200.PPK_Numer = 41200 ),0))"
    Private P_KwotaDekl_21905 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_21905.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_21905 where tab_P_KwotaDekl_21905.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_21905.PPK_Numer = 21905 ),0))"
    Private P_KwotaDekl_22305 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_22305.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_22305 where tab_P_KwotaDekl_22305.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_22305.PPK_Numer = 22305 ),0))"
    Private P_KwotaDekl_41205 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_41205.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_41205 where tab_P_KwotaDekl_41205.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_41205.PPK_Numer = 41205 ),0))"
    Private P_KwotaDekl_21705 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_21705.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_21705 where tab_P_KwotaDekl_21705.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_21705.PPK_Numer = 21705 ),0))"
    Private P_KwotaDekl_29001 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_29001.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_29001 where tab_P_KwotaDekl_29001.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_29001.PPK_Numer = 29001 ),0))"
    Private P_KwotaDekl_29002 As String = "(isnull((SELECT top (1) tab_P_KwotaDekl_29002.PPK_Wartosc from CDN.PracPitKwoty as tab_P_KwotaDekl_29002 where tab_P_KwotaDekl_29002.PPK_PPMId=PPM_PPMId and tab_P_KwotaDekl_29002.PPK_Numer = 29002 ),0))"




    ''' <summary>
    ''' Joins the bank's two name parts for the outer BRa_BNaID and yields '' rather than NULL when
    ''' no bank matches.
    ''' </summary>
    Private P_NAZWA_BANKU As String = "(isnull((SELECT  top (1)    RTRIM(BNa_Nazwa1) + ' ' + RTRIM(BNa_Nazwa2) AS Expr1 FROM         CDN.BnkNazwy WHERE     (BNa_BNaId = BRa_BNaID)),''))"
    Private P_RKB_Obroty As String = "(SELECT  999 from cdn.BnkRaporty as tab_P_RKB_Obroty)"
    Private P_RKB_Przychody As String = "(SELECT  999 from cdn.BnkRaporty as tab_P_RKB_Przychody)"
    Private P_RKB_Rozchody As String = "(SELECT  999 from cdn.BnkRaporty as tab_P_RKB_Rozchody)"
    Private P_RKB_Stkoncowy As String = "(SELECT  999 from cdn.BnkRaporty as tab_P_RKB_Stkoncowy)"

    '-----------------------------
    Private P_STAWKA_VAT As String = "( SUBSTRING(Kon_Wartosc, 1, 5) )"

    ''' <summary>
    ''' Declaration types 15 to 20 are labelled 'Roczna'. For every other type, DkN_RokMiesiac % 100
    ''' keeps the last two digits as the month number, so 123407 becomes 7. That number goes to
    ''' CDN.MiesiacSlownie and the result is lower-cased.
    ''' </summary>
    Private P_PIT_Miesiac As String = "( case when DkN_TypDeklar IN(15,16,17,18,19,20) then 'Roczna' else lower(CDN.MiesiacSlownie(DkN_RokMiesiac%100)) end )"


    ''' <summary>
    ''' Maps declaration type codes to display names. Codes not listed, such as 15, 16, 17, 20 or
    ''' 122, give '???'.
    ''' </summary>
    Private P_PIT_Nazwa As String = "( case DkN_TypDeklar " &
                                                "when 1 then 'deklaracja VAT-7' " &
                                                " when 2 then 'deklaracja PIT-5'" &
                                                " when 3 then 'deklaracja PIT4'" &
                                                " when 4 then 'deklaracja ZNPR'" &
                                                " when 5 then 'deklaracja PIT11'" &
                                                " when 6 then 'deklaracja PIT8A'" &
                                                " when 7 then 'deklaracja PIT8B'" &
                                                " when 8 then 'deklaracja CIT2'" &
                                                " when 9 then 'deklaracja PIT40'" &
                                                " when 10 then 'deklaracja IFT1'" &
                                                " when 11 then 'deklaracja VATUE'" &
                                                " when 12 then 'deklaracja PIT5L'" &
                                                " when 13 then 'deklaracja VATUEA'" &
                                                " when 14 then 'deklaracja VATUEB'" &
                                                " when 18 then 'deklaracja PIT-4R'" &
                                                " when 19 then 'PIT-8AR'" &
                                                " when 21 then 'deklaracja PIT-8C'" &
                                                " when 100 then 'ZUA'" &
                                                " when 101 then 'ZIUA'" &
                                                " when 102 then 'ZCNA'" &
                                                " when 103 then 'ZCZA'" &
                                                " when 104 then 'ZWUA'" &
                                                " when 105 then 'ZZA'" &
                                                " when 120 then 'deklaracja DRA'" &
                                                " when 121 then 'RCA'" &
                                                " when 123 then 'RZA'" &
                                                " when 124 then 'RSA'" &
                                                " when 300 then 'deklaracja PFRON_INFD'" &
                                                " when 310 then 'WND'" &
                                                " when 311 then 'INF_DP'" &
                                                " when 320 then 'WNU'" &
                                                " when 321 then 'INF_UP'" &
                                                " else '???'" &
    " end)"
    ''' <summary>
    ''' Expands every known placeholder in _Par and returns the rewritten SQL. When _czy_kolumny is
    ''' True, " as &lt;placeholder&gt;" follows each inserted expression. That suits a select list,
    ''' so "P_KNT_RODZAJ, Knt_Miasto" becomes "(case ... end) as P_KNT_RODZAJ, Knt_Miasto". With
    ''' False, a condition such as "P_KNT_RODZAJ = 'dostawca'" becomes "(case ... end) =
    ''' 'dostawca'". True applies the alias to every occurrence, so each occurrence must sit where
    ''' an alias is allowed.
    ''' </summary>
    Public Function Predefiniowane_Kolumny(ByVal _Par As String, _czy_kolumny As Boolean) As String

        ' Start 1 and count -1 replace every occurrence. The default binary comparison makes
        ' matching case-sensitive, so a lower-case token stays unexpanded, while any longer
        ' identifier that contains a token is rewritten too.
        _Par = Replace(_Par, "P_ADRES_KNT", P_ADRES_KNT & IIf(_czy_kolumny, " as P_ADRES_KNT", ""), 1, -1)


        '----------------------------------------------------------------------------------------------
        _Par = Replace(_Par, "P_KNT_EXPORT", P_KNT_EXPORT & IIf(_czy_kolumny, " as P_KNT_EXPORT", ""), 1, -1)
        ' Each call scans the text produced by the calls before it. A placeholder must therefore
        ' not occur inside an expression inserted earlier, or it would be expanded a second time.
        ' Tokens that share a start, such as P_TYU_TyUb4 and P_TYUTyUb4_Nazwa, do not collide
        ' because neither is contained in the other.
        _Par = Replace(_Par, "P_KNT_RODZAJ", P_KNT_RODZAJ & IIf(_czy_kolumny, " as P_KNT_RODZAJ", ""), 1, -1)
        _Par = Replace(_Par, "P_KNT_FINALNY", P_KNT_FINALNY & IIf(_czy_kolumny, " as P_KNT_FINALNY", ""), 1, -1)
        _Par = Replace(_Par, "P_TRN_ROZLICZONY", P_TRN_ROZLICZONY & IIf(_czy_kolumny, " as P_TRN_ROZLICZONY", ""), 1, -1)


        _Par = Replace(_Par, "P_PLN_KorektaRecznaCzas", P_PLN_KorektaRecznaCzas & IIf(_czy_kolumny, " as P_PLN_KorektaRecznaCzas", ""), 1, -1)
        _Par = Replace(_Par, "P_PLN_EkwiwalentCzas", P_PLN_EkwiwalentCzas & IIf(_czy_kolumny, " as P_PLN_EkwiwalentCzas", ""), 1, -1)

        _Par = Replace(_Par, "P_PRI_PREETARodzajZatrudnienia", P_PRI_PREETARodzajZatrudnienia & IIf(_czy_kolumny, " as P_PRI_PREETARodzajZatrudnienia", ""), 1, -1)

        'adress_pracownika
        _Par = Replace(_Par, "P_ADRES_PRAC", P_ADRES_PRAC & IIf(_czy_kolumny, " as P_ADRES_PRAC", ""), 1, -1)
        _Par = Replace(_Par, "P_URZAD_NAZWA", P_URZAD_NAZWA & IIf(_czy_kolumny, " as P_URZAD_NAZWA", ""), 1, -1)
        _Par = Replace(_Par, "P_URZAD_AKRONIM", P_URZAD_AKRONIM & IIf(_czy_kolumny, " as P_URZAD_AKRONIM", ""), 1, -1)

        _Par = Replace(_Par, "P_TYT_UBEZP_UMW_PraId", P_TYT_UBEZP_UMW_PraId & IIf(_czy_kolumny, " as P_TYT_UBEZP_UMW_PraId", ""), 1, -1)

        _Par = Replace(_Par, "P_TYU_TyUb4", P_TYU_TyUb4 & IIf(_czy_kolumny, " as P_TYU_TyUb4", ""), 1, -1)
        _Par = Replace(_Par, "P_TYUTyUb4_Nazwa", P_TYUTyUb4_Nazwa & IIf(_czy_kolumny, " as P_TYUTyUb4_Nazwa", ""), 1, -1)

        _Par = Replace(_Par, "P_PREUBZTyuId_Nazwa", P_PREUBZTyuId_Nazwa & IIf(_czy_kolumny, " as P_PREUBZTyuId_Nazwa", ""), 1, -1)

        _Par = Replace(_Par, "P_NAZWISKO_IMIE_UMW_PraId", P_NAZWISKO_IMIE_UMW_PraId & IIf(_czy_kolumny, " as P_NAZWISKO_IMIE_UMW_PraId", ""), 1, -1)
        _Par = Replace(_Par, "P_NAZWISKO_UMW_PraId", P_NAZWISKO_UMW_PraId & IIf(_czy_kolumny, " as P_NAZWISKO_UMW_PraId", ""), 1, -1)
        _Par = Replace(_Par, "P_IMIE_UMW_PraId", P_IMIE_UMW_PraId & IIf(_czy_kolumny, " as P_IMIE_UMW_PraId", ""), 1, -1)
        _Par = Replace(_Par, "P_NFZ_UMW_PraId", P_NFZ_UMW_PraId & IIf(_czy_kolumny, " as P_NFZ_UMW_PraId", ""), 1, -1)


        'PIT--------------------------------------------------------------
        _Par = Replace(_Par, "P_KwotaDekl_21900", P_KwotaDekl_21900 & IIf(_czy_kolumny, " as P_KwotaDekl_21900", ""), 1, -1)
        ' The nine PIT placeholders differ only in their final digits and none contains another,
        ' so their order relative to each other does not matter.
        _Par = Replace(_Par, "P_KwotaDekl_22300", P_KwotaDekl_22300 & IIf(_czy_kolumny, " as P_KwotaDekl_22300", ""), 1, -1)
        _Par = Replace(_Par, "P_KwotaDekl_41200", P_KwotaDekl_41200 & IIf(_czy_kolumny, " as P_KwotaDekl_41200", ""), 1, -1)
        _Par = Replace(_Par, "P_KwotaDekl_21905", P_KwotaDekl_21905 & IIf(_czy_kolumny, " as P_KwotaDekl_21905", ""), 1, -1)
        _Par = Replace(_Par, "P_KwotaDekl_22305", P_KwotaDekl_22305 & IIf(_czy_kolumny, " as P_KwotaDekl_22305", ""), 1, -1)
        _Par = Replace(_Par, "P_KwotaDekl_41205", P_KwotaDekl_41205 & IIf(_czy_kolumny, " as P_KwotaDekl_41205", ""), 1, -1)
        _Par = Replace(_Par, "P_KwotaDekl_21705", P_KwotaDekl_21705 & IIf(_czy_kolumny, " as P_KwotaDekl_21705", ""), 1, -1)
        _Par = Replace(_Par, "P_KwotaDekl_29001", P_KwotaDekl_29001 & IIf(_czy_kolumny, " as P_KwotaDekl_29001", ""), 1, -1)
        _Par = Replace(_Par, "P_KwotaDekl_29002", P_KwotaDekl_29002 & IIf(_czy_kolumny, " as P_KwotaDekl_29002", ""), 1, -1)


        _Par = Replace(_Par, "P_NAZWA_BANKU", P_NAZWA_BANKU & IIf(_czy_kolumny, " as P_NAZWA_BANKU", ""), 1, -1)
        _Par = Replace(_Par, "P_RKB_Obroty", P_RKB_Obroty & IIf(_czy_kolumny, " as P_RKB_Obroty", ""), 1, -1)
        _Par = Replace(_Par, "P_RKB_Przychody", P_RKB_Przychody & IIf(_czy_kolumny, " as P_RKB_Przychody", ""), 1, -1)
        _Par = Replace(_Par, "P_RKB_Rozchody", P_RKB_Rozchody & IIf(_czy_kolumny, " as P_RKB_Rozchody", ""), 1, -1)
        _Par = Replace(_Par, "P_RKB_Stkoncowy", P_RKB_Stkoncowy & IIf(_czy_kolumny, " as P_RKB_Stkoncowy", ""), 1, -1)


        'VAT---------------------------------------------------------------------
        _Par = Replace(_Par, "P_STAWKA_VAT", P_STAWKA_VAT & IIf(_czy_kolumny, " as P_STAWKA_VAT", ""), 1, -1)
        'SRODKI TRWALE
        _Par = Replace(_Par, "P_SrMU_Nazwa", P_SrMU_Nazwa & IIf(_czy_kolumny, " as P_SrMU_Nazwa", ""), 1, -1)
        _Par = Replace(_Par, "P_SrT_NrInwent", P_SrT_NrInwent & IIf(_czy_kolumny, " as P_SrT_NrInwent", ""), 1, -1)
        _Par = Replace(_Par, "P_SrT_Nazwa", P_SrT_Nazwa & IIf(_czy_kolumny, " as P_SrT_Nazwa", ""), 1, -1)
        _Par = Replace(_Par, "P_SrT_WartoscBilan", P_SrT_WartoscBilan & IIf(_czy_kolumny, " as P_SrT_WartoscBilan", ""), 1, -1)
        _Par = Replace(_Par, "P_SrT_WartoscKoszt", P_SrT_WartoscKoszt & IIf(_czy_kolumny, " as P_SrT_WartoscKoszt", ""), 1, -1)
        _Par = Replace(_Par, "P_PIT_Miesiac", P_PIT_Miesiac & IIf(_czy_kolumny, " as P_PIT_Miesiac", ""), 1, -1)
        _Par = Replace(_Par, "P_PIT_Nazwa", P_PIT_Nazwa & IIf(_czy_kolumny, " as P_PIT_Nazwa", ""), 1, -1)


        ' Concatenating with "" yields an empty String rather than Nothing if Replace returned
        ' Nothing.
        Return _Par & ""
    End Function


End Module

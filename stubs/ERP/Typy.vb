' A plain stand-in for the ERP's COM API, not the ERP: the record and collection types the
' code names. Each record maps its properties to its table's columns with <Kol(...)>; the
' collection classes name the table and ID column (ErpStandIn.Kolekcja does the work).
Imports ErpStandIn

Namespace CDNHeal

Partial Public Class Operatorzy
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType([Operator]), "CDN.Operatorzy", "Ope_OpeID", True)
    End Sub
End Class

Partial Public Class Kategorie
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Kategoria), "CDN.Kategorie", "Kat_KatID")
    End Sub
End Class

Partial Public Class Kontrahenci
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Kontrahent), "CDN.Kontrahenci", "Knt_KntId")
    End Sub
End Class

Partial Public Class [Operator]
    Inherits ErpStandIn.Rekord
    <Kol("Ope_Administrator")> Public Property Administrator As Object
    <Kol("Ope_Haslo")> Public Property Haslo As Object
    <Kol("Ope_HasloChk")> Public Property HasloChk As Object
    <Kol("Ope_Kod")> Public Property Kod As Object
    <Kol("Ope_KopiaBezpieczenstwa")> Public Property KopiaBezpieczenstwa As Object
    <Kol("Ope_ModulANL")> Public Property ModulANL As Object
    <Kol("Ope_ModulBIU")> Public Property ModulBIU As Object
    <Kol("Ope_ModulCRM")> Public Property ModulCRM As Object
    <Kol("Ope_ModulDET")> Public Property ModulDET As Object
    <Kol("Ope_ModulFA")> Public Property ModulFA As Object
    <Kol("Ope_ModulHAP")> Public Property ModulHAP As Object
    <Kol("Ope_ModulKB")> Public Property ModulKB As Object
    <Kol("Ope_ModulKBP")> Public Property ModulKBP As Object
    <Kol("Ope_ModulKH")> Public Property ModulKH As Object
    <Kol("Ope_ModulKHP")> Public Property ModulKHP As Object
    <Kol("Ope_ModulKP")> Public Property ModulKP As Object
    <Kol("Ope_ModulMAG")> Public Property ModulMAG As Object
    <Kol("Ope_ModulOBD")> Public Property ModulOBD As Object
    <Kol("Ope_ModulPK")> Public Property ModulPK As Object
    <Kol("Ope_ModulPKXL")> Public Property ModulPKXL As Object
    <Kol("Ope_ModulSRW")> Public Property ModulSRW As Object
    <Kol("Ope_ModulST")> Public Property ModulST As Object
    <Kol("Ope_Nazwisko")> Public Property Nazwa1 As Object
    <Kol("Ope_Nieaktywny")> Public Property Nieaktywny As Object
    <Kol("Ope_Opis")> Public Property Opis As Object
    <Kol("Ope_PelneMenu")> Public Property PelneMenu As Object
    <Kol("Ope_BazStartowaID")> Public Property Startowa As Object
    <Kol("Ope_TylkoStartowa")> Public Property TylkoStartowa As Object
End Class

Partial Public Class Baza
    Inherits ErpStandIn.Rekord
End Class

Partial Public Class DefinicjaDokumentu
    Inherits ErpStandIn.Rekord
End Class

Partial Public Class Kategoria
    Inherits ErpStandIn.Rekord
    <Kol("Kat_Budzet")> Public Property Budzet As Object
    <Kol("Kat_Detal")> Public Property Detal As Object
    <Kol("Kat_ElixirO1")> Public Property ElixirO1 As Object
    <Kol("Kat_ElixirO2")> Public Property ElixirO2 As Object
    <Kol("Kat_ElixirO3")> Public Property ElixirO3 As Object
    <Kol("Kat_ElixirO4")> Public Property ElixirO4 As Object
    <Kol("Kat_Fiskalny")> Public Property Fiskalny As Object
    <Kol("Kat_Flaga")> Public Property Flaga As Object
    <Kol("Kat_KodSzczegol")> Public Property Kod As Object
    <Kol("Kat_KodOgolny")> Public Property KodOgolny As Object
    <Kol("Kat_KolumnaKPIR")> Public Property KolumnaKPIR As Object
    <Kol("Kat_KolumnaRycz")> Public Property KolumnaRycz As Object
    <Kol("Kat_KontoSegmentMA")> Public Property KontoSegmentMA As Object
    <Kol("Kat_KontoSegmentWN")> Public Property KontoSegmentWN As Object
    <Kol("Kat_Kwota")> Public Property Kwota As Object
    <Kol("Kat_Nieaktywny")> Public Property Nieaktywny As Object
    <Kol("Kat_Odliczenia")> Public Property Odliczenia As Object
    <Kol("Kat_Opis")> Public Property Opis As Object
    <Kol("Kat_Poziom")> Public Property Poziom As Object
    <Kol("Kat_RodzajZakupu")> Public Property RodzajZakupu As Object
    <Kol("Kat_Stawka")> Public Property Stawka As Object
    <Kol("Kat_Typ")> Public Property Typ As Object
    <Kol("Kat_Udzial")> Public Property Udzial As Object
    <Kol("Kat_WzID")> Public Property WzID As Object
    <Kol("Kat_Zrodlowa")> Public Property Zrodlowa As Object
End Class

Partial Public Class Kontrahent
    Inherits ErpStandIn.Rekord
    <Kol("Knt_")> Public ReadOnly Property Adres As New ErpStandIn.Adres
    <Kol("Knt_Kod")> Public Property Akronim As Object
    <Kol("Knt_Email")> Public Property Email As Object
    <Kol("Knt_Export")> Public Property Export As Object
    <Kol("Knt_Finalny")> Public Property Finalny As Object
    <Kol("Knt_FplID")> Public Property FPlID As Object
    <Kol("Knt_Nazwa1")> Public Property Nazwa1 As Object
    <Kol("Knt_Nazwa2")> Public Property Nazwa2 As Object
    <Kol("Knt_Nazwa3")> Public Property Nazwa3 As Object
    <Kol("Knt_")> Public ReadOnly Property NumerNIP As New ErpStandIn.NumerNIP
    <Kol("Knt_OsNazwisko")> Public Property OsNazwisko As Object
    <Kol("Knt_Pesel")> Public Property Pesel As Object
    <Kol("Knt_PowiazanyUoV")> Public Property PowiazanyUoV As Object
    <Kol("Knt_Rodzaj_Dostawca")> Public Property Rodzaj_Dostawca As Object
    <Kol("Knt_Rodzaj_Konkurencja")> Public Property Rodzaj_Konkurencja As Object
    <Kol("Knt_Rodzaj_Odbiorca")> Public Property Rodzaj_Odbiorca As Object
    <Kol("Knt_Rodzaj_Partner")> Public Property Rodzaj_Partner As Object
    <Kol("Knt_Rodzaj_Potencjalny")> Public Property Rodzaj_Potencjalny As Object
    <Kol("Knt_Telefon1")> Public Property Telefon As Object
End Class

End Namespace

Namespace CDNPrac

Partial Public Class Pracownicy
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Pracownik), "CDN.Pracidx", "PRI_PraId")
    End Sub
    ' Employees are filtered as PRA_PraId; their rows carry PRI_PraId.
    Protected Overrides Function Filtr(f As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(f, "\bPRA_", "PRI_", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function
End Class

Partial Public Class Umowa
    Inherits ErpStandIn.Rekord
    <Kol("UMW_Brutto")> Public Property Brutto As Object
    <Kol("UMW_DzlId")> Public Property DzlId As Object
    <Kol("UMW_Fis")> Public Property FIS As Object
    <Kol("UMW_JestZUS")> Public Property JestZUS As Object
    <Kol("UMW_KosztyKwota")> Public Property KosztyKwota As Object
    <Kol("UMW_KosztyProc")> Public Property KosztyProcent As Object
    <Kol("UMW_KwotaNastWyp")> Public Property KwotaNastWyp As Object
    <Kol("UMW_ListaPlacSymbol")> Public Property ListaPlacSymbol As Object
    <Kol("UMW_")> Public ReadOnly Property Numerator As New OP_KASBOLib.Numerator
    <Kol("UMW_Data")> Public ReadOnly Property Okres As New ErpStandIn.Okres(Me)
    <Kol("UMW_Opis")> Public Property Opis As Object
    <Kol("UMW_PomnZUS")> Public Property PomnZUS As Object
    <Kol("UMW_Rodzaj")> Public Property Rodzaj As Object
    <Kol("UMW_")> Public ReadOnly Property Skladnik As New ErpStandIn.Skladnik
    <Kol("UMW_Splacona")> Public Property Splacona As Object
    <Kol("UMW_Splacono")> Public Property Splacono As Object
    <Kol("UMW_StawkaPodatku")> Public Property StawkaPodatku As Object
    <Kol("UMW_Symbol")> Public Property Symbol As Object
    <Kol("UMW_TumId")> Public Property TumId As Object
    <Kol("UMW_Tytul")> Public Property Tytul As Object
    <Kol("UMW_")> Public ReadOnly Property Ubezp As New ErpStandIn.Ubezp
    <Kol("UMW_Wartosc")> Public Property Wartosc As Object
    <Kol("UMW_WgBrutto")> Public Property WgBrutto As Object
    <Kol("UMW_Zus")> Public Property ZUS As Object
End Class

Partial Public Class IPracownik
    Inherits ErpStandIn.Rekord
    Public ReadOnly Property CzasPracy As Object
        Get
            Return New OP_KALBLib.CzasPracy(Me)
        End Get
    End Property
End Class

Partial Public Class Pracownik
    Inherits IPracownik
    Public ReadOnly Property Umowy As Object
        Get
            Return Dzieci("Umowy", "UMW_PraId", Function() New ErpStandIn.Kolekcja(GetType(Umowa), "CDN.Umowy", "UMW_UmwId"))
        End Get
    End Property
    Public ReadOnly Property Limity As Object
        Get
            Return Dzieci("Limity", "PLN_PraId", Function() New CDNBase.ClientCollection(GetType(OP_KALB2Lib.PracLimityElem), "CDN.PracLimit", "PLN_PlnId"))
        End Get
    End Property
End Class

End Namespace

Namespace CDNSlow

Partial Public Class TytUmowyColl
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(ErpStandIn.Wpis), "CDN.TytUmowy", "TUM_TumId")
    End Sub
End Class

End Namespace

Namespace CDNWypb

Partial Public Class ListyPlac
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(ListaPlac), "CDN.ListyPlac", "LPL_LplId")
    End Sub
End Class

Partial Public Class ListaPlac
    Inherits ErpStandIn.Rekord
    <Kol("LPL_DataDanych")> Public Property DataDanych As Object
    <Kol("LPL_DataDok")> Public Property DataDok As Object
    <Kol("LPL_Symbol")> Public Property DefinicjaDokumentu As Object
    <Kol("LPL_DzlId")> Public Property Dzial As Object
    <Kol("LPL_MiesiecyWstecz")> Public Property MiesiecyWstecz As Object
    <Kol("LPL_Nazwa")> Public Property Nazwa As Object
    <Kol("LPL_Oddelegowani")> Public Property Oddelegowani As Object
    <Kol("LPL_Data")> Public ReadOnly Property Okres As New ErpStandIn.Okres(Me)
    <Kol("LPL_ParentId")> Public Property ParentId As Object
    <Kol("LPL_Symbol")> Public Property Symbol As Object
    <Kol("LPL_Tryb")> Public Property Tryb As Object
    <Kol("LPL_Tymczasowi")> Public Property Tymczasowi As Object
End Class

End Namespace

Namespace CDNSrtb

Partial Public Class SrodkiTrwale
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(SrodekTrwaly), "CDN.Trwale", "SrT_SrTID")
    End Sub
End Class

Partial Public Class Samochody
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Samochod), "CDN.AutoEwid", "AuE_AuEID")
    End Sub
End Class

Partial Public Class SrodekTrwaly
    Inherits ErpStandIn.Rekord
    <Kol("SrT_Bilansowa")> Public Property Bilansowa As Object
    <Kol("SrT_DataAmo")> Public Property DataAmo As Object
    <Kol("SrT_DataLikw")> Public Property DataLikw As Object
    <Kol("SrT_DataPrz")> Public Property DataPrz As Object
    <Kol("SrT_DataUmo")> Public Property DataUmo As Object
    <Kol("SrT_DataZak")> Public Property DataZak As Object
    <Kol("SrT_Dokument")> Public Property Dokument As Object
    <Kol("SrT_Grupa")> Public Property Grupa As Object
    <Kol("SrT_Kategoria")> Public Property KategoriaOpis As Object
    <Kol("SrT_KatID")> Public Property KatID As Object
    <Kol("SrT_KontoAmKoszt")> Public Property KontoAmKoszt As Object
    <Kol("SrT_KontoAmRozn")> Public Property KontoAmRozn As Object
    <Kol("SrT_KontoGl")> Public Property KontoGl As Object
    <Kol("SrT_KontoUm")> Public Property KontoUm As Object
    <Kol("SrT_KRST")> Public Property KRST As Object
    <Kol("SrT_LikwDekID")> Public Property LikwDekID As Object
    <Kol("SrT_LikwDokument")> Public Property LikwDokument As Object
    <Kol("SrT_Likwidacja")> Public Property Likwidacja As Object
    <Kol("SrT_Metoda")> Public Property Metoda As Object
    <Kol("SrT_MetodaBil")> Public Property MetodaBil As Object
    <Kol("SrT_Nazwa")> Public Property Nazwa1 As Object
    <Kol("SrT_NrInwent")> Public Property NrInwent As Object
    <Kol("SrT_Opis")> Public Property Opis As Object
    <Kol("SrT_Rodzaj")> Public Property Rodzaj As Object
    <Kol("SrT_Sezonowy")> Public Property Sezonowy As Object
    <Kol("SrT_SezonowyBil")> Public Property SezonowyBil As Object
    <Kol("SrT_Stan")> Public Property Stan As Object
    <Kol("SrT_Stawka")> Public Property Stawka As Object
    <Kol("SrT_StawkaBil")> Public Property StawkaBil As Object
    <Kol("SrT_Typ")> Public Property Typ As Object
    <Kol("SrT_UlgaInwestyc")> Public Property UlgaInwestyc As Object
    <Kol("SrT_VaNID")> Public Property VaNId As Object
    <Kol("SrT_WartoscBilan")> Public Property WartoscBilan As Object
    <Kol("SrT_WartoscKoszt")> Public Property WartoscKoszt As Object
    <Kol("SrT_WBudowie")> Public Property WBudowie As Object
    <Kol("SrT_Wspolczynnik")> Public Property Wspolczynnik As Object
    <Kol("SrT_WspolczynnikBil")> Public Property WspolczynnikBil As Object
End Class

Partial Public Class Samochod
    Inherits ErpStandIn.Rekord
    <Kol("AuE_KlasaPoj")> Public Property KlasaPoj As Object
    <Kol("AuE_Limit")> Public Property Limit As Object
    <Kol("AuE_Marka")> Public Property Marka As Object
    <Kol("AuE_Nieaktywny")> Public Property Nieaktywny As Object
    <Kol("AuE_Opis")> Public Property Opis As Object
    <Kol("AuE_Pojemnosc")> Public Property Pojemnosc As Object
    <Kol("AuE_Pracownik")> Public Property Pracownik As Object
    <Kol("AuE_PrcAdres")> Public Property PrcAdres As Object
    <Kol("AuE_PrcId")> Public Property PrcId As Object
    <Kol("AuE_PrcNazwisko")> Public Property PrcNazwisko As Object
    <Kol("AuE_Rejestracja")> Public Property Rejestracja As Object
End Class

End Namespace

Namespace CDNHlmn

Partial Public Class DokumentyHaMag
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(ErpStandIn.Wpis), "CDN.TraNag", "TrN_TrNID")
    End Sub
End Class

End Namespace

Namespace CDNRVAT

Partial Public Class RejestryVAT
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(VAT), "CDN.VatNag", "VaN_VaNID")
    End Sub
End Class

Partial Public Class EwidencjeDodatkowe
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(EwidencjaDodatkowa), "CDN.EwidDodNag", "EDN_EDNID")
    End Sub
End Class

Partial Public Class VAT
    Inherits ErpStandIn.Rekord
    <Kol("VaN_AkcyzaProc")> Public Property AkcyzaProc As Object
    <Kol("VaN_AkcyzaWart")> Public Property AkcyzaWart As Object
    <Kol("VaN_AkcyzaWegiel")> Public Property AkcyzaWegiel As Object
    <Kol("VaN_AkcyzaWegiel_KolumnaKPR")> Public Property AkcyzaWegiel_KolumnaKPR As Object
    <Kol("VaN_AutoVat7Kasa")> Public Property AutoVat7Kasa As Object
    <Kol("VaN_CloProc")> Public Property CloProc As Object
    <Kol("VaN_CloWart")> Public Property CloWart As Object
    <Kol("VaN_DataKur")> Public Property DataKur As Object
    <Kol("VaN_DataKurDoVAT")> Public Property DataKurDoVAT As Object
    <Kol("VaN_DataObowiazkuPodatkowego")> Public Property DataObowiazkuPodatkowego As Object
    <Kol("VaN_DataOpe")> Public Property DataOpe As Object
    <Kol("VaN_DataPrawaOdliczenia")> Public Property DataPrawaOdliczenia As Object
    <Kol("VaN_DataWys")> Public Property DataWys As Object
    <Kol("VaN_DataZap")> Public Property DataZap As Object
    <Kol("VaN_DeklRokMies")> Public Property DeklRokMies As Object
    <Kol("VaN_DeklRokMiesKasa")> Public Property DeklRokMiesKasa As Object
    <Kol("VaN_Detal")> Public Property Detal As Object
    <Kol("VaN_Dokument")> Public Property Dokument As Object
    Public ReadOnly Property Elementy As Object
        Get
            Return Dzieci("Elementy", "VaT_VaNID", Function() New ErpStandIn.Kolekcja(GetType(VATElement), "CDN.VatTab", "VaT_VaTID"))
        End Get
    End Property
    <Kol("VaN_Export")> Public Property Export As Object
    <Kol("VaN_Finalny")> Public Property Finalny As Object
    <Kol("VaN_Fiskalna")> Public Property Fiskalna As Object
    <Kol("VaN_FplID")> Public Property FormaPlatnosci As Object
    <Kol("VaN_IdentKsieg")> Public Property IdentKsieg As Object
    <Kol("VaN_KatID")> Public Property Kategoria As Object
    <Kol("VaN_Kategoria")> Public Property KategoriaOpis As Object
    <Kol("VaN_KntKonto")> Public Property KntKonto As Object
    <Kol("VaN_Korekta")> Public Property Korekta As Object
    <Kol("VaN_KorektaDo")> Public Property KorektaDo As Object
    <Kol("VaN_KorektaVAT")> Public Property KorektaVAT As Object
    <Kol("VaN_KpRID")> Public Property KprID As Object
    <Kol("VaN_KursDoKsiegowania")> Public Property KursDoKsiegowania As Object
    <Kol("VaN_KursL")> Public Property KursL As Object
    <Kol("VaN_KursLDoVAT")> Public Property KursLDoVAT As Object
    <Kol("VaN_KursM")> Public Property KursM As Object
    <Kol("VaN_KursMDoVAT")> Public Property KursMDoVAT As Object
    Public ReadOnly Property KwotyDodatkowe As Object
        Get
            Return Dzieci("KwotyDodatkowe", "Kdd_VaNID", Function() New ErpStandIn.Kolekcja(GetType(KwotaDodatkowa), "CDN.KwotyDodatkowe", "Kdd_KddID"))
        End Get
    End Property
    <Kol("VaN_MetodaKasowa")> Public Property MetodaKasowa As Object
    <Kol("VaN_KntNazwa1")> Public Property Nazwa1 As Object
    <Kol("VaN_KntNazwa2")> Public Property Nazwa2 As Object
    <Kol("VaN_KntNazwa3")> Public Property Nazwa3 As Object
    <Kol("VaN_Pesel")> Public Property Pesel As Object
    Public Function PlatnoscDokumentu() As OP_KASBOLib.PlatnoscDokumentu
        Return New OP_KASBOLib.PlatnoscDokumentu(Dzieci("ZdarzeniaKB", "BZd_DokumentID", Function() New ErpStandIn.Kolekcja(GetType(OP_KASBOLib.ZdarzenieKB), "CDN.BnkZdarzenia", "BZd_BZdID")))
    End Function
    <Kol("VaN_PodatekVat")> Public Property PodatekVAT As Object
    <Kol("VaN_PodID")> Public Property PodID As Object
    <Kol("VaN_PodImpProc")> Public Property PodImpProc As Object
    <Kol("VaN_PodImpWart")> Public Property PodImpWart As Object
    Private ReadOnly _Podmiot As New ErpStandIn.Podmiot("PodID", "Knt")
    <Kol("VaN_")> Public Property Podmiot As Object
        Get
            Return _Podmiot
        End Get
        Set(v As Object)
            _Podmiot.Ustaw(v)
        End Set
    End Property
    <Kol("VaN_PodmiotTyp")> Public Property PodmiotTyp As Object
    <Kol("VaN_PodZalId")> Public Property PodmiotZaliczkowy As Object
    <Kol("VaN_RazemBrutto")> Public Property RazemBrutto As Object
    <Kol("VaN_RazemBruttoDoVAT")> Public Property RazemBruttoDoVAT As Object
    <Kol("VaN_RazemBruttoWal")> Public Property RazemBruttoWal As Object
    <Kol("VaN_RazemNetto")> Public Property RazemNetto As Object
    <Kol("VaN_RazemNettoDoVAT")> Public Property RazemNettoDoVAT As Object
    <Kol("VaN_NettoWal")> Public Property RazemNettoWal As Object
    <Kol("VaN_RazemVAT")> Public Property RazemVAT As Object
    <Kol("VaN_RazemVATDoVAT")> Public Property RazemVATDoVAT As Object
    <Kol("VaN_VatWal")> Public Property RazemVATWal As Object
    <Kol("VaN_Rejestr")> Public Property Rejestr As Object
    <Kol("VaN_Rodzaj")> Public Property Rodzaj As Object
    <Kol("VaN_RokMies")> Public Property RokMies As Object
    <Kol("VaN_Rolnik")> Public Property Rolnik As Object
    <Kol("VaN_RozliczacVat7")> Public Property RozliczacVAT As Object
    <Kol("VaN_RozliczacVatUE")> Public Property RozliczacVATUE As Object
    <Kol("VaN_Rozliczono")> Public Property Rozliczono As Object
    <Kol("VaN_RycID")> Public Property RycID As Object
    <Kol("VaN_Termin")> Public Property Termin As Object
    <Kol("VaN_TrnID")> Public Property TrNID As Object
    <Kol("VaN_TrybNettoVAT")> Public Property TrybNettoVAT As Object
    <Kol("VaN_Typ")> Public Property Typ As Object
    <Kol("VaN_VanOrgId")> Public Property VanOrgID As Object
    <Kol("VaN_Waluta")> Public Property Waluta As Object
    <Kol("VaN_WalutaDoVAT")> Public Property WalutaDoVAT As Object
    <Kol("VaN_WartoscZak")> Public Property WartoscZak As Object
    <Kol("VaN_Wewnetrzna")> Public Property Wewnetrzna As Object
    <Kol("VaN_WzID")> Public Property WzID As Object
    <Kol("VaN_Zaplata")> Public Property Zaplata As Object
End Class

Partial Public Class VATElement
    Inherits ErpStandIn.Rekord
    <Kol("VaT_Flaga")> Public Property Flaga As Object
    <Kol("VaT_Kat2Opis")> Public Property Kat2Opis As Object
    <Kol("VaT_KatID")> Public Property Kategoria As Object
    <Kol("VaT_Kat2ID")> Public Property Kategoria2 As Object
    <Kol("VaT_KatOpis")> Public Property KatOpis As Object
    <Kol("VaT_KolumnaKPR")> Public Property KolumnaKPR As Object
    <Kol("VaT_KolumnaRYC")> Public Property KolumnaRYC As Object
    <Kol("VaT_Netto")> Public Property Netto As Object
    <Kol("VaT_NettoWal")> Public Property NettoSys As Object
    <Kol("VaT_NettoDoVAT")> Public Property NettoSysDoVAT As Object
    <Kol("VaT_Odliczenia")> Public Property Odliczenia As Object
    <Kol("VaT_RodzajZakupu")> Public Property RodzajZakupu As Object
    <Kol("VaT_Stawka")> Public Property Stawka As Object
    <Kol("VaT_")> Public ReadOnly Property StawkaObj As New ErpStandIn.StawkaObj
    <Kol("VaT_VAT")> Public Property VAT As Object
    <Kol("VaT_VATWal")> Public Property VATSys As Object
    <Kol("VaT_VATDoVAT")> Public Property VATSysDoVAT As Object
End Class

Partial Public Class KwotaDodatkowa
    Inherits ErpStandIn.Rekord
    <Kol("Kdd_KatID")> Public Property Kategoria As Object
    <Kol("Kdd_Kat2ID")> Public Property Kategoria2 As Object
    <Kol("Kdd_KolumnaKPR")> Public Property KolumnaKPR As Object
    <Kol("Kdd_KolumnaRYC")> Public Property KolumnaRYC As Object
    <Kol("Kdd_Kwota")> Public Property Kwota As Object
    <Kol("Kdd_KontoWn")> Public Property Segment1 As Object
    <Kol("Kdd_KontoMa")> Public Property Segment2 As Object
End Class

Partial Public Class EwidencjaDodatkowa
    Inherits ErpStandIn.Rekord
    <Kol("EDN_DataKur")> Public Property DataKur As Object
    <Kol("EDN_DataOpe")> Public Property DataOpe As Object
    <Kol("EDN_DataWys")> Public Property DataWys As Object
    <Kol("EDN_FplID")> Public Property FormaPlatnosci As Object
    <Kol("EDN_KatID")> Public Property Kategoria As Object
    <Kol("EDN_KpRID")> Public Property KprID As Object
    <Kol("EDN_KursL")> Public Property KursL As Object
    <Kol("EDN_KursM")> Public Property KursM As Object
    <Kol("EDN_KwotaRazem")> Public Property KwotaRazem As Object
    Public ReadOnly Property KwotyDodatkowe As Object
        Get
            Return Dzieci("KwotyDodatkowe", "Kdd_EDNID", Function() New ErpStandIn.Kolekcja(GetType(KwotaDodatkowa), "CDN.KwotyDodatkowe", "Kdd_KddID"))
        End Get
    End Property
    <Kol("EDN_MagazynDocelowy")> Public Property MagazynDocelowy As Object
    <Kol("EDN_MagazynZrodlowy")> Public Property MagazynZrodlowy As Object
    <Kol("EDN_KntNazwa1")> Public Property Nazwa1 As Object
    <Kol("EDN_KntNazwa2")> Public Property Nazwa2 As Object
    <Kol("EDN_KntNazwa3")> Public Property Nazwa3 As Object
    <Kol("EDN_NumerObcy")> Public Property NumerObcy As Object
    <Kol("EDN_PodID")> Public Property PodID As Object
    Private ReadOnly _Podmiot As New ErpStandIn.Podmiot("PodID", "Knt")
    <Kol("EDN_")> Public Property Podmiot As Object
        Get
            Return _Podmiot
        End Get
        Set(v As Object)
            _Podmiot.Ustaw(v)
        End Set
    End Property
    <Kol("EDN_PodmiotTyp")> Public Property PodmiotTyp As Object
    <Kol("EDN_PodZalId")> Public Property PodmiotZaliczkowy As Object
    <Kol("EDN_Rejestr")> Public Property Rejestr As Object
    <Kol("EDN_RycID")> Public Property RycID As Object
    <Kol("EDN_Termin")> Public Property Termin As Object
    <Kol("EDN_Typ")> Public Property Typ As Object
    <Kol("EDN_Waluta")> Public Property Waluta As Object
End Class

End Namespace

Namespace CDNKPRR

Partial Public Class ZapisyKPR
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(ZapisKPR), "CDN.ZapisyKPR", "KPR_KPRID")
    End Sub
End Class

Partial Public Class ZapisKPR
    Inherits ErpStandIn.Rekord
    <Kol("KPR_Bufor")> Public Property Bufor As Object
    <Kol("KPR_DataOpe")> Public Property DataOpe As Object
    <Kol("KPR_Dokument")> Public Property Dokument As Object
    <Kol("KPR_Inne")> Public Property Inne As Object
    <Kol("KPR_KatID")> Public Property Kategoria As Object
    <Kol("KPR_Kategoria")> Public Property KategoriaOpis As Object
    <Kol("KPR_Lp")> Public Property Lp As Object
    <Kol("KPR_KntNazwa1")> Public Property Nazwa1 As Object
    <Kol("KPR_KntNazwa2")> Public Property Nazwa2 As Object
    <Kol("KPR_KntNazwa3")> Public Property Nazwa3 As Object
    <Kol("KPR_KntNipE")> Public Property NipE As Object
    <Kol("KPR_OpisKorekta")> Public Property OpisKorekta As Object
    <Kol("KPR_OrgId")> Public Property OrgID As Object
    <Kol("KPR_PodID")> Public Property PodID As Object
    Private ReadOnly _Podmiot As New ErpStandIn.Podmiot("PodID", "Knt")
    <Kol("KPR_")> Public Property Podmiot As Object
        Get
            Return _Podmiot
        End Get
        Set(v As Object)
            _Podmiot.Ustaw(v)
        End Set
    End Property
    <Kol("KPR_PodmiotTyp")> Public Property PodmiotTyp As Object
    <Kol("KPR_Pozostale")> Public Property Pozostale As Object
    <Kol("KPR_Reklama")> Public Property Reklama As Object
    <Kol("KPR_RokMies")> Public Property RokMies As Object
    <Kol("KPR_Sprzedaz")> Public Property Sprzedaz As Object
    <Kol("KPR_Towary")> Public Property Towary As Object
    <Kol("KPR_Uboczne")> Public Property Uboczne As Object
    <Kol("KPR_Uwagi")> Public Property Uwagi As Object
    <Kol("KPR_Wynagrodz")> Public Property Wynagrodz As Object
    <Kol("KPR_Zaszlosci")> Public Property Zaszlosci As Object
    <Kol("KPR_Zrodlo")> Public Property Zrodlo As Object
End Class

End Namespace

Namespace CDNKH

Partial Public Class Dekrety
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Dekret), "CDN.DekretyNag", "DeN_DeNId")
    End Sub
End Class

Partial Public Class DekretElementy
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(DekretElement), "CDN.DekretyElem", "DeE_DeEId")
    End Sub
End Class

Partial Public Class Konta
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Konto), "CDN.Konta", "Acc_AccId")
    End Sub
End Class

Partial Public Class Dekret
    Inherits ErpStandIn.Rekord
    <Kol("DeN_Bufor")> Public Property Bufor As Object
    <Kol("DeN_DataDok")> Public Property DataDok As Object
    <Kol("DeN_DataOpe")> Public Property DataOpe As Object
    <Kol("DeN_DataWys")> Public Property DataWys As Object
    <Kol("DeN_Dokument")> Public Property Dokument As Object
    <Kol("DeN_DziId")> Public Property DziID As Object
    Public ReadOnly Property Elementy As Object
        Get
            Return Dzieci("Elementy", "DeE_DeNId", Function() New DekretElementy)
        End Get
    End Property
    <Kol("DeN_IdentKsieg")> Public Property IdentKsieg As Object
    <Kol("DeN_IdentKsiegStr")> Public Property IdentKsiegText As Object
    <Kol("DeN_Kategoria")> Public ReadOnly Property Kategoria As New ErpStandIn.KategoriaOpis
    <Kol("DeN_KatId")> Public Property KatID As Object
    <Kol("DeN_Korekta")> Public Property KorektaAktywna As Object
    <Kol("DeN_KwotaMa")> Public Property KwotaMA As Object
    <Kol("DeN_KwotaWn")> Public Property KwotaWN As Object
    <Kol("DeN_NrDziennika")> Public Property NrDziennika As Object
    <Kol("DeN_NrKsiegi")> Public Property NrKsiegi As Object
    <Kol("DeN_OObId")> Public Property OObId As Object
    <Kol("DeN_OpisKorekta")> Public Property OpisKorekta As Object
    <Kol("DeN_OrgID")> Public Property OrgID As Object
    Public ReadOnly Property Podmiot As Object
        Get
            Return Znajdz(GetType(CDNHeal.Kontrahent), "CDN.Kontrahenci", "Knt_KntId", "Knt_KntId=" & CInt(PodmiotID))
        End Get
    End Property
    <Kol("DeN_PodmiotId")> Public Property PodmiotID As Object
    <Kol("DeN_PodmiotTyp")> Public Property PodmiotTyp As Object
    <Kol("DeN_Storno")> Public Property Storno As Object
    <Kol("DeN_Typ")> Public Property TypDekretu As Object
    <Kol("DeN_WzorzecId")> Public Property WzorzecId As Object
    <Kol("DeN_WzorzecTyp")> Public Property WzorzecTyp As Object
    <Kol("DeN_Zrodlo")> Public Property Zrodlo As Object
End Class

Partial Public Class DekretElement
    Inherits ErpStandIn.Rekord
    <Kol("DeE_DataKur")> Public Property DataKur As Object
    <Kol("DeE_DataOpe")> Public Property DataOpe As Object
    <Kol("DeE_DataWys")> Public Property DataWys As Object
    <Kol("DeE_Dokument")> Public Property Dokument As Object
    <Kol("DeE_DokumentId")> Public Property DokumentID As Object
    <Kol("DeE_DokumentTyp")> Public Property DokumentTyp As Object
    <Kol("DeE_FPlID")> Public Property FormaPlatnosci As Object
    <Kol("DeE_Kategoria")> Public Property KategoriaKod As Object
    <Kol("DeE_KatId")> Public Property KatID As Object
    <Kol("DeE_KontoMa")> Public Property KontoMa As Object
    <Kol("DeE_KontoWn")> Public Property KontoWn As Object
    <Kol("DeE_Korekta")> Public Property Korekta As Object
    <Kol("DeE_KursL")> Public Property KursL As Object
    <Kol("DeE_KursM")> Public Property KursM As Object
    <Kol("DeE_Kwota")> Public Property Kwota As Object
    <Kol("DeE_KwotaWal")> Public Property KwotaWal As Object
    <Kol("DeE_Lp")> Public Property Lp As Object
    <Kol("DeE_Platnosci")> Public Property Platnosci As Object
    Public Sub PodmiotKontaOK(konto As Object)
    End Sub
    <Kol("DeE_Rozrachunki")> Public Property Rozrachunki As Object
    <Kol("DeE_SlownikId")> Public Property SlownikId As Object
    <Kol("DeE_SlownikTyp")> Public Property SlownikTyp As Object
    <Kol("DeE_Termin")> Public Property Termin As Object
    <Kol("DeE_TerminRoz")> Public Property TerminRoz As Object
    <Kol("DeE_Waluta")> Public Property Waluta As Object
End Class

Partial Public Class Konto
    Inherits ErpStandIn.Rekord
    <Kol("Acc_Nazwa")> Public Property Nazwa As Object
    <Kol("Acc_OObId")> Public Property OkresId As Object
    <Kol("Acc_ParId")> Public Property ParId As Object
    <Kol("Acc_Segment")> Public Property Segment As Object
    <Kol("Acc_SlownikId")> Public Property SlownikId As Object
    <Kol("Acc_SlownikTyp")> Public Property SlownikTyp As Object
End Class

End Namespace

Namespace CDNDeklaracje

Partial Public Class Deklaracje
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(ErpStandIn.Wpis), "CDN.DeklNag", "DkN_DkNID")
    End Sub
End Class

End Namespace

Namespace OP_KASBOLib

Partial Public Class FormyPlatnosci
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(FormaPlatnosci), "CDN.FormyPlatnosci", "FPl_FPlId")
    End Sub
End Class

Partial Public Class Rachunki
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Rachunek), "CDN.BnkRachunki", "BRa_BRaID")
    End Sub
End Class

Partial Public Class RaportyKB
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(RaportKB), "CDN.BnkRaporty", "BRp_BRpID")
    End Sub
End Class

Partial Public Class ZapisyKB
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(ZapisKB), "CDN.BnkZapisy", "BZp_BZpID")
    End Sub
End Class

Partial Public Class FormaPlatnosci
    Inherits ErpStandIn.Rekord
    <Kol("FPl_Nazwa")> Public Property Nazwa As Object
    <Kol("FPl_NieAktywny")> Public Property Nieaktywny As Object
    <Kol("FPl_BRaId")> Public Property Rachunek As Object
    <Kol("FPl_Termin")> Public Property Termin As Object
    <Kol("FPl_Typ")> Public Property Typ As Object
End Class

Partial Public Class Rachunek
    Inherits ErpStandIn.Rekord
    <Kol("BRa_Akronim")> Public Property Akronim As Object
    <Kol("BRa_BNaID")> Public Property Bank As Object
    <Kol("BRa_Nazwa")> Public Property Nazwa As Object
    <Kol("BRa_RachunekNr")> Public Property RachunekNr As Object
    <Kol("BRa_Symbol")> Public Property Symbol As Object
End Class

Partial Public Class RaportKB
    Inherits ErpStandIn.Rekord
    <Kol("BRp_DataDok")> Public Property DataOtw As Object
    <Kol("BRp_DataZam")> Public Property DataZam As Object
    <Kol("BRp_NumerObcy")> Public Property NumerObcy As Object
    <Kol("BRp_BRaID")> Public Property Rachunek As Object
    <Kol("BRp_Zamkniety")> Public Property Zamkniety As Object
End Class

Partial Public Class ZapisKB
    Inherits ErpStandIn.Rekord
    <Kol("BZp_BNaID")> Public Property Bank As Object
    <Kol("BZp_DataDok")> Public Property DataDok As Object
    <Kol("BZp_DataKur")> Public Property DataKur As Object
    <Kol("BZp_IBAN")> Public Property IBAN As Object
    <Kol("BZp_KKrID")> Public Property KartaKr As Object
    <Kol("BZp_KartaDW")> Public Property KartaKrDW As Object
    <Kol("BZp_KartaNr")> Public Property KartaKrNr As Object
    <Kol("BZp_KatID")> Public Property Kategoria As Object
    <Kol("BZp_Kierunek")> Public Property Kierunek As Object
    <Kol("BZp_KolumnaKPR")> Public Property KolumnaKPR As Object
    <Kol("BZp_KontoPrzeciwstawne")> Public Property KontoPrzeciwstawne As Object
    <Kol("BZp_KursL")> Public Property KursL As Object
    <Kol("BZp_KursM")> Public Property KursM As Object
    <Kol("BZp_Kwota")> Public Property Kwota As Object
    <Kol("BZp_KwotaSys")> Public Property KwotaSys As Object
    <Kol("BZp_MagazynWalut")> Public Property MagazynWalut As Object
    <Kol("BZp_Nazwa1")> Public Property Nazwa1 As Object
    <Kol("BZp_Nazwa2")> Public Property Nazwa2 As Object
    <Kol("BZp_Nazwa3")> Public Property Nazwa3 As Object
    <Kol("BZp_")> Public ReadOnly Property Numerator As New OP_KASBOLib.Numerator
    <Kol("BZp_NumerObcy")> Public Property NumerObcy As Object
    <Kol("BZp_Opis")> Public Property Opis As Object
    Private ReadOnly _Podmiot As New ErpStandIn.Podmiot("PodmiotID", "")
    <Kol("BZp_")> Public Property Podmiot As Object
        Get
            Return _Podmiot
        End Get
        Set(v As Object)
            _Podmiot.Ustaw(v)
        End Set
    End Property
    <Kol("BZp_PodmiotRachunekLp")> Public Property PodmiotRachunekLp As Object
    <Kol("BZp_PodmiotTyp")> Public Property PodTypZrodla As Object
    <Kol("BZp_BRaID")> Public Property Rachunek As Object
    <Kol("BZp_RachunekNr")> Public Property RachunekNr As Object
    <Kol("BZp_BRpID")> Public Property RaportKB As Object
    <Kol("BZp_RelID")> Public Property RelID As Object
    <Kol("BZp_RelTyp")> Public Property RelTyp As Object
    <Kol("BZp_Rozliczono")> Public Property Rozliczono As Object
    <Kol("BZp_Typ")> Public Property Typ As Object
    <Kol("BZp_Waluta")> Public Property Waluta As Object
    <Kol("BZp_WalutaDok")> Public Property WalutaDok As Object
    <Kol("BZp_WgKursuMW")> Public Property WgKursuMW As Object
    <Kol("BZp_Wynagrodzenie")> Public Property Wynagrodzenie As Object
End Class

Partial Public Class ZdarzenieKB
    Inherits ErpStandIn.Rekord
    <Kol("BZd_FplID")> Public Property FormaPlatnosci As Object
    <Kol("BZd_Kwota")> Public Property Kwota As Object
    <Kol("BZd_Termin")> Public Property Termin As Object
End Class

Partial Public Class Numerator
    Inherits ErpStandIn.Czesc
    <Kol("DDfID")> Public Property DefinicjaDokumentu As Object
    Public Property Rejestr As Object
End Class

Partial Public Class PlatnoscDokumentu
    Public ReadOnly Property ZdarzeniaKB As Object
    Friend Sub New(zdarzenia As Object)
        ZdarzeniaKB = zdarzenia
    End Sub
End Class

Partial Public Class ZdarzenieKBClass
    Inherits ZdarzenieKB
End Class

End Namespace

Namespace OP_KALBLib

Partial Public Class NieobecnosciServ
    Inherits ErpStandIn.Kolekcja
    Public Sub New()
        MyBase.New(GetType(Nieobecnosc), "CDN.PracNieobec", "PNB_PnbId")
    End Sub
End Class

Partial Public Class INieobecnosc
    Inherits ErpStandIn.Rekord
    <Kol("PNB_Calodzienna")> Public Property Calodzienna As Object
    <Kol("PNB_DniKalend")> Public Property DniKalend As Object
    <Kol("PNB_DniPracy")> Public Property DniPracy As Object
    <Kol("PNB_Godz")> Public Property Godz As Object
    <Kol("PNB_KodNieobecnosci")> Public Property KodNieobecnosci As Object
    <Kol("PNB_KontynuacjaOZ")> Public Property KontynuacjaOZ As Object
    <Kol("PNB_NaPodstPoprzNB")> Public Property NaPodstPoprzNB As Object
    <Kol("PNB_Numer")> Public Property Numer As Object
    <Kol("PNB_Okres")> Public ReadOnly Property Okres As New ErpStandIn.Okres(Me)
    <Kol("PNB_Opis")> Public Property Opis As Object
    <Kol("PNB_PierwszyDzienChor")> Public Property PierwszyDzienChor As Object
    <Kol("PNB_PomnZasilek")> Public Property PomnZasilek As Object
    <Kol("PNB_PrzedluzenieOZ")> Public Property PrzedluzenieOZ As Object
    <Kol("PNB_Przyczyna")> Public Property Przyczyna As Object
    <Kol("PNB_RozliczData")> Public Property RozliczData As Object
    <Kol("PNB_RozliczWDniu")> Public Property RozliczWDniu As Object
    <Kol("PNB_Seria")> Public Property Seria As Object
    <Kol("PNB_Tryb")> Public Property Tryb As Object
    <Kol("PNB_TnbId")> Public Property Typ As Object
    <Kol("PNB_TyuId")> Public Property TyUb4 As Object
    <Kol("PNB_UrlopNaZadanie")> Public Property UrlopNaZadanie As Object
    <Kol("PNB_WymiarL")> Public Property WymiarL As Object
    <Kol("PNB_WymiarM")> Public Property WymiarM As Object
    <Kol("PNB_ZlecZasilekPIT")> Public Property ZlecZasilekPIT As Object
    <Kol("PNB_ZwolnDostarczone")> Public Property ZwolnDostarczone As Object
    <Kol("PNB_ZwolnWystawione")> Public Property ZwolnWystawione As Object
End Class

Partial Public Class LimitNieobecnosci
    Inherits ErpStandIn.Rekord
End Class

Partial Public Class CzasPracy
    Private ReadOnly pracownik As CDNPrac.IPracownik
    Friend Sub New(pracownik As CDNPrac.IPracownik)
        Me.pracownik = pracownik
    End Sub
    Public ReadOnly Property Nieobecnosci As Object
        Get
            Return pracownik.Dzieci("Nieobecnosci", "PNB_PraId", Function() New NieobecnosciServ)
        End Get
    End Property
End Class

Partial Public Class Nieobecnosc
    Inherits INieobecnosc
End Class

End Namespace

Namespace OP_KALB2Lib

Partial Public Class PracLimityElem
    Inherits ErpStandIn.Rekord
    <Kol("PLN_EkwiwalentCzas")> Public Property EkwiwalentCzas As Object
    <Kol("PLN_EkwiwalentF")> Public Property EkwiwalentF As Object
    <Kol("PLN_KorektaPomniejszajaca")> Public Property KorektaPomniejszajaca As Object
    <Kol("PLN_KorektaRecznaCzas")> Public Property KorektaRecznaCzas As Object
    <Kol("PLN_KorektaRecznaF")> Public Property KorektaRecznaF As Object
    <Kol("PLN_NaZadanie")> Public Property NaZadanie As Object
    <Kol("PLN_Okres")> Public ReadOnly Property Okres As New ErpStandIn.Okres(Me)
    Public Sub Przelicz(Optional tryb As Object = Nothing)
    End Sub
    <Kol("PLN_Rok")> Public Property Rok As Object
    <Kol("PLN_LnbId")> Public Property TypLimitu As Object
    <Kol("PLN_WaznyOd")> Public Property WaznyOd As Object
End Class

End Namespace

' A plain stand-in for the ERP's COM API, not the ERP: the members that only the project's
' dodaj_pracownika, edytuj_pracownika and ksieguj_HA_do_KH
' (src/GenerujDokumenty.Pracownicy_Rejestry_KB_Ksiegowanie_HA.vb) use.
Imports ErpStandIn

Namespace CDNPrac

Partial Public Class Pracownik
    <Kol("PRI_Kod")> Public Property Kod As Object
    <Kol("PRI_Nazwisko")> Public Property Nazwisko As Object
    <Kol("PRI_Imie1")> Public Property Imie1 As Object
End Class

End Namespace

Namespace CDNHlmn

Partial Public Class DokumentyHaMag
    ' Posts the trade document trnId of type typDok to the ledger: a new posting dated dataKs,
    ' made by the posting scheme sknId, for the document's number and subject; written at Save.
    Public Function Ksieguj(typDok As Integer, trnId As Integer, sknId As Integer, dataKs As Date) As Object
        Dim dok As Rekord = Item("TrN_TrNID=" & trnId)
        Dim typ = dok.Fields("TrN_TypDokumentu").Value
        If Not IsDBNull(typ) AndAlso CInt(typ) <> typDok Then Throw New Exception("Dokument " & trnId & " nie jest typu " & typDok & ".")
        Dim d As CDNKH.Dekret = Kolekcja.Utworz("CDN.DEKRETY", Sesja).AddNew()
        d.DataDok = dataKs
        d.DataOpe = dataKs
        d.WzorzecId = sknId
        d.Dokument = dok.Fields("TrN_NumerPelny").Value
        d.PodmiotTyp = dok.Fields("TrN_PodmiotTyp").Value
        d.PodmiotID = dok.Fields("TrN_PodID").Value
        Return d
    End Function
End Class

End Namespace

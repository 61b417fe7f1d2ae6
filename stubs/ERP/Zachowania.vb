' A plain stand-in for the ERP's COM API, not the ERP: per-type rules that the generic
' column mapping (Rdzen.vb) does not cover.
Imports ErpStandIn

Namespace CDNKH

    Partial Public Class Konto
        ' A new sub-account is numbered <parent's number>-<segment>; without a segment the
        ' segment is what its name has after the parent's number (the code names such an
        ' account with its full number).
        Protected Overrides Sub PrzedZapisem(d As Dictionary(Of String, Object))
            If Wiersz IsNot Nothing OrElse d.ContainsKey("Acc_Numer") OrElse ParId Is Nothing Then Return
            Dim rodzic = Sql.Wiersz(Sesja.Firma, Tabela, IdKol & " = " & CInt(ParId))
            If rodzic Is Nothing Then Throw New Exception("Nie znaleziono konta nadrzędnego " & ParId & ".")
            Dim numer = CStr(rodzic("Acc_Numer"))
            Dim seg = If(Me.Segment, "").ToString()
            Dim naz = If(Me.Nazwa, "").ToString()
            If seg = "" AndAlso naz.StartsWith(numer & "-") Then seg = naz.Substring(numer.Length + 1)
            d("Acc_Numer") = numer & "-" & seg
        End Sub
    End Class

End Namespace

Namespace OP_KASBOLib

    Partial Public Class ZdarzenieKB
        ' A document's payment event carries the document's subject.
        Protected Overrides Sub PrzedZapisem(d As Dictionary(Of String, Object))
            If TypeOf Rodzic Is CDNRVAT.VAT Then
                d("BZd_PodmiotTyp") = Rodzic.Fields("VaN_PodmiotTyp").Value
                d("BZd_PodmiotID") = Rodzic.Fields("VaN_PodID").Value
            End If
        End Sub
    End Class

End Namespace

Namespace CDNPrac

    Partial Public Class Pracownik
        ' An employee's data also sit in its employment record (CDN.PracEtaty), which the lists read.
        Protected Overrides Sub PoZapisie()
            Using cn As New SqlClient.SqlConnection(Sesja.Firma), cmd = cn.CreateCommand()
                cmd.CommandText = "UPDATE CDN.PracEtaty SET PRE_Kod = @k, PRE_Nazwisko = @n, PRE_Imie1 = @i WHERE PRE_PraId = @id"
                cmd.Parameters.AddWithValue("@id", ID)
                cmd.Parameters.AddWithValue("@k", Wiersz("PRI_Kod"))
                cmd.Parameters.AddWithValue("@n", Wiersz("PRI_Nazwisko"))
                cmd.Parameters.AddWithValue("@i", Wiersz("PRI_Imie1"))
                cn.Open()
                If cmd.ExecuteNonQuery() > 0 Then Return
                cmd.CommandText = "INSERT INTO CDN.PracEtaty (PRE_PraId, PRE_Kod, PRE_Nazwisko, PRE_Imie1) VALUES (@id, @k, @n, @i)"
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

End Namespace

Namespace ErpStandIn

    ' A general-ledger statement (CDN.ZestawieniaKH): Przelicz recalculates it, which here only
    ' stamps the time of the recalculation; written at Save.
    Public Class ZestawienieKH
        Inherits Rekord
        <Kol("ZKN_DataPrzeliczenia")> Public Property DataPrzeliczenia As Object
        Public Sub Przelicz()
            DataPrzeliczenia = Now
        End Sub
    End Class

End Namespace

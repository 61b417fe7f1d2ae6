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

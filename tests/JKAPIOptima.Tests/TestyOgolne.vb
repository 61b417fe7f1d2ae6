Imports Xunit

' J03, J04: the server time and the licence, which answer without a login.
<Collection("Usluga")>
Public Class TestyOgolne
    Private ReadOnly U As Usluga

    ''' <summary>
    ''' xUnit passes the instance shared by the "Usluga" collection.
    ''' </summary>
    Public Sub New(u As Usluga)
        Me.U = u
    End Sub

    <Fact>
    Public Sub J03_czas_serwera_podaje_biezacy_czas()
        Dim odp = U.Wywolaj("JK_czas_serwera")
        Assert.True(odp("success"))
        Dim czas As Date = Date.ParseExact(odp("results")("Data i czas serwera"), "yyyy-MM-dd HH:mm:ss", Nothing)
        ' Passes only if the service clock and the local clock, read in the same time zone, differ
        ' by at most one minute.
        Assert.InRange((Now - czas).TotalMinutes, -1, 1)
    End Sub

    <Fact>
    Public Sub J04_licencja_bez_serwera_licencji_zostaje_DEMO()
        ' The answer is read as raw text, so the key names, including the space and colon inside
        ' them, are checked exactly.
        Dim odp As String = U.Tekst("JK_Licencja")
        Assert.StartsWith("{""success"":true", odp)
        Assert.Contains("""Licencja w wersji: "":""DEMO""", odp)
        Assert.Contains("""Licencja do dnia: "":""DEMO""", odp)
    End Sub
End Class

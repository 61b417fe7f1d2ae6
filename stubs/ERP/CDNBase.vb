' A plain stand-in for the ERP's COM API, not the ERP: the application, login and session
' objects of namespace CDNBase. Login checks the configuration catalog; a session works on
' the company catalog through System.Data.SqlClient.
Imports System.Data.SqlClient

Namespace CDNBase

    Partial Public Class Application
        Public Property HASPServerCommandLine As String = ""

        Public ReadOnly Property HASPErrorDesc As String
            Get
                Return ""
            End Get
        End Property

        ' Operator, password and company must fit the configuration catalog; the 18 module
        ' flags are accepted and ignored.
        Public Function Login(operatorKod As String, haslo As String, firma As String,
                              Optional m1 As Boolean = False, Optional m2 As Boolean = False, Optional m3 As Boolean = False,
                              Optional m4 As Boolean = False, Optional m5 As Boolean = False, Optional m6 As Boolean = False,
                              Optional m7 As Boolean = False, Optional m8 As Boolean = False, Optional m9 As Boolean = False,
                              Optional m10 As Boolean = False, Optional m11 As Boolean = False, Optional m12 As Boolean = False,
                              Optional m13 As Boolean = False, Optional m14 As Boolean = False, Optional m15 As Boolean = False,
                              Optional m16 As Boolean = False, Optional m17 As Boolean = False, Optional m18 As Boolean = False) As ILogin
            Dim konf = ErpStandIn.Sql.Polaczenie(Nothing)
            Using cn As New SqlConnection(konf), cmd = cn.CreateCommand()
                cn.Open()
                cmd.CommandText = "SELECT COUNT(*) FROM CDN.Operatorzy WHERE Ope_Kod = @k AND Ope_Haslo = @h AND Ope_Nieaktywny = 0"
                cmd.Parameters.AddWithValue("@k", If(operatorKod, ""))
                cmd.Parameters.AddWithValue("@h", If(haslo, ""))
                If CInt(cmd.ExecuteScalar()) = 0 Then Throw New Exception("Nieprawidłowy operator lub hasło: " & operatorKod)
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT COUNT(*) FROM CDN.Bazy WHERE Baz_Nazwa = @b"
                cmd.Parameters.AddWithValue("@b", If(firma, ""))
                If CInt(cmd.ExecuteScalar()) = 0 Then Throw New Exception("Nie znaleziono firmy: " & firma)
            End Using
            Return New ILogin(ErpStandIn.Sql.Polaczenie("CDN_" & firma), konf)
        End Function

        Public Sub UnlockApp()
        End Sub
    End Class

    Partial Public Class ApplicationClass
        Inherits Application
    End Class

    Partial Public Class ILogin
        Private ReadOnly firma, konf As String

        Friend Sub New(firma As String, konf As String)
            Me.firma = firma
            Me.konf = konf
        End Sub

        ' Every call gives a new, independent session.
        Public Function CreateSession() As AdoSession
            Return New AdoSession(firma, konf)
        End Function
    End Class

    Public Interface ISession
        Function CreateObject(progId As String, Optional filtr As String = Nothing) As Object
        Sub Save()
    End Interface

    Partial Public Class AdoSession
        Implements ISession

        Friend ReadOnly Firma, Konfiguracja As String
        ' New and loaded records and pending deletes, in the order they came.
        Friend ReadOnly Zmiany As New List(Of Object)

        Friend Sub New(firma As String, konf As String)
            Me.Firma = firma
            Konfiguracja = konf
        End Sub

        ' The collection whose ProgID fits (case-insensitive); with a filter, its fitting record.
        Public Function CreateObject(progId As String, Optional filtr As String = Nothing) As Object Implements ISession.CreateObject
            Dim k = ErpStandIn.Kolekcja.Utworz(progId, Me)
            If filtr IsNot Nothing Then Return k.Item(filtr)
            Return k
        End Function

        ' Writes the pending deletes and the new and changed records; new records get their ID.
        Public Sub Save() Implements ISession.Save
            For Each z In Zmiany.ToArray()
                If TypeOf z Is ErpStandIn.Rekord Then
                    DirectCast(z, ErpStandIn.Rekord).Zapisz()
                Else
                    DirectCast(z, Action)()
                    Zmiany.Remove(z)
                End If
            Next
        End Sub
    End Class

    Public Interface IAdoCollection
        Default ReadOnly Property Item(filtr As String) As Object
    End Interface

    Public Interface ICollection
        Function AddNew() As Object
    End Interface

    Public Interface IClientCollection
        Sub Delete(filtr As Object)
    End Interface

    Partial Public Class ClientCollection
        Inherits ErpStandIn.Kolekcja

        Friend Sub New(typ As Type, tabela As String, idKol As String)
            MyBase.New(typ, tabela, idKol)
        End Sub
    End Class

End Namespace

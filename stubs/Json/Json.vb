' A stand-in for the third-party JSON library System.Net.Json, not the real thing: only what
' Module1.dekoduj_dane uses (JsonTextParser.Parse and the value classes, each with Name and Value,
' collections with Count and an index). null is read as a JsonBooleanValue with no value.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text

Namespace System.Net.Json

    Public MustInherit Class JsonObject
        Public Property Name As String = ""
    End Class

    Public Class JsonStringValue
        Inherits JsonObject
        Public Property Value As String
    End Class

    Public Class JsonNumericValue
        Inherits JsonObject
        Public Property Value As Double
    End Class

    Public Class JsonBooleanValue
        Inherits JsonObject
        Public Property Value As Boolean?
    End Class

    Public MustInherit Class JsonCollection
        Inherits JsonObject
        Implements IEnumerable
        Private ReadOnly items As New List(Of JsonObject)

        Public Sub Add(item As JsonObject)
            items.Add(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As JsonObject
            Get
                Return items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class JsonObjectCollection
        Inherits JsonCollection
    End Class

    Public Class JsonArrayCollection
        Inherits JsonCollection
    End Class

    Public Class JsonTextParser
        Private s As String
        Private p As Integer

        Public Function Parse(text As String) As JsonObject
            s = text
            p = 0
            Dim wynik = Wartosc("")
            Spacje()
            If p < s.Length Then Throw Blad("nadmiarowe znaki")
            Return wynik
        End Function

        Private Function Blad(opis As String) As FormatException
            Return New FormatException("JSON: " & opis & " (pozycja " & p & ")")
        End Function

        Private Sub Spacje()
            While p < s.Length AndAlso Char.IsWhiteSpace(s(p))
                p += 1
            End While
        End Sub

        Private Sub Oczekuj(c As Char)
            Spacje()
            If p >= s.Length OrElse s(p) <> c Then Throw Blad("oczekiwano '" & c & "'")
            p += 1
        End Sub

        Private Function Slowo(w As String) As Boolean
            If String.CompareOrdinal(s, p, w, 0, w.Length) <> 0 Then Return False
            p += w.Length
            Return True
        End Function

        Private Function Wartosc(nazwa As String) As JsonObject
            Spacje()
            If p >= s.Length Then Throw Blad("brak wartości")
            Dim c = s(p)
            Dim w As JsonObject
            If c = "{"c Then
                p += 1
                Dim o As New JsonObjectCollection()
                Spacje()
                If p < s.Length AndAlso s(p) = "}"c Then
                    p += 1
                Else
                    Do
                        Spacje()
                        If p >= s.Length OrElse s(p) <> """"c Then Throw Blad("oczekiwano nazwy")
                        Dim n = Tekst()
                        Oczekuj(":"c)
                        o.Add(Wartosc(n))
                        Spacje()
                        If p < s.Length AndAlso s(p) = ","c Then p += 1 Else Exit Do
                    Loop
                    Oczekuj("}"c)
                End If
                w = o
            ElseIf c = "["c Then
                p += 1
                Dim a As New JsonArrayCollection()
                Spacje()
                If p < s.Length AndAlso s(p) = "]"c Then
                    p += 1
                Else
                    Do
                        a.Add(Wartosc(""))
                        Spacje()
                        If p < s.Length AndAlso s(p) = ","c Then p += 1 Else Exit Do
                    Loop
                    Oczekuj("]"c)
                End If
                w = a
            ElseIf c = """"c Then
                w = New JsonStringValue With {.Value = Tekst()}
            ElseIf Slowo("true") Then
                w = New JsonBooleanValue With {.Value = True}
            ElseIf Slowo("false") Then
                w = New JsonBooleanValue With {.Value = False}
            ElseIf Slowo("null") Then
                w = New JsonBooleanValue With {.Value = Nothing}
            Else
                Dim start = p
                While p < s.Length AndAlso "+-0123456789.eE".IndexOf(s(p)) >= 0
                    p += 1
                End While
                Dim d As Double
                If Not Double.TryParse(s.Substring(start, p - start), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                    p = start
                    Throw Blad("nieznana wartość")
                End If
                w = New JsonNumericValue With {.Value = d}
            End If
            w.Name = nazwa
            Return w
        End Function

        Private Function Tekst() As String
            p += 1
            Dim sb As New StringBuilder()
            While p < s.Length
                Dim c = s(p)
                p += 1
                If c = """"c Then Return sb.ToString()
                If c = "\"c Then
                    If p >= s.Length Then Exit While
                    Dim e = s(p)
                    p += 1
                    Select Case e
                        Case "b"c : sb.Append(ChrW(8))
                        Case "f"c : sb.Append(ChrW(12))
                        Case "n"c : sb.Append(ChrW(10))
                        Case "r"c : sb.Append(ChrW(13))
                        Case "t"c : sb.Append(ChrW(9))
                        Case "u"c
                            If p + 4 > s.Length Then Exit While
                            sb.Append(ChrW(Integer.Parse(s.Substring(p, 4), NumberStyles.HexNumber)))
                            p += 4
                        Case Else : sb.Append(e)
                    End Select
                Else
                    sb.Append(c)
                End If
            End While
            Throw Blad("niezamknięty tekst")
        End Function
    End Class

End Namespace

Option Explicit On
Option Strict On
Imports System.Linq
Imports System.Xml.Serialization
Partial Public Class Fits_Ulb
    Private Function MakeBTWNummer(BTW As String, Code10 As String) As String
        ' Initialiseer de Uitvoer String met de originele string
        Dim Resultaat As String = BTW

        ' Verwijder alle tekens die geen letter of cijfer zijn
        Dim nieuw = Resultaat.Where(Function(c As Char) Char.IsLetterOrDigit(c))
        ' Example: "be 0123.456" becomes "BE0123456".
        Resultaat = (New String(nieuw.ToArray())).ToUpper()
        ' Nothing equals "" in VB, so a missing country code adds nothing.
        If Code10 <> "" Then
            ' InStr gives 1 only when Code10 stands at the start; anywhere else the prefix is
            ' still added.
            If InStr(Resultaat, Code10) <> 1 Then
                Resultaat = Code10 + Resultaat
            End If
        End If

        Return Resultaat
    End Function

End Class

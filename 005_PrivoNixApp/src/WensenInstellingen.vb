Option Strict On
Option Explicit On

Imports System.Threading.Tasks
Imports PrivoNix.Beheer
Imports PrivoNix.Data.Beheer
Imports PrivoNix.Data.Wensen

Public NotInheritable Class WensenInstellingen
    ''' <summary>
    ''' Private constructor: the class only offers shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Bedrijfsinstelling (opgeslagen in MODBedrijfsINI) waarin de Wensen-API-sleutel
    ''' (bedrijfsgeheim) staat.
    ''' </summary>
    Public Const SleutelInstelling As String = "Extensies\Wensen\Sleutel"

    ''' <summary>
    ''' Bedrijfsinstelling (opgeslagen in MODBedrijfsINI) waarin de url van de Wensen-api bewaard wordt.
    ''' </summary>
    Public Const AdresInstelling As String = "Extensies\Wensen\Url"

    ''' <summary>
    ''' Adres voor support gerelateerde mails
    ''' </summary>
    Public Const SupportAdres As String = "support@vendor.example"

    ''' <summary>
    ''' Bouwt de verbinding voor Wensen op vanuit de bedrijfsinstellingen. De sleutel is een
    ''' bedrijfsgeheim en wordt ontsleuteld; de url valt terug op het standaard-eindpunt.
    ''' </summary>
    Public Shared Async Function VerbindingAsync(bi As IBedrijfsinstellingen) As Task(Of WensenVerbinding)
        ' The setting stores the key encrypted; only the decrypted value goes into the connection.
        Dim sleutel = Bedrijfsgeheim.Ontsleutel(Await bi.ErpWaardeAsync(SleutelInstelling))

        Dim url = Await bi.ErpWaardeAsync(AdresInstelling)

        Return New WensenVerbinding With {
            .Sleutel = sleutel,
            .Url = If(String.IsNullOrWhiteSpace(url), HttpWensen.StandaardUrl, url.Trim())
        }
    End Function
End Class

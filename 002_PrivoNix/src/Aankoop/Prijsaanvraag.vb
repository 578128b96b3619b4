' Holds one price request per supplier contact on a purchase order, plus the supplier contacts to
' pick from, with a composite key to tell requests apart.
Option Strict On

Namespace Aankoop
Public Class Prijsaanvraag
    Public Property LeverancierId As Integer
    Public Property Leverancier As String = ""
    Public Property Gemeente As String = ""
    Public Property ContactVolgnr As Integer
    Public Property Contact As String = ""
    Public Property Email As String = ""
    Public Property Status As Integer
    Public Property StatusTekst As String = ""
    Public Property Verstuurd As Date?
    Public Property Ontvangen As Date?
    Public Property Opmerking As String = ""
    Public Property IsLeverancierVanBon As Boolean

    ''' <summary>
    ''' Joins order number, supplier and contact number with pipes, so order "B12", supplier 7,
    ''' contact 0 gives "B12|7|0".
    ''' </summary>
    Public Function Sleutel(ByVal bestelbon As String) As String
        Return $"{bestelbon}|{Me.LeverancierId}|{Me.ContactVolgnr}"
    End Function
End Class

Public Class LeverancierContact
    Public Property Volgnr As Integer
    Public Property Naam As String = ""
    Public Property Email As String = ""

    Public Overrides Function ToString() As String
        ' An empty name stands for the supplier itself, and the e-mail is appended only when
        ' filled in.
        Return If(Me.Naam = "", "(de leverancier zelf)",
                  Me.Naam & If(Me.Email = "", "", $"  ·  {Me.Email}"))
    End Function
End Class
End Namespace

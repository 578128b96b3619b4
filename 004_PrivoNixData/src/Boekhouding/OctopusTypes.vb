' Plain data holders: an OctopusFactuur invoice with its OctopusLijn lines and relation details,
' the settings for journals and accounts, the resulting OctopusVerkoopboeking booking with
' OctopusBoeklijn lines and a PDF, and an OctopusBoekjaar with numbered periods. Only DagboekVoor
' contains logic.
Namespace Boekhouding
Public Class OctopusFactuur
Public Property Id As String = ""
Public Property Soort As Integer = 1            ' 1 = factuur / 2 = creditnota
Public Property RelatieId As Integer
Public Property RelatieBestaat As Boolean
Public Property Naam As String = ""

''' <summary>
''' Nullable here, unlike Documentdatum and Vervaldatum in OctopusVerkoopboeking, which are plain
''' Date values and stay at Date.MinValue unless set.
''' </summary>
Public Property Datum As Date?
Public Property Vervaldatum As Date?

Public Property Totaal As Decimal               ' totaal bedrag

Public Property Doorgeboekt As Boolean
Public Property Actief As Boolean = True

Public Property BtwType As Integer?
Public Property BtwCode As Integer?

Public Property RelNaam As String = ""
Public Property RelBtw As String = ""
Public Property RelStraat As String = ""
Public Property RelPostcode As String = ""
Public Property RelGemeente As String = ""
Public Property RelLand As Integer?
Public Property RelEmail As String = ""
Public Property RelKlantnummer As String = ""

Public Property Lijnen As New List(Of OctopusLijn)()
End Class

Public Class OctopusLijn
Public Property Rekening As String = ""
Public Property BtwCode As Integer?
Public Property BtwType As Integer?
Public Property Bedrag As Decimal
End Class

Public Class OctopusInstellingen
Public Property Dagboek As String = ""
Public Property DagboekCn As String = ""
Public Property RekeningUitLijn As Boolean

''' <summary>
''' Uses the ordinal comparer, so keys match case-sensitively and byte for byte. A key may map to
''' Nothing, so finding a key does not guarantee an account number.
''' </summary>
Public Property Rekeningen As New Dictionary(Of String, Integer?)(StringComparer.Ordinal)

Public Function DagboekVoor(soort As Integer) As String
' Only soort 1 selects Dagboek. Every other value, not just 2, falls through to DagboekCn; for
' example, soort 0 returns DagboekCn.
Return If(soort = 1, Dagboek, DagboekCn)
End Function
End Class

Public Class OctopusBoeklijn
Public Property Rekening As Integer
''' <summary>
''' A String here, while OctopusLijn stores BtwCode as Integer?.
''' </summary>
Public Property BtwCode As String = ""
Public Property Commentaar As String = ""
Public Property Basis As Decimal
Public Property Btw As Decimal

''' <summary>
''' Reference back to the source invoice line. It has no default, so it is Nothing unless assigned.
''' </summary>
Public Property Bron As OctopusLijn
End Class

Public Class OctopusVerkoopboeking
Public Property BoekjaarId As Integer
Public Property Dagboek As String = ""
Public Property Volgnummer As Integer
Public Property RelatieId As Integer
Public Property ExternRelatieId As Integer
Public Property Periode As Integer
Public Property Documentdatum As Date
Public Property Vervaldatum As Date
Public Property Commentaar As String = ""
Public Property Referentie As String = ""
Public Property Bedrag As Decimal

Public Property Lijnen As New List(Of OctopusBoeklijn)()
Public Property Afronding As Decimal

Public Property PdfNaam As String = ""
Public Property Pdf As Byte()
End Class

Public Class OctopusBoekjaar
Public Property Id As Integer
Public Property Omschrijving As String = ""
Public Property Afgesloten As Boolean

''' <summary>
''' Named tuples. Nothing here orders the periods or checks that vanaf precedes tot.
''' </summary>
Public Property Periodes As New List(Of (teller As Integer, vanaf As Date, tot As Date))()
End Class
End Namespace

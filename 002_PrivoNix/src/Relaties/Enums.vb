Imports System.ComponentModel

Namespace Relaties

#Region "Enums"

    ''' <summary>
    ''' Soort relatie-document (voor saldi per relatie)
    ''' </summary>
    Public Enum RelatieDocumentSoort
        Factuur = 1
        Credit = 2
        Ontvangst = 3
        Betaling = 4
    End Enum

    ''' <summary>
    ''' Rol van de relatie bij het document
    ''' </summary>
    Public Enum RelatieDocumentRol
        Klant = 1
        Leverancier = 2
    End Enum

    ''' <summary>
    ''' Type relatie
    ''' </summary>
    Public Enum RelatieType
        ''' <summary>
        ''' The Description values hold dotted names such as Relaties.TypeKlant rather than readable
        ''' text. Klant and Leverancier share their numbers with RelatieDocumentRol.
        ''' </summary>
        <Description("Relaties.TypeAny")> [Any] = 0
        <Description("Relaties.TypeKlant")> Klant = 1
        <Description("Relaties.TypeLeverancier")> Leverancier = 2
    End Enum

#End Region

End Namespace

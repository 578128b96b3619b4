Namespace Projecten
    ''' <summary>
    ''' Term in de projectformule. "Term" omvat alle velden van een rij.
    ''' Elke term heeft 3 componenten: coëfficient, basis, extra.
    ''' Gewoonlijk is de coëfficient het aantal, de basis totale aankoopwaarde, en extra totale verkoopwaarde. 
    ''' Bij restwaarde is de coëfficient 1, basis is de verkoopwaarde, extra de aankoopwaarde.
    ''' </summary>
    Public Class TermDefinitie

#Region "Properties"

        ''' <summary>
        ''' Unieke sleutel voor term (bv. termMat)
        ''' </summary>
        Public Property Sleutel As String = ""

        ''' <summary>
        ''' Layout label (eg. Materiaal)
        ''' </summary>
        Public Property Label As String = ""

        ''' <summary>
        ''' Layout toelicht. Overschrijvingen worden weergegeven als "label (basisLabel)".
        ''' </summary>
        Public Property BasisLabel As String = ""

        ''' <summary>
        ''' Coefficient en cfLabel. Naam van rowitem in goedgekeurde offerte. 
        ''' </summary>
        Public Property CoefKolom As String = ""

        ''' <summary>
        ''' Basis-kolom. Eg. offTotAnkorg
        ''' </summary>
        Public Property BasisKolom As String = ""

        ''' <summary>
        ''' Extra labels. Verwijst naar een andere kolom in het data bestand.
        ''' - vraCoef, vraBasis, vraExtra
        ''' - restCoef, restBasis, restExtra
        ''' </summary>
        Public Property Reeks As String = ""

        ''' <summary>
        ''' Verfrissing aantal maanden verschuiving. tgtCoef12, tgtCoef6 verwijst naar 12 en 6; rest 0.
        ''' </summary>
        Public Property MaandVerschuiving As Integer

        ''' <summary>
        ''' Extra kolom. Wordt overschreven met een vast (basis)bedrag. Eg. offVkpj, offUrenThans
        ''' </summary>
        Public Property ExtraKolom As String = ""

#End Region

    End Class
End Namespace

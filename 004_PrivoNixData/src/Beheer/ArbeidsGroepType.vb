Namespace Beheer

    ''' <summary>
    ''' Het groeptype waarmee een nieuwe arbeidsgroep bewaard wordt; Normaal (0) is het gewone geval,
    ''' waarvoor er maar één arbeidsgroep mag bestaan.
    ''' </summary>
    Public Enum ArbeidsGroepType
        Normaal
    End Enum

End Namespace

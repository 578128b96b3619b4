Namespace Aanmelding

  ''' <summary>
  ''' Het resultaat van een aanmelding: de gebruiker bij succes,
  ''' anders een foutmelding.
  ''' </summary>
  Public Class AanmeldResultaat

    ''' <summary>
    ''' This is Nothing unless assigned, so check Fout before using it.
    ''' </summary>
    Public Property Gebruiker As Gebruiker

    ''' <summary>Leeg bij succes, anders de foutmelding.</summary>
    Public Property Fout As String = ""

  End Class

End Namespace

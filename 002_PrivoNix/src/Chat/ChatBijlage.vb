Namespace Chat

  ''' <summary>Metagegevens van een bestandsbijlage bij een bericht (zonder de binaire data).</summary>
  Public Class ChatBijlage

    Property Id As Integer

    Property Naam As String = ""

    Property Soort As String = ""

    ''' <summary>
    ''' This has no default, so it is Nothing until set.
    ''' </summary>
    Property Data As Byte()

  End Class

End Namespace

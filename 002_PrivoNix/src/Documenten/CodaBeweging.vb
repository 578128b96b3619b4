Namespace Documenten

    ''' <summary>Informatie over een CODA-beweging. De sleutel identificeert de
    ''' beweging.</summary>
    Public Class CodaBeweging

        ''' <summary>
        ''' Lees builds the key from account, statement, sequence and detail number, reference, date
        ''' and unsigned amount. Two movements that are equal in all of these share a key, and so do
        ''' a credit and a debit of the same size.
        ''' </summary>
        Public Property Sleutel As String = ""

        ''' <summary>Bestandsnaam waarin deze beweging werd aangetroffen.</summary>
        Public Property Bestand As String = ""

        ''' <summary>Rekeningnummer van eigen bank.</summary>
        Public Property Rekening As String = ""

        ''' <summary>Afschriftnummer binnen het coda-bestand.</summary>
        Public Property Afschrift As String = ""

        ''' <summary>Datum van de beweging.</summary>
        Public Property Datum As Date

        ''' <summary>Bedrag van de beweging, negatief bij debet.</summary>
        Public Property Bedrag As Double

        ''' <summary>De OGM-code, of leeg indien geen 12-cijferig nummer getrokken uit de
        ''' mededeling of een Gestructureerde mededeling.</summary>
        Public Property Ogm As String = ""

        ''' <summary>De samengevoegde mededeling(en).</summary>
        Public Property Mededeling As String = ""

        ''' <summary>Rekeningnummer tegenpartij.</summary>
        Public Property TegenRekening As String = ""

        ''' <summary>Naam tegenpartij. Niet noodzakelijk aanwezig.</summary>
        Public Property TegenNaam As String = ""

    End Class

End Namespace

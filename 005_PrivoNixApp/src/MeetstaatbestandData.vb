Imports PrivoNix.Offertes

''' <summary>
''' Een werkblad van een meetstaat zoals herkend: de kopregel, de rijen met gegevens en per kolom de
''' titel uit de kop.
''' </summary>
Public Class MeetstaatbestandData
    ''' <summary>Nothing als het werkblad geen rijen heeft.</summary>
    Public Property Werkblad As Tabelbestand.Werkblad
    Public Property Herkenning As New MeetstaatHerkenning
    Public ReadOnly Property Velden As New List(Of (Kolom As Integer, Naam As String))

    ''' <summary>De kopregel (0-gebaseerd), -1 zonder kop.</summary>
    Public ReadOnly Property HeaderRij As Integer
        Get
            Return Herkenning.KopRij
        End Get
    End Property

    Public ReadOnly Property DataStartRij As Integer
        Get
            Return Herkenning.KopRij + 1
        End Get
    End Property

    ''' <summary>De laatste rij met inhoud.</summary>
    Public ReadOnly Property LaatsteDataRij As Integer
        Get
            If Werkblad Is Nothing Then Return -1
            Return Werkblad.Rijen.FindLastIndex(Function(r) r.Any(Function(c) Not String.IsNullOrWhiteSpace(c)))
        End Get
    End Property
End Class

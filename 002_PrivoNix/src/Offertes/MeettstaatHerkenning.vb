' Data holders for recognising a measurement list: MeetstaatHerkenning keeps the detected header
' row, the recognised columns and the reasons collected, while MeetstaatLijn carries one line's
' values.
Namespace Offertes
    Public Class MeetstaatHerkenning

        ''' <summary>
        ''' -1 means no header row has been set.
        ''' </summary>
        Public Property KopRij As Integer = -1
        Public Property Kolommen As New System.Collections.Generic.List(Of MeetstaatVeld)
        Public Property Waarom As New System.Collections.Generic.List(Of String)

    End Class

    Public Class MeetstaatLijn
        Public Property Rij As Integer
        ''' <summary>
        ''' Every new line defaults to kind "P" with empty text fields.
        ''' </summary>
        Public Property Soort As String = "P"
        Public Property Positie As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Hoeveelheid As Double
        Public Property Meettype As String = ""
        Public Property Eenheidsprijs As Double
        Public Property Artikelnummer As String = ""
        Public Property Opmerking As String = ""
    End Class
End Namespace

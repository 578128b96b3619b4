Namespace Documenten

    ''' <summary>
    ''' Een voorraadlijn op een voorraadpositie
    ''' </summary>
    Public Class VoorraadLijn

        ''' <summary>
        ''' Volgnummer van de adreslijn op het bestelbon
        ''' </summary>
        Public Property Volgnr As Integer
        Public Property Artikelcode As String = ""
        Public Property Omschrijving As String = ""

        ''' <summary>
        ''' Het aantal individuele eenheden op de werfbon
        ''' </summary>
        Public Property Aantal As Double

        ''' <summary>
        ''' De locatie waar de voorraadpositie zich bevindt.
        ''' </summary>
        Public Property LocatieId As Integer
        Public Property Locatie As String = ""
        Public Property Positie As String = ""
        Public Property Beschikbaar As Double
        Public Property Gereserveerd As Double

        ''' <summary>
        ''' Hoeveel nog beschikbaar, rekening houdend met
        ''' ander gereserveerd materiaal
        ''' </summary>
        Public ReadOnly Property Vrij As Double
            Get
                ' Nothing clamps this, so reservations above stock give a negative value. For
                ' example, Beschikbaar 5 and Gereserveerd 8 give -3.
                Return Beschikbaar - Gereserveerd
            End Get
        End Property

        ''' <summary>
        ''' A shortage means the free stock does not cover this line's own quantity.
        ''' </summary>
        Public ReadOnly Property Tekort As Boolean
            Get
                ' The comparison is strict. Vrij 4 against Aantal 4 is no shortage, but Vrij 3.5
                ' against Aantal 4 is. Small Double rounding differences can flip an exact tie.
                Return Vrij < Aantal
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Een werkbonlijn: een reeds gereserveerd aantal artikelen
    ''' dat nog op voorraad gepickt moet worden.
    ''' </summary>
    Public Class PickLijn
        Public Property Werkbon As String = ""
        Public Property Datum As Date?
        Public Property Klant As String = ""
        Public Property Volgnr As Integer
        Public Property Artikelcode As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""

        Public Property Locatie As String = ""
        Public Property Positie As String = ""

        ''' <summary>
        ''' Hoeveel reeds afgesproken is om van voorraad te leveren.
        ''' </summary>
        Public Property Gereserveerd As Double

        ''' <summary>
        ''' Hoeveel reeds effectief van voorraad gepickt is.
        ''' </summary>
        Public Property Gepickt As Double

        ''' <summary>
        ''' Wat nog opgepickt moet worden.
        ''' </summary>
        Public ReadOnly Property TePicken As Double
            Get
                ' The result is clamped at zero, so over-picking never gives a negative remainder.
                ' Gereserveerd 10 with Gepickt 12 gives 0, and with Gepickt 6 it gives 4.
                Return Math.Max(0.0, Gereserveerd - Gepickt)
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Een restant-lijn: hoeveel van een artikel er nog
    ''' af te geven is voor een verkoopbon, welke nog
    ''' in verkoopfase is (zie `Documenten\Verkoopdocument.vb`)
    ''' </summary>
    Public Class RestantLijn

        ''' <summary>
        ''' Volgnummer van de adreslijn op het bestelbon
        ''' </summary>
        Public Property Volgnr As Integer
        Public Property Artikelcode As String = ""
        Public Property Omschrijving As String = ""
        Public Property Aantal As Double
        Public Property Doorgeboekt As Double
        ''' <summary>
        ''' Restant is stored, not computed from Aantal and Doorgeboekt. Nothing in this class keeps
        ''' the three values consistent.
        ''' </summary>
        Public Property Restant As Double
        ''' <summary>
        ''' This flag is separate from the Doorgeboekt quantity and is not derived from it.
        ''' </summary>
        Public Property IsDoorgeboekt As Boolean
        Public Property LocatieId As Integer
        Public Property Locatie As String = ""
        Public Property Positie As String = ""

        ''' <summary>
        ''' True indien het artikel uit voorraad geleverd wordt.
        ''' </summary>
        Public Property VanVoorraad As Boolean
    End Class


End Namespace

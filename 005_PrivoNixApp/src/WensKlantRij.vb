' Wraps a WensKlant as a read-only row, passing its fields through unchanged and turning its flags
' into text labels.
Imports PrivoNix.Wensen

Public Class WensKlantRij
    ''' <summary>
    ''' Set this before reading any other property, because every getter dereferences Klant and
    ''' throws NullReferenceException while it is Nothing.
    ''' </summary>
    Public Property Klant As WensKlant

    Public ReadOnly Property Bedrijf As String
        Get
            Return Klant.Bedrijf
        End Get
    End Property

    Public ReadOnly Property Contact As String
        Get
            Return Klant.Contact
        End Get
    End Property

    Public ReadOnly Property Sleutel As String
        Get
            Return Klant.SleutelTekst
        End Get
    End Property

    Public ReadOnly Property Rol As String
        Get
            ' Voorbeeld outranks Beheerder, so a customer with both flags yields "Fictief";
            ' "Klant" appears only when neither flag is set.
            Return Vt(If(Klant.Voorbeeld, "Fictief", If(Klant.Beheerder, "Beheerder", "Klant")))
        End Get
    End Property

    Public ReadOnly Property Toestand As String
        Get
            Return Vt(If(Klant.Actief, "Actief", "Ingetrokken"))
        End Get
    End Property

    Public ReadOnly Property Wensen As Integer
        Get
            Return Klant.AantalWensen
        End Get
    End Property

    Public ReadOnly Property Stemmen As Integer
        Get
            Return Klant.AantalStemmen
        End Get
    End Property

    ''' <summary>
    ''' Nullable, so a missing value passes through as Nothing.
    ''' </summary>
    Public ReadOnly Property LaatstGebruikt As Date?
        Get
            Return Klant.LaatstGebruikt
        End Get
    End Property

    Public ReadOnly Property SleutelSinds As Date
        Get
            Return Klant.SleutelSinds
        End Get
    End Property
End Class

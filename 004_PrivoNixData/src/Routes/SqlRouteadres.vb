Namespace Routes
    Public Class Routeadres

        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""
        ' ISO 3166-1 alpha-2
        Public Property Land As String = ""

        ' Vrije-tekst-fallback voor nog niet gestructureerde adressen.
        ' straat/postcode/gemeente zijn leeg, tekst bevat de volledige adresregel.
        Public Property Tekst As String = ""

        ''' <summary>
        ''' Null arguments become "". A postcode starting with two letters is read as a country
        ''' prefix, and that prefix replaces landcode: "NL 9301 BV" gives Land "NL" and Postcode
        ''' "9301 BV".
        ''' </summary>
        Public Shared Function Van(straat As String, postcode As String, gemeente As String, Optional landcode As String = "") As Routeadres
            Dim pc = (If(postcode, "")).Trim()
            Dim ll = (If(landcode, "")).Trim().ToUpperInvariant()
            ' Een postcode met landprefix ("NL-9301" of "NL 9301 BV") wordt ontdaan van het prefix;
            ' het prefix wordt de landcode.
            If pc.Length >= 2 AndAlso Char.IsLetter(pc(0)) AndAlso Char.IsLetter(pc(1)) Then
                ll = pc.Substring(0, 2).ToUpperInvariant()
                pc = pc.Substring(2).TrimStart("-"c, " "c)
            End If
            ' A code that is not exactly two characters, such as "NLD", is dropped rather than
            ' stored.
            If ll.Length <> 2 Then ll = ""
            Return New Routeadres() With {
                .Straat = (If(straat, "")).Trim(),
                .Postcode = pc,
                .Gemeente = (If(gemeente, "")).Trim(),
                .Land = ll
            }
        End Function

        Public Shared Function VanTekst(tekst As String) As Routeadres
            Return New Routeadres() With {.Tekst = (If(tekst, "")).Trim()}
        End Function

        ''' <summary>
        ''' Street and country are ignored, so an address with only a street counts as empty.
        ''' </summary>
        Public ReadOnly Property IsLeeg As Boolean
            Get
                Return Me.Tekst = "" AndAlso Me.Gemeente = "" AndAlso Me.Postcode = ""
            End Get
        End Property

        ''' <summary>
        ''' Free text takes precedence. Otherwise a street, "9301 BV" and a city give "street, 9301
        ''' BV city", with empty parts and their separators left out.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.Tekst <> "" Then Return Me.Tekst
            Dim delen = {Me.Straat, (Me.Postcode & " " & Me.Gemeente).Trim()}.Where(Function(x) x <> "")
            Return String.Join(", ", delen)
        End Function

    End Class

    Public Class Plaats

        ' Lengtegraad
        Public Property Lengte As Double

        ' Breedtegraad
        Public Property Breedte As Double

        ' Label bij de geocode (bv. adres)
        Public Property Label As String = ""

        ' Laag bij de geocode, bv. "address", "street", "venue"
        Public Property Laag As String = ""

        Public ReadOnly Property IsBenaderend As Boolean
            Get
                ' The comparison is case-sensitive, and an empty Laag also counts as approximate.
                Return Not {"address", "street", "venue"}.Contains(Me.Laag)
            End Get
        End Property

    End Class

End Namespace

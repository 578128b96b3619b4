' Fills the two remark fields of a new sales document from remembered remark codes, and remembers
' the codes of the remarks the user chose. Each of the three Soort instances sets one document
' kind's remark list code, settings file, key prefix and company setting key. VulAsync reads
' stored codes and looks up their text in the list. OnthoudAsync does the reverse, matching
' entered text back to a code and storing it.
Imports PrivoNix.Contract
Imports PrivoNix.Documenten

Public NotInheritable Class Mededelingen
    Private Shared _Factuur As New Soort() With {.Code = 15, .Bestand = "InvoiceSettings.xml", .Voorvoegsel = "Invoice", .BedrijfId = "Bedrijf:fl_invoice_remarknotpassing"}
    Private Shared _Leveringsbon As New Soort() With {.Code = 95, .Bestand = "DeliverySettings.xml", .Voorvoegsel = "Delivery", .BedrijfId = "Bedrijf:fl_delivery_remarknotpassing"}
    Private Shared _Verkoopofferte As New Soort() With {.Code = 96, .Bestand = "SalesEstimateSettings.xml", .Voorvoegsel = "SalesEstimate", .BedrijfId = "Bedrijf:fl_salesestimate_remarknotpassing"}

    Public Class Soort
        Public Property Code As Integer
        Public Property Bestand As String = ""
        Public Property Voorvoegsel As String = ""
        Public Property BedrijfId As String = ""
    End Class

    Public Shared ReadOnly Property Factuur As Soort
        Get
            Return _Factuur
        End Get
    End Property

    Public Shared ReadOnly Property Leveringsbon As Soort
        Get
            Return _Leveringsbon
        End Get
    End Property

    Public Shared ReadOnly Property Verkoopofferte As Soort
        Get
            Return _Verkoopofferte
        End Get
    End Property

    ''' <summary>
    ''' A private constructor means no instances can be made, so only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Async Function VulAsync(ByVal diensten As Diensten, ByVal doc As Verkoopdocument, ByVal s As Soort) As Task
        ' A document that already has a number is left as it is, so only new documents get remarks
        ' filled in.
        If doc Is Nothing OrElse doc.Nummer <> "" Then
            Exit Function
        End If

        ' Any failure while reading settings or the list is swallowed, which leaves the document
        ' unchanged.
        Try
            Dim instellingen = Await diensten.Bedrijfsinstellingen.LeesAsync
            Dim waarde As String = Nothing
            ' If the company setting is missing, or holds any value other than "1", the remembered
            ' remarks are filled in.
            If Not instellingen.TryGetValue(s.BedrijfId, waarde) OrElse waarde <> "1" Then
                Dim lijst = Await diensten.Documentacties.MededelingenAsync(s.Code)

                Dim mededeling = Function(nr As Integer) As String
                                     Dim code As Integer
                                     ' For prefix "Invoice" and nr 2 the key is "InvoiceRemark2".
                                     ' A stored value that does not parse, or that parses to 0,
                                     ' gives an empty remark.
                                     If Not Integer.TryParse(TaltenixGebruikersinstellingen.LeesTekst(s.Bestand, "FInvoice", s.Voorvoegsel & "Remark" & nr, "UserSettings"), code) OrElse code = 0 Then
                                         Return ""
                                     End If
                                     Return lijst.FirstOrDefault(Function(x) x.Item1 = code).Item2
                                 End Function
                ' Only empty fields are filled, so text already typed is kept.
                If doc.Opmerking1 = "" Then
                    ' A Nothing result from the lookup becomes "".
                    doc.Opmerking1 = If(mededeling(1), "")
                End If
                If doc.Opmerking2 = "" Then
                    doc.Opmerking2 = If(mededeling(2), "")
                End If
            End If
        Catch
        End Try
    End Function

    Public Shared Async Function OnthoudAsync(ByVal diensten As Diensten, ByVal doc As Verkoopdocument, ByVal s As Soort) As Task
        If doc Is Nothing Then
            Exit Function
        End If

        Try
            Dim lijst = Await diensten.Documentacties.MededelingenAsync(s.Code)

            For Each nr In {1, 2}
                ' The text is trimmed first, and a blank remark is skipped.
                Dim tekst = (If(nr = 1, doc.Opmerking1, doc.Opmerking2)).Trim
                If tekst = "" Then
                    Continue For
                End If
                ' Text is matched ignoring case under the current culture. If several entries
                ' match, the first one wins.
                Dim mededeling = lijst.FirstOrDefault(Function(x) String.Equals(x.Item2, tekst, StringComparison.CurrentCultureIgnoreCase))
                ' A code is stored only when it is nonzero, so otherwise the earlier setting is
                ' kept.
                If mededeling.Item1 <> 0 Then
                    TaltenixGebruikersinstellingen.ZetTekst(s.Bestand, "FInvoice", s.Voorvoegsel & "Remark" & nr, mededeling.Item1.ToString, "UserSettings")
                End If
            Next
        Catch
        End Try
    End Function

End Class

' Groups the private row shapes that SqlFacturen uses for invoices, project invoices,
' time-and-material lines, claim headers and work-order targets, plus one helper that adds a line
' to a target table. Most of the types only hold data, and their public names and types line up
' with query columns or parameters. UrenLijnAsync brings two of them together: a WerkbonDoel picks
' the line table and its key columns, and an UrenLijn supplies the VAT, validation and account
' values. It gets a sequence number first and then inserts, with both steps on the same connection
' and transaction.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    Partial Private Class BestaandeLijn
        ''' <summary>
        ''' These are the backing fields for the two properties below, whose lowercase names mirror
        ''' the seq_nr and transfer_type columns of the line tables.
        ''' </summary>
        Private _seq_nr As Integer
        Private _transfer_type As Integer

        Public Property seq_nr As Integer
            Get
                Return _seq_nr
            End Get
            Set(value As Integer)
                _seq_nr = value
            End Set
        End Property

        Public Property transfer_type As Integer
            Get
                Return _transfer_type
            End Get
            Set(value As Integer)
                _transfer_type = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Nummer starts as an empty string rather than Nothing, and Kop holds the claim header fields
    ''' as a VorderingKop.
    ''' </summary>
    Private Class Projectfactuur
        Public Nummer As String = ""
        Public Soort As Integer
        Public Kop As VorderingKop
        Public Taal As Integer
        Public Datum As Date
    End Class

    Private Class Factuurregel
        Public Omschrijving As String = ""
        Public Aantal As Double
        Public Eenheid As String = ""
        Public Prijs As Double
        Public Kostprijs As Double
        Public ArtikelId As Integer
        Public ArtikelType As Integer
        Public Code As String = ""
        ''' <summary>
        ''' Rekening has no initializer, unlike the other text fields, so it stays Nothing until it
        ''' is set.
        ''' </summary>
        Public Rekening As String
        ''' <summary>
        ''' Fase, Validatie and Prijstype are nullable here, whereas RegieRuw declares the same
        ''' three as plain Integer.
        ''' </summary>
        Public Fase As Integer?
        Public Validatie As Integer?
        Public Prijstype As Integer?
    End Class

    ''' <summary>
    ''' Text properties start as empty strings, while numeric and date properties keep their type
    ''' defaults.
    ''' </summary>
    Private Class RegieRuw
        Public Property Soort As Integer
        Public Property Volgnr As Integer
        Public Property WerknemerId As Integer
        Public Property Datum As DateTime
        Public Property Omschrijving As String = ""
        Public Property Code As String = ""
        Public Property Eenheid As String = ""
        Public Property Aantal As Double
        Public Property Prijs As Double
        Public Property Kostprijs As Double
        Public Property Validatie As Integer
        Public Property ArtikelId As Integer
        Public Property ArtikelType As Integer
        Public Property Rekening As String = ""
        Public Property Fase As Integer
        Public Property Prijstype As Integer
        Public Property Werknemer As String = ""
        ''' <summary>
        ''' Van and Tot are nullable, so a row can have no start or end time.
        ''' </summary>
        Public Property Van As DateTime?
        Public Property Tot As DateTime?
    End Class

    Private Class VorderingKop
        Public Property RelatieId As Integer
        Public Property Bedrijf As Integer
        Public Property Werfadres As Integer
        Public Property WerfadresVolgnr As Integer
        Public Property BtwCode As Integer
        Public Property BtwType As Integer
        Public Property Munt As Integer
        Public Property Ref As String = ""
        Public Property RefKlant As String = ""
        Public Property Termijn As Integer
        Public Property ProjectNaam As String = ""
        Public Property Voorschot As Double
        Public Property VoorschotAftrekken As Boolean
    End Class

    ''' <summary>
    ''' Describes where a line is written: LijnTabel is a table name under the TALTENIX schema,
    ''' while LijnSleutel, LijnWaarden and LijnWaar are SQL fragments placed straight into statement
    ''' text.
    ''' </summary>
    Private Class WerkbonDoel
        Public Property IsFactuur As Boolean
        Public Property Tabel As String = ""
        Public Property LijnTabel As String = ""
        Public Property LijnSleutel As String = ""
        Public Property LijnWaarden As String = ""
        Public Property LijnWaar As String = ""
        Public Property KopWaar As String = ""
        Public Property TransferType As Integer
        Public Property NogNiet As String = ""
        Public Property MateriaalExtra As String = ""
    End Class

    ''' <summary>
    ''' UrenLijnAsync reads only VatType, VatCode, Validatie and Rekening from these fields.
    ''' </summary>
    Private Class UrenLijn
        Public Property Volgnr As Integer
        Public Property Datum As Date
        Public Property Uren As Double
        Public Property Prijs As Double
        Public Property TeFactureren As Boolean
        Public Property KmFactureren As Boolean
        Public Property Km As Double
        Public Property KmPrijs As Double
        Public Property Forfait As Double
        Public Property Van1 As DateTime?
        Public Property Tot1 As DateTime?
        Public Property Van2 As DateTime?
        Public Property Tot2 As DateTime?
        Public Property Omschrijving As String = ""
        Public Property Lang As String = ""
        Public Property VatType As Integer
        Public Property VatCode As Integer
        Public Property Validatie As Integer
        Public Property Rekening As String = ""
        Public Property Medewerker As String = ""
    End Class

    ''' <summary>
    ''' Writes one line into d.LijnTabel with the given text, quantity, unit and price, and takes
    ''' the VAT, validation and account values from p.
    ''' </summary>
    Private Async Function UrenLijnAsync(conn As SqlConnection, tx As SqlTransaction,
                                           d As WerkbonDoel, nummer As String, soort As Integer,
                                           tekst As String, aantal As Double, eenheid As String, prijs As Double,
                                           p As UrenLijn, gebruiker As String) As Task

        ' The returned value becomes the new line's seq_nr; the lookup is limited by the
        ' d.LijnWaar fragment, with nummer and soort passed as its parameters.
        Dim seq As Integer = Await Nummering.MaxPlusEenAsync(conn, tx, $"TALTENIX.{d.LijnTabel}", "seq_nr", 1, d.LijnWaar, New With {nummer, soort})

        ' d.LijnSleutel must name the key columns in the same order as the values in
        ' d.LijnWaarden, and those values can refer to @nummer and @soort because both are in the
        ' parameter object. prijs fills both unit_price and st_sales_price, while art_id, art_type
        ' and transfer_type are fixed at 0. The creation and modification stamps get the same user
        ' and GETDATE(). LEFT cuts the account to 50 characters, so a 60-character Rekening is
        ' stored as its first 50.
        Await conn.ExecuteAsync($"
INSERT INTO TALTENIX.{d.LijnTabel} ({d.LijnSleutel}, seq_nr, art_id, art_type, descr, quantity, unit, unit_price, st_sales_price,
    vat_type, vat_code, validation_type, account, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
VALUES ({d.LijnWaarden}, @seq, 0, 0, @tekst, @aantal, @eenheid, @prijs, @prijs,
    @VatType, @VatCode, @Validatie, LEFT(@Rekening, 50), 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker)", New With {nummer, soort, seq, tekst, aantal, eenheid, prijs, p.VatType, p.VatCode, p.Validatie, p.Rekening, gebruiker}, tx)

    End Function

End Class
End Namespace

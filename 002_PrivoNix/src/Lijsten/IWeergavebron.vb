' Contract for a data source behind a customisable view, and the kinds of values its columns hold.
' WeergaveKolommen returns the columns synchronously. WeergaveAsync then fetches data for the
' chosen column names, from an optional date, up to a maximum number of rows, and can be
' cancelled.
Namespace Lijsten

    ''' <summary>Een bron van gegevens voor een aanpasbare weergave.</summary>
    Public Interface IWeergavebron

        Function WeergaveKolommen() As List(Of WeergaveKolom)

        Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of WeergaveData)

    End Interface

    ''' <summary>Soort waarde in een weergavekolom.</summary>
    Public Enum WeergaveSoort
        Tekst = 0
        Getal = 1
        Bedrag = 2
        Datum = 3
        JaNee = 4
        DatumTijd = 5
        ' Andere namen voor dezelfde soort
        Text = Tekst
        Number = Getal
        Aantal = Getal
        Hoeveelheid = Getal
        Geld = Bedrag
        Geldbedrag = Bedrag
        Valuta = Bedrag
        Currency = Bedrag
        [Date] = Datum
        [Boolean] = JaNee
        Bit = JaNee
        Ja = JaNee
        Ja_Neen = JaNee
        Ja_nee = JaNee
        Vlag = JaNee
        Aanvinken = JaNee
        Waarheid = JaNee
        Keuze = JaNee
        Tijdstip = DatumTijd
        Timestamp = DatumTijd
        Momentopname = DatumTijd
        Tijd = DatumTijd
    End Enum

End Namespace

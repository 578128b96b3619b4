Namespace Afdrukken
''' <summary>
''' nummer is a String for every soort, so numeric ids travel as text. opties may be left out.
''' </summary>
Public Interface IAfdrukken

    ''' <summary>
    ''' Maak een PDF document van het gevraagde <paramref name="soort"/> en <paramref name="nummer"/>. 
    ''' </summary>
    ''' <param name="soort">Het type document om af te drukken.</param>
    ''' <param name="nummer">Het nummer (factuurnummer, bonnummer, projectnummer) of waarde om een identificatie op te zoeken.</param>
    Function PdfAsync(soort As DocumentSoort, nummer As String, Optional opties As AfdrukOpties = Nothing) As Task(Of AfdrukResultaat)

End Interface
End Namespace

Imports PrivoNix.Favorieten

''' <summary>
''' Markeert schermen die via een <see cref="Favoriet">favoriet</see> herkenbaar en weer
''' te geven zijn.
''' </summary>
Public Interface IHerkenbaar
    ''' <summary>
    ''' Geef in een <see cref="Favoriet">favoriet</see> weer hoe dit venster te herkennen
    ''' is.
    ''' </summary>
    Function Herkenning() As Favoriet
End Interface

Namespace Offertes

    ''' <summary>Bewaarde blokken offertelijnen.</summary>
    Public Interface IBloklijsten

        ''' <summary>
        ''' Returns the stored blocks as a list, asynchronously.
        ''' </summary>
        Function LijstAsync() As Task(Of List(Of Bloklijst))

        Function HaalAsync(id As Integer) As Task(Of Bloklijst)

        ''' <summary>
        ''' Stores the lines and resources under one name; the Integer result has the same type as
        ''' the id other members take.
        ''' </summary>
        Function BewaarAsync(naam As String, lijnen As IEnumerable(Of OfferteLijn), middelen As IEnumerable(Of ElementMiddel)) As Task(Of Integer)

        Function VerwijderAsync(id As Integer) As Task

    End Interface

End Namespace

' Defines the data that configures document printing. DocumentInstellingKort is the small form
' filled from a list, and Ingesteld tells whether a setting was found. DocumentInstelling is the
' full record, including its printer slots as PrinterInstelling items. DocumentInstellingLijsten
' gathers the choice lists, such as types, languages and printer names, that go with these
' settings.
Imports PrivoNix.Relaties

Namespace Afdrukken

    ''' <summary>
    ''' Documentinstelling zoals die met weinig informatie vanuit een lijst kan ingevuld worden
    ''' </summary>
    Public Class DocumentInstellingKort
        Public Property Report As Integer
        Public Property Naam As String = ""
        Public Property Bestand As String = ""
        Public Property Printer As String = ""
        Public Property Kopies As Integer

#Region " Navigatie "

        ''' <summary>
        ''' True als er een documentinstelling gevonden werd
        ''' </summary>
        ''' <remarks>
        ''' Als het True is kunnen de eigenschappen van dit type ingevuld worden in het Afdrukken-menu
        ''' </remarks>
        Public Property Ingesteld As Boolean

#End Region

    End Class

    Public Class PrinterInstelling
        Public Property Printer As String = ""
        ''' <summary>
        ''' Kopies starts at 1, so a fresh printer slot prints one copy until it is changed.
        ''' </summary>
        Public Property Kopies As Integer = 1
        Public Property Duplex As Integer
        Public Property Lade As Integer
        Public Property Liggend As Boolean
        Public Property Bereik As Integer
        Public Property AantalPaginas As Integer
    End Class

    Public Class DocumentInstelling

        Public Property Report As Integer
        Public Property Naam As String = ""
        Public Property IsNieuw As Boolean
        Public Property Map As String = ""
        Public Property Bestand As String = ""
        Public Property BestandAlternatief As String = ""
        Public Property AliasNaam As String = ""
        Public Property AliasAlternatief As String = ""
        ''' <summary>
        ''' Type and Taal start at 1, not 0, so a new setting already carries those values.
        ''' </summary>
        Public Property Type As Integer = 1
        Public Property Taal As Integer = 1
        Public Property Voorbeeld As Boolean
        Public Property KopieNaarTijdelijkeMap As Boolean
        Public Property Logo1 As Boolean
        Public Property Logo2 As Boolean
        Public Property Logo3 As Boolean
        ''' <summary>
        ''' Starts with three default PrinterInstelling entries, so indexes 0 to 2 work on a new
        ''' instance without adding items first.
        ''' </summary>
        Public Property Printers As List(Of PrinterInstelling) = New List(Of PrinterInstelling) From {New PrinterInstelling, New PrinterInstelling, New PrinterInstelling}
        ''' <summary>
        ''' Nullable, so Nothing means no change date has been stored.
        ''' </summary>
        Public Property GewijzigdOp As Date?
        Public Property GewijzigdDoor As String = ""
    End Class

    Public Class DocumentInstellingLijsten
        ''' <summary>
        ''' All four lists start empty rather than Nothing on a new instance.
        ''' </summary>
        Public Property Types As New List(Of Keuze)
        Public Property Talen As New List(Of Keuze)
        Public Property Printers As New List(Of String)
        Public Property ZonderInstelling As New List(Of Keuze)
    End Class
End Namespace

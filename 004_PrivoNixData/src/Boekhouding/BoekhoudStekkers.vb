Imports System.Text.Json
Imports PrivoNix.Boekhouding

Namespace Boekhouding

    ''' <summary>Schrijf een leesbare regel naar ~/.config/PrivoNix/boekhouding.log.
    '''  Best-effort; mag nooit een werking breken.</summary>
    Friend Module BoekhoudLogbestand
        Private ReadOnly Slot As New Object
        Public Sub Schrijf(regel As String)
            ' Every failure is swallowed, including a missing folder, a locked file or a full
            ' disk. The line is then lost, and the caller never sees an exception.
            Try
                Dim map = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix")
                IO.Directory.CreateDirectory(map)
                Dim pad = IO.Path.Combine(map, "boekhouding.log")
                ' This lock only serialises writers in this process. It stops two threads from
                ' rotating or appending at the same moment.
                SyncLock Slot
                    ' Rotation starts once the file passes 5 * 1024 * 1024 = 5,242,880 bytes. The
                    ' copy overwrites any earlier boekhouding.1.log, so at most one older file is
                    ' kept. After the delete, the append below starts a fresh file.
                    If IO.File.Exists(pad) AndAlso New IO.FileInfo(pad).Length > 5 * 1024 * 1024 _
                    Then
                        IO.File.Copy(pad, IO.Path.Combine(map, "boekhouding.1.log"), True)
                        IO.File.Delete(pad)
                    End If
                    ' The timestamp uses local time with second precision, so lines written in the
                    ' same second cannot be ordered by their stamp.
                    IO.File.AppendAllText(pad, $"{Date.Now:yyyy-MM-dd HH:mm:ss} {regel}{Environment.NewLine}")
                End SyncLock
            Catch
            End Try
        End Sub
    End Module

    ''' <summary>CONTEXT voor een pakketstekker: scoping, verbindingsgegevens, databank en netwerk. Geheimen worden
    ''' VOOR de stekker opgelost (de stekker ziet ze als gewone tekst) — de toegangssleutel en de gebruiker
    ''' stellen een stekker zo in op dezelfde manier (punt 8).</summary>
    Public Class StekkerContext
        ''' <summary>De databank — de stekker leest beschrijvingen, koppelingen en bekende rekeningen hier.</summary>
        Public Property Db As TaltenixDatabase
        ''' <summary>De koppeling van het bedrijf dat werken mag (zie IBoekhouding.Koppeling).</summary>
        Public Property Koppeling As BoekhoudKoppeling
        ''' <summary>De opgeloste geheimen: "toegang" (de toegangssleutel) en de instellingssleutels van
        ''' PakketVeld.Geheim-velden ("tw.<sleutel>").</summary>
        Public Property Geheimen As IReadOnlyDictionary(Of String, String) = New Dictionary(Of String, String)
        ''' <summary>Het gedeelde netwerkapparaat (headers en connectiegroep liggen vast).</summary>
        Public Property Http As Net.Http.HttpClient
        ''' <summary>Bewaar een (her)gekocht geheim (moet naar de databank). De stekker gebruikt dit om vers
        ''' gekochte tokens auto-operationeel te bewaren (punt 12).</summary>
        Public Property BewaarGeheimAsync As Func(Of String, String, Task)
        ''' <summary>De PDF van een factuur (bv. een aankoop, september 2025): (uitwendige id, soort 0=kosten/
        ''' 1=omzet) → het pdf-bestand, of Nothing als die niet te vinden is. De stekkers koden de factuur in
        ''' de uitwendige id (Punt 14) zodat deze callback de PDF blindelings kan geven.</summary>
        Public Property FactuurPdfAsync As Func(Of String, Integer, Task(Of Byte())) =
            Function(id, soort) Task.FromResult(CType(Nothing, Byte()))
        ''' <summary>Opvangnet voor diagnose (de gedraaide variant, enz.); mag ontbreken.</summary>
        Public Property Log As Action(Of String) = Sub(s)
                                                   End Sub

        ''' <summary>Het geheim op sleutel (toegang, tw.sleutel, …), of het lege teken als het niet bekend is.</summary>
        Public Function Geheim(sleutel As String) As String
            Dim waarde As String = Nothing
            ' A missing dictionary, a missing key and a stored Nothing all give "". Callers cannot
            ' tell an unknown secret from an empty one.
            If Geheimen Is Nothing OrElse Not Geheimen.TryGetValue(sleutel, waarde) Then Return ""
            Return If(waarde, "")
        End Function

        ''' <summary>De waarde op sleutel uit de koppeling, of het standaard.</summary>
        Public Function Waarde(sleutel As String, Optional standaard As String = "") As String
            ' Koppeling must be set first, or this call fails on Nothing.
            Return Koppeling.Waarde(sleutel, standaard)
        End Function
    End Class

    ''' <summary>De stekkers: toeleveraars van pakketspecifieke werking (punt 8). Elke stekker weet alles over
    ''' zijn pakket, zijn netwerklograamen en zijn gegevens-transformaties van EN naar het Pakket-model; voor
    ''' de vaste grootboekschema's ook over de rekeningstructuur.</summary>
    Public NotInheritable Class Stekkers

        ''' <summary>
        ''' This class has only shared members, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>De stekker bij een pakket. Nothing voor een pakket zonder stekker (Continu boekhoudpakket,
        ''' geen).</summary>
        Public Shared Function Maak(ctx As StekkerContext) As IPakketStekker
            ' ctx.Koppeling must not be Nothing. Packages not listed here give Nothing, so callers
            ' must check before use.
            Select Case ctx.Koppeling.Pakket
                Case Boekhoudpakket.Exact : Return New ExactStekker(ctx)
                Case Boekhoudpakket.Yuki : Return New YukiStekker(ctx)
                Case Boekhoudpakket.Billit : Return New BillitStekker(ctx)
                Case Boekhoudpakket.Octopus : Return New OctopusStekker(ctx)
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>De beschrijvingen van alle stekkers: voor de keuzelijst bij het instellen van de
        ''' boekhouding, en voor de autodetectie bij het starten.</summary>
        Public Shared Function Beschrijvingen() As List(Of PakketBeschrijving)
            ' A new list is built on every call, so callers may change it. A package added to Maak
            ' must also be added here, or it never appears in the choice list or detection.
            Return New List(Of PakketBeschrijving) From {
                ExactStekker.Info, YukiStekker.Info, BillitStekker.Info, OctopusStekker.Info}
        End Function

        ''' <summary>De rekeningvelden van de TALTENIX-boekhouding, in het Pakket-model (sleutel "rek.<naam>",
        ''' standaard 700000). Eén waarheid: de koppeling (waarden), de instellings-UI (labels) en de stekker
        ''' (bekende rekeningnummers) lezen hier hun sleutels en labels — in volgorde. Nederlandse termen
        ''' (Medecontractant, ICGoederen/ICDiensten, …) zijn de BOEKHOUDSLEUTELS van de pakketten (Billit /
        ''' Octopus OSS, Yuki), gold-standard — niet willekeurig gekozen; de Btw-rekeningen heten Btw6/12/21;
        ''' de rest heet Standaard.</summary>
        Public Shared Function Rekeningvelden() As List(Of PakketVeld)
            ' Every field gets the "rek." prefix and standard 700000. For example, rek("Btw6", …)
            ' gives Sleutel "rek.Btw6" with Standaard "700000".
            Dim rek As Func(Of String, String, PakketVeld) =
                Function(s, l) New PakketVeld With {
                    .Sleutel = "rek." & s,
                    .Label = l,
                    .Standaard = "700000"}
            ' The order is part of the contract, since the link, the settings UI and the plugins
            ' read the fields in this sequence. Insert new fields deliberately, and keep existing
            ' keys unchanged so stored values are still found.
            Return New List(Of PakketVeld) From {
                rek("Medecontractant", "Verkooprekening medecontractant"),
                rek("ICGoederen", "Verkooprekening intracommunautair, goederen"),
                rek("ICDiensten", "Verkooprekening intracommunautair, diensten"),
                rek("ExtraCommunautair", "Verkooprekening buiten de EU"),
                rek("Btw6", "Verkooprekening 6 %"),
                rek("Btw12", "Verkooprekening 12 %"),
                rek("Btw21", "Verkooprekening 21 %"),
                rek("Recupel", "Rekening Recupel"),
                rek("Auvibel", "Rekening Auvibel"),
                rek("Bebat", "Rekening Bebat"),
                rek("Standaard", "Verkooprekening (de rest)")
            }
        End Function

    End Class

    ''' <summary>BASIS voor een pakketstekker (punt 8): de context, de hook beschrijving+test+verkoop+relaties+
    ''' aankopen+binnenhalen+openstaande posten, en de gedeelde diagnose. Een niet-ondersteunde actie is
    ''' een recoverable NotSupportedException (punt 7.a: een verdediging kan het niet vangen).</summary>
    Public MustInherit Class StekkerBasis
        Implements IPakketStekker

        Protected ReadOnly Ctx As StekkerContext

        Public MustOverride ReadOnly Property Beschrijving As PakketBeschrijving Implements IPakketStekker.Beschrijving

        Protected Sub New(ctx As StekkerContext)
            Me.Ctx = ctx
        End Sub

        ''' <summary>
        ''' This returns the exception instead of throwing it, so overrides and defaults write Throw
        ''' KanNiet(...). The message always starts with Beschrijving.Naam, so a derived class must
        ''' have Beschrijving ready before any action is refused.
        ''' </summary>
        Protected Function KanNiet(wat As String) As NotSupportedException
            Return New NotSupportedException($"{Beschrijving.Naam}: {wat} kan (nog) niet met dit pakket.")
        End Function

        Public Overridable Function TestAsync(annuleer As Threading.CancellationToken) As Task(Of String) _
        Implements IPakketStekker.TestAsync
            ' Unlike the other defaults, the test does not throw. It reports the lack of support
            ' as its result text.
            Return Task.FromResult("De verbinding testen kan nog niet voor " & Beschrijving.Naam & ".")
        End Function

        Public Overridable Function VerkoopAsync(documenten As IList(Of Documentsleutel), proef As Boolean,
                                        voortgang As IProgress(Of String),
                                        annuleer As Threading.CancellationToken) _
        As Task(Of List(Of BoekhoudResultaat)) Implements IPakketStekker.VerkoopAsync
            ' This method is not Async, so the exception is thrown at the call itself rather than
            ' stored in a returned Task. Code that starts the call without awaiting it still sees
            ' the exception straight away.
            Throw KanNiet("verkoop doorboeken")
        End Function

        Public Overridable Function RelatiesAsync(annuleer As Threading.CancellationToken) As Task(Of List(Of PakketRelatie)) _
        Implements IPakketStekker.RelatiesAsync
            Throw KanNiet("relaties lezen")
        End Function

        Public Overridable Function AankopenAsync(vanaf As Date, annuleer As Threading.CancellationToken) _
        As Task(Of List(Of PakketAankoop)) Implements IPakketStekker.AankopenAsync
            Throw KanNiet("aankopen lezen")
        End Function

        Public Overridable Function AankoopPdfAsync(externId As String, annuleer As Threading.CancellationToken) _
        As Task(Of Byte()) Implements IPakketStekker.AankoopPdfAsync
            Throw KanNiet("de PDF van een aankoop tonen")
        End Function

        Public Overridable Function BinnenhalenAsync(aankopen As IList(Of PakketAankoop),
                                            voortgang As IProgress(Of String),
                                            annuleer As Threading.CancellationToken) _
        As Task(Of List(Of BoekhoudResultaat)) Implements IPakketStekker.BinnenhalenAsync
            Throw KanNiet("aankopen binnenhalen")
        End Function

        Public Overridable Function OpenstaandAsync(
            annuleer As Threading.CancellationToken) As Task(Of List(Of PakketOpenPost)) _
        Implements IPakketStekker.OpenstaandAsync
            Throw KanNiet("openstaande posten lezen")
        End Function

        Public Overridable Function VerkoopInPakketAsync(
            van As Date, tot As Date,
            annuleer As Threading.CancellationToken) As Task(Of List(Of PakketVerkoop)) _
        Implements IPakketStekker.VerkoopInPakketAsync
            Throw KanNiet("de verkoop in het pakket lezen (vergelijken)")
        End Function

    End Class

End Namespace

Imports Avalonia
Imports System.Globalization
Imports PrivoNix.Contract

''' <summary>
''' These values are read once in Main and then stay available to the rest of the session.
''' </summary>
Module Program

    'Opdrachtregelargumenten, onthouden van bij de start.

    ''' <summary>Server voor deze sessie (via --server). Leeg als het ontbreekt.</summary>
    Public Property ServerVoorSessie As String = ""

    ''' <summary>Database voor deze sessie (via --db). Leeg als het ontbreekt.</summary>
    Public Property DatabaseVoorSessie As String = ""

    ''' <summary>Layout-verzameling voor deze sessie (via --layouts). Leeg als het ontbreekt.</summary>
    Public Property LayoutsVoorSessie As String = ""

    ''' <summary>Schermafdruk die bij de start gevraagd wordt (via --schermafdruk). Leeg als het ontbreekt.</summary>
    Public Property Schermafdruk As String = ""

    ''' <summary>Gebruiker waarmee de sessie aanmeldt (via --als). Leeg als het ontbreekt.</summary>
    Public Property AlsGebruiker As String = ""

    ''' <summary>Relatie die bij de start direct geopend wordt (via --relatie).</summary>
    Public Property OpenRelatie As Integer = 0 'standaardwaarde 0

    ''' <summary>BTW-nummer van de nieuw te openen relatie (via --relatie nieuw:BTW).</summary>
    Public Property NieuweRelatieBtw As String = ""

    ''' <summary>Tabblad van de geopende relatie (via --tab, standaard 0).</summary>
    Public Property OpenTab As Integer = 0 'standaardwaarde 0

    ''' <summary>Bonnummer dat meteen geopend wordt (via --bon).</summary>
    Public Property OpenBon As String = ""

    ''' <summary>Schermtitel onder Beheer die meteen geopend wordt (via --beheer).</summary>
    Public Property OpenBeheer As String = ""

    ''' <summary>Factuurnummer dat meteen geopend wordt (via --factuur).</summary>
    Public Property OpenFactuur As String = ""

    ''' <summary>Werkbonnummer dat meteen geopend wordt (via --werkbon).</summary>
    Public Property OpenWerkbon As String = ""

    ''' <summary>Offertenummer dat meteen geopend wordt (via --offerte).</summary>
    Public Property OpenOfferte As String = ""

    ''' <summary>Projectdossier dat meteen geopend wordt (via --project).</summary>
    Public Property OpenProject As String = ""

    ''' <summary>Onderhoudcontract dat meteen geopend wordt (via --onderhoud).</summary>
    Public Property OpenOnderhoud As String = ""

    ''' <summary>Vorderingsstaat die meteen geopend wordt (via --vordering).</summary>
    Public Property OpenVordering As String = ""

    ''' <summary>Grote-offertenummer (via --grote-offerte), standaard leeg.</summary>
    Public Property OpenGroteOfferte As String = ""

    ''' <summary>Bestelbonnummer (via --bestelbon), standaard leeg.</summary>
    Public Property OpenBestelbon As String = ""

    ''' <summary>Aankoopfactuurnummer (via --aankoopfactuur), standaard leeg.</summary>
    Public Property OpenAankoopfactuur As String = ""

    ''' <summary>Sleutelwaarde die meteen geopend wordt (via --id).</summary>
    Public Property OpenId As Integer = 0 'standaardwaarde 0

    ''' <summary>Opdracht voor een reeds lopend programma (via --beller).</summary>
    Public Property Beller As String = ""

    ''' <summary>
    ''' The desktop UI on Windows needs a single-threaded apartment for things like the clipboard
    ''' and drag-and-drop.
    ''' </summary>
    <STAThread>
    Public Sub Main(args As String())
        ' Velopack's install and update hooks must run before anything else, because they can end
        ' the process here.
        Velopack.VelopackApp.Build().Run()

        'Met --beller gaat de opdracht naar een lopend programma, als dat er is
        Beller = Arg(args, "--beller")
        ' When the call is handed to a running instance, this process does nothing more and exits.
        ' If there is no --beller or no running instance takes it, startup continues normally.
        If Beller = "" OrElse Not Oproepen.StuurNaarLopende(Beller) Then

            ' This is set before any job or window starts, so threads that don't set their own
            ' culture format as nl-BE.
            Dim cultuur As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")
            CultureInfo.DefaultThreadCurrentCulture = cultuur
            CultureInfo.DefaultThreadCurrentUICulture = cultuur

            'De parameters naar de verbinding en de layouts.
            ServerVoorSessie = Arg(args, "--server")
            DatabaseVoorSessie = Arg(args, "--db")
            LayoutsVoorSessie = Arg(args, "--layouts")

            AlsGebruiker = Arg(args, "--als")

            ' A value that is not a number, such as "nieuw:…", leaves OpenRelatie at 0. The
            ' "nieuw:" prefix check is case-sensitive, unlike the option name. For example,
            ' "nieuw:BE0123" gives BE0123 as the BTW number.
            Integer.TryParse(Arg(args, "--relatie"), OpenRelatie)
            If Arg(args, "--relatie").StartsWith("nieuw:") Then NieuweRelatieBtw = Arg(args, "--relatie").Substring(6)
            Integer.TryParse(Arg(args, "--tab"), OpenTab)

            'Wat na de start meteen geopend wordt
            OpenBon = Arg(args, "--bon")
            OpenBeheer = Arg(args, "--beheer")
            OpenFactuur = Arg(args, "--factuur")
            OpenWerkbon = Arg(args, "--werkbon")
            OpenOfferte = Arg(args, "--offerte")
            OpenProject = Arg(args, "--project")
            OpenOnderhoud = Arg(args, "--onderhoud")

            Instellingen.Profiel = Arg(args, "--profiel")

            OpenVordering = Arg(args, "--vordering")
            OpenGroteOfferte = Arg(args, "--grote-offerte")
            OpenBestelbon = Arg(args, "--bestelbon")
            OpenAankoopfactuur = Arg(args, "--aankoopfactuur")
            Integer.TryParse(Arg(args, "--id"), OpenId)
            Schermafdruk = Arg(args, "--schermafdruk")

            'Opdrachten zonder venster
            If args.Any(Function(a) String.Equals(a, "--bijwerken", StringComparison.OrdinalIgnoreCase)) Then
                Environment.ExitCode = Updates.BijwerkenZonderVenster()
            ElseIf args.Any(Function(a) String.Equals(a, "--aanmaningen", StringComparison.OrdinalIgnoreCase)) Then
                Environment.ExitCode = Aanmanen.Opdracht(
                    ServerVoorSessie, DatabaseVoorSessie,
                    args.Any(Function(a) String.Equals(a, "--altijd", StringComparison.OrdinalIgnoreCase)),
                    args.Any(Function(a) String.Equals(a, "--proef", StringComparison.OrdinalIgnoreCase)))
            ElseIf args.Any(Function(a) String.Equals(a, "--automatisaties", StringComparison.OrdinalIgnoreCase)) Then
                Environment.ExitCode = Automatisaties.Opdracht(ServerVoorSessie, DatabaseVoorSessie)
            ElseIf args.Any(Function(a) String.Equals(a, "--kbo-portaal", StringComparison.OrdinalIgnoreCase)) Then
                Environment.ExitCode = KboOphalen.Opdracht(ServerVoorSessie, DatabaseVoorSessie)
            ElseIf args.Any(Function(a) String.Equals(a, "--goedkeurherinnering", StringComparison.OrdinalIgnoreCase)) Then
                Environment.ExitCode = GoedkeurHerinnering.Opdracht(
                    ServerVoorSessie, DatabaseVoorSessie,
                    args.Any(Function(a) String.Equals(a, "--altijd", StringComparison.OrdinalIgnoreCase)))
            Else
                'Gewoon starten met venster
                BuildAvaloniaApp().StartWithClassicDesktopLifetime(args)
            End If

        End If

    End Sub

    ''' <summary>Waarde die volgt op de ingang met deze naam ("" wanneer ze ontbreekt)</summary>
    Private Function Arg(args As String(), naam As String) As String
        ' The option name matches case-insensitively and the first occurrence wins. For example,
        ' "--db X --db Y" gives X. The next argument is taken as it is, even if it is another
        ' option, and a missing or last option gives "".
        Dim i As Integer = Array.FindIndex(args, Function(a) String.Equals(a, naam, StringComparison.OrdinalIgnoreCase))
        If i < 0 OrElse i + 1 >= args.Length Then Return ""
        Return args(i + 1)
    End Function

    ''' <summary>
    ''' Opent een fiche op haar sleutel, zoals een favoriet ("relatie:42", "project:P1", …; "klant:42"
    ''' is de relatie), bij de diensten van het hoofdvenster.
    ''' </summary>
    Public Sub OpenFiche(sleutel As String)
        Dim venster = TryCast(TryCast(Application.Current?.ApplicationLifetime, Controls.ApplicationLifetimes.IClassicDesktopStyleApplicationLifetime)?.MainWindow, MainWindow)
        If venster?.Diensten Is Nothing Then Return
        If sleutel.StartsWith("klant:") Then sleutel = "relatie:" & sleutel.Substring(6)
        Favorietenlijst.Openen(venster.Diensten, New Favorieten.Favoriet With {.Sleutel = sleutel})
    End Sub

    Public Function BuildAvaloniaApp() As AppBuilder
        ' Only warnings and more serious events are logged, to the trace output.
        Return AppBuilder.Configure(Of App)() _
            .UsePlatformDetect() _
            .WithInterFont() _
            .LogToTrace(Logging.LogEventLevel.Warning)
    End Function

End Module

' Starts the Avalonia application: after loading its XAML, it wires up the global helpers, loads
' saved settings, overlays any non-empty command-line session values, applies theme and language,
' then opens the main window on desktop.
Imports Avalonia
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Markup.Xaml

Public Class App
    Inherits Application

    Public Overrides Sub Initialize()
        AvaloniaXamlLoader.Load(Me)
    End Sub

    Public Overrides Sub OnFrameworkInitializationCompleted()
        Foutvanger.Koppel()
        Vensterplaats.Koppel()
        KolomBreedte.Registreer()
        TabelExport.Koppel()
        EnterOpent.Koppel()
        Instellingen.Laad()
        ' Applied after Instellingen.Laad, so session values override the loaded settings, while
        ' empty ones leave them as they are.
        If Program.ServerVoorSessie <> "" Then
            Instellingen.Huidig.Server = Program.ServerVoorSessie
        End If
        If Program.DatabaseVoorSessie <> "" Then
            Instellingen.Huidig.Database = Program.DatabaseVoorSessie
        End If
        If Program.LayoutsVoorSessie <> "" Then
            Instellingen.Huidig.LayoutMap = Program.LayoutsVoorSessie
        End If
        Thema.Zet(Instellingen.Huidig.Weergave)
        ' A nonzero ErpTaal wins; zero falls back to LaatsteTaal.
        Vertaling.ZetTaal(If(Instellingen.Huidig.ErpTaal <> 0, Instellingen.Huidig.ErpTaal, Instellingen.Huidig.LaatsteTaal))
        Vertaalhaak.Koppel()
        If TypeOf ApplicationLifetime Is IClassicDesktopStyleApplicationLifetime Then
            DirectCast(ApplicationLifetime, IClassicDesktopStyleApplicationLifetime).MainWindow = New MainWindow()
        End If
        MyBase.OnFrameworkInitializationCompleted()
    End Sub
End Class

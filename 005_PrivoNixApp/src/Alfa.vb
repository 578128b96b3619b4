Imports PrivoNix.Data.Beheer

''' <summary>Maakt de testomgeving van de bewaarde database.</summary>
Public Module Alfa

    ''' <summary>
    ''' Kopieert de bewaarde database en haar systeemdatabase naar de testomgeving op dezelfde
    ''' server en bewaart het profiel dat de kopie opent. Lukt het kopiëren niet, dan komt de
    ''' fout als uitzondering terug.
    ''' </summary>
    Public Async Function MaakTestomgevingAsync(server As String, gebruiker As String, wachtwoord As String,
                                                layoutMap As String, profiel As String) As Task
        ' The database, the system database and the kind of sign-in come from the saved settings.
        Dim inst = Instellingen.Huidig.Kopie()
        inst.Server = server : inst.SqlGebruiker = gebruiker : inst.ZetWachtwoord(wachtwoord) : inst.LayoutMap = layoutMap
        Dim echt = inst.Database
        Dim fout = Await Testomgeving.MaakAsync(inst.ConnectionString(), echt, Nothing, , inst.SysteemDatabase)
        If fout <> "" Then Throw New InvalidOperationException(fout)
        ' As the settings screen does: the profile opens the copy, without the real company's links.
        inst.Database = Testomgeving.TestNaam(echt) : inst.SysteemDatabase = "" : inst.ZonderKoppelingen()
        Instellingen.BewaarProfiel(profiel, inst)
    End Function

End Module

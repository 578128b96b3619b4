' Finds the connection files (*.loc) of installed applications and turns each one into a
' LocBestand. LocBestanden gathers candidate folders in a fixed order: the roaming application
' data vendor folder, both Program Files vendor folders, install folders from uninstall registry
' entries, then the folders of matching shortcut targets. Every folder passes one normalising
' filter that drops blanks, missing folders and case-insensitive duplicates, so the first source
' to name a folder decides its place. Each file is then parsed by Lees, which keeps only files
' whose first line names both a server and a system database.
Imports System.IO
Imports Microsoft.Win32

' Zoekt de .loc-bestanden van geinstalleerde Taltenix-toepassingen.
Public Module TaltenixZoeker

    Public Function LocBestanden() As List(Of LocBestand)
        Dim mappen As New List(Of String)
        ' Strips spaces and surrounding quotes, makes the path absolute and drops a trailing
        ' separator before comparing, so "C:\App\" and "c:\app" count as one folder. A path that
        ' makes these calls throw is dropped silently.
        Dim voegToe = Sub(m As String)
                          If String.IsNullOrWhiteSpace(m) Then Return
                          Try
                              m = Path.TrimEndingDirectorySeparator(Path.GetFullPath(m.Trim().Trim(""""c)))
                              If Directory.Exists(m) AndAlso Not mappen.Any(Function(x) String.Equals(x, m, StringComparison.OrdinalIgnoreCase)) Then
                                  mappen.Add(m)
                              End If
                          Catch
                          End Try
                      End Sub

        voegToe(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TALTENIX_NV"))
        voegToe(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "TALTENIX"))
        ' When ProgramFiles and ProgramFilesX86 resolve to the same folder, the duplicate check
        ' keeps one entry.
        voegToe(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "TALTENIX"))
        For Each m In MappenUitRegister()
            voegToe(m)
        Next
        For Each m In MappenUitSnelkoppelingen()
            voegToe(m)
        Next

        Dim resultaat As New List(Of LocBestand)
        For Each map In mappen
            Dim paden As String() = {}
            Try
                ' A folder that cannot be listed leaves paden empty and adds no results.
                paden = Directory.GetFiles(map, "*.loc")
            Catch
            End Try

            ' sqlserver.loc eerst; taltenix.loc wordt overgeslagen
            For Each pad In paden.OrderBy(Function(x) If(Path.GetFileName(x).Equals("sqlserver.loc", StringComparison.OrdinalIgnoreCase), 0, 1)).ThenBy(Function(x) x)
                ' Example: a.loc, sqlserver.loc and taltenix.loc in one folder give sqlserver.loc,
                ' then a.loc. Files from earlier folders come before all of these.
                If Path.GetFileName(pad).Equals("taltenix.loc", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim bestand = Lees(pad)
                If bestand IsNot Nothing Then resultaat.Add(bestand)
            Next
        Next
        Return resultaat
    End Function

    Public Function Lees(pad As String) As LocBestand
        Try
            ' Only the first line is parsed; an empty file or a blank first line gives Nothing.
            Dim regel As String = File.ReadLines(pad).FirstOrDefault()
            If String.IsNullOrWhiteSpace(regel) Then Return Nothing
            Dim bestand As New LocBestand With {
                .Pad = pad,
                .Server = Waarde(regel, "Server"),
                .SysteemDatabase = Waarde(regel, "SysDatabase"),
                .Gebruiker = Waarde(regel, "user"),
                .Wachtwoord = Waarde(regel, "pwd")
            }
            ' Example: "Server=srv;SysDatabase=sys;pwd=x" gives Server srv, SysteemDatabase sys
            ' and an empty Gebruiker, so sign-in uses sys as the user with password x. A file
            ' without Server or SysDatabase is rejected.
            Return If(bestand.Server = "" OrElse bestand.SysteemDatabase = "", Nothing, bestand)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function Waarde(regel As String, sleutel As String) As String
        For Each deel In regel.Split(";"c)
            Dim i As Integer = deel.IndexOf("="c)
            ' The first pair whose trimmed key matches case-insensitively wins. The check i > 0
            ' skips parts without "=" or with an empty key, and only the first "=" splits, so
            ' "pwd=a=b" gives "a=b". A missing key gives an empty string.
            If i > 0 AndAlso deel.Substring(0, i).Trim().Equals(sleutel, StringComparison.OrdinalIgnoreCase) Then
                Return deel.Substring(i + 1).Trim()
            End If
        Next
        Return ""
    End Function

    '--- Windows-register -----------------------------------------------------

    ' Standaard Windows-uninstall-hives (HKLM 64/32-bit + HKCU).
    Private Function MappenUitRegister() As List(Of String)
        Dim resultaat As New List(Of String)
        If Not OperatingSystem.IsWindows() Then Return resultaat

        Dim hives As (Rk As RegistryKey, Pad As String)() = {
            (Registry.LocalMachine, "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"),
            (Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"),
            (Registry.CurrentUser, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        }
        For Each hive In hives
            ' Each hive has its own Try, so a hive that cannot be opened, or an error on one
            ' entry, ends only that hive's scan and skips its remaining entries.
            Try
                Using uninstallSleutel = hive.Rk.OpenSubKey(hive.Pad)
                    If uninstallSleutel Is Nothing Then Continue For
                    For Each sleutel As String In uninstallSleutel.GetSubKeyNames()
                        Using programmaSleutel = uninstallSleutel.OpenSubKey(sleutel)
                            Dim naam As String = TryCast(programmaSleutel?.GetValue("DisplayName"), String)
                            ' DisplayName must contain TALTENIX but not ERP.
                            If naam Is Nothing OrElse naam.IndexOf("TALTENIX", StringComparison.OrdinalIgnoreCase) < 0 OrElse
                               naam.IndexOf("ERP", StringComparison.OrdinalIgnoreCase) >= 0 Then Continue For

                            Dim map As String = TryCast(programmaSleutel.GetValue("InstallLocation"), String)
                            ' When InstallLocation is empty, the folder of the DisplayIcon file is
                            ' used instead, with the part after a comma treated as the icon index.
                            ' Example: "C:\App\app.exe",0 gives C:\App.
                            If String.IsNullOrWhiteSpace(map) Then
                                Dim icoon As String = TryCast(programmaSleutel.GetValue("DisplayIcon"), String)
                                If Not String.IsNullOrWhiteSpace(icoon) Then
                                    map = Path.GetDirectoryName(icoon.Split(","c)(0).Trim().Trim(""""c))
                                End If
                            End If
                            ' Paths are returned as found; trimming, the existence check and the
                            ' duplicate check happen in LocBestanden.
                            If Not String.IsNullOrWhiteSpace(map) Then resultaat.Add(map)
                        End Using
                    Next
                End Using
            Catch
            End Try
        Next
        Return resultaat
    End Function

    Private Function MappenUitSnelkoppelingen() As List(Of String)
        Dim resultaat As New List(Of String)
        Dim mappen As Environment.SpecialFolder() = {
            Environment.SpecialFolder.DesktopDirectory,
            Environment.SpecialFolder.CommonDesktopDirectory,
            Environment.SpecialFolder.StartMenu,
            Environment.SpecialFolder.CommonStartMenu
        }
        For Each soort In mappen
            Dim pad As String = Environment.GetFolderPath(soort)
            If pad = "" OrElse Not Directory.Exists(pad) Then Continue For

            Dim doelen As IEnumerable(Of String) = Enumerable.Empty(Of String)()
            Try
                ' Subfolders are searched up to three levels deep, and inaccessible folders are
                ' skipped instead of ending the enumeration.
                doelen = Directory.EnumerateFiles(pad, "*.lnk",
                    New EnumerationOptions With {.RecurseSubdirectories = True, .MaxRecursionDepth = 3, .IgnoreInaccessible = True})
            Catch
            End Try
            ' At most 40 shortcuts with TALTENIX in their name are read per folder.
            For Each lnk In doelen.Where(Function(x) Path.GetFileName(x).IndexOf("TALTENIX", StringComparison.OrdinalIgnoreCase) >= 0).Take(40)
                Dim doel As String = Snelkoppeling.Lees(lnk).Item1
                ' Only a first item ending in taltenix.exe counts, and its folder is added.
                If Not String.IsNullOrEmpty(doel) AndAlso Path.GetFileName(doel).Equals("taltenix.exe", StringComparison.OrdinalIgnoreCase) Then
                    ' The target folder is not checked for existence here; LocBestanden filters it
                    ' later.
                    resultaat.Add(Path.GetDirectoryName(doel))
                End If
            Next
        Next
        Return resultaat
    End Function

End Module

' Stores settings for each screen as XML in a file chosen by name, at the path
' Settings/AppSettings/{screen}/{group}/Setting[@Name]. The readers walk that path and never
' throw: they fall back to the default, or to an empty string, when the file, any step of the path
' or the setting is absent. Zet stores booleans as "True" or "False" text through ZetTekst.
' ZetTekst creates any missing step and rewrites the whole file on every call.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Module TaltenixGebruikersinstellingen

    'NOTE: Setting Module for all Screens
    '      Beheert Settings/Instellingen

    Private Function Pad(bestand As String) As String
        ' Settings files live in a vendor subfolder of the per-user local (non-roaming)
        ' application data folder, with bestand used as the file name.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TALTENIX_NV", bestand)
    End Function

    '--- Lees -------------------------------------------------------------------

    Public Function Lees(bestand As String, scherm As String, naam As String, standaard As Boolean, Optional groep As String = "UserSettings") As Boolean
        Try
            Dim volledigPad As String = Pad(bestand)
            If Not File.Exists(volledigPad) Then Return standaard

            Dim waarde As String = XDocument.Load(volledigPad) _
                .Root?.Element("AppSettings")?.Element(scherm)?.Element(groep) _
                ?.Elements("Setting").FirstOrDefault(Function(e) e.Attribute("Name") = naam)?.Value.Trim()
            If waarde Is Nothing Then Return standaard

            ' Only "True" in any case, "1" or "-1" read as true. Any other stored text, such as
            ' "yes", gives false rather than the default.
            Return waarde.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse waarde = "1" OrElse waarde = "-1"
        Catch
            ' A file that is not valid XML is caught here, so an unreadable file behaves like a
            ' missing one.
            Return standaard
        End Try
    End Function

    Public Function LeesTekst(bestand As String, scherm As String, naam As String, Optional groep As String = "UserSettings") As String
        Try
            Dim volledigPad As String = Pad(bestand)
            If Not File.Exists(volledigPad) Then Return ""

            Dim waarde As String = XDocument.Load(volledigPad) _
                .Root?.Element("AppSettings")?.Element(scherm)?.Element(groep) _
                ?.Elements("Setting").FirstOrDefault(Function(e) e.Attribute("Name") = naam)?.Value.Trim()

            ' An absent setting and a setting stored with no text both come back as an empty
            ' string, so callers cannot tell them apart.
            Return If(waarde, "")
        Catch
            Return ""
        End Try
    End Function

    '--- Zet -------------------------------------------------------------------

    Public Sub Zet(bestand As String, scherm As String, naam As String, waarde As Boolean)
        ZetTekst(bestand, scherm, naam, If(waarde, "True", "False"), "UserSettings")
    End Sub

    Public Sub ZetTekst(bestand As String, scherm As String, naam As String, waarde As String, Optional groep As String = "UserSettings")
        Dim volledigPad As String = Pad(bestand)
        Directory.CreateDirectory(Path.GetDirectoryName(volledigPad))

        ' If an existing file cannot be parsed, XDocument.Load throws here, and ZetTekst does not
        ' catch it, unlike the readers.
        Dim doc As XDocument = If(File.Exists(volledigPad), XDocument.Load(volledigPad),
                                  New XDocument(New XElement("Settings")))

        Dim voegToe =
            Function(ouder As XElement, n As String)
                Dim kind = ouder.Element(n)
                If kind Is Nothing Then
                    kind = New XElement(n)
                    ouder.Add(kind)
                End If
                Return kind
            End Function

        Dim el = voegToe(voegToe(voegToe(doc.Root, "AppSettings"), scherm), groep)
        Dim e As XElement = el.Elements("Setting").FirstOrDefault(Function(x) x.Attribute("Name") = naam)
        If e Is Nothing Then
            e = New XElement("Setting", New XAttribute("Name", naam))
            el.Add(e)
        End If
        e.Value = If(waarde, "")

        ' Only the root element is written: no XML declaration, no indentation, and UTF-8 without
        ' a byte order mark, replacing the previous contents of the file.
        Dim zonderDeclaratie As New XmlWriterSettings With {
            .OmitXmlDeclaration = True,
            .Indent = False,
            .Encoding = New UTF8Encoding(False)
        }
        Using writer = XmlWriter.Create(volledigPad, zonderDeclaratie)
            doc.Root.Save(writer)
        End Using
    End Sub

End Module

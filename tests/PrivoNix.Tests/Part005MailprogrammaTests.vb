Imports PrivoNix.Afdrukken
Imports PrivoNix.App

''' <summary>
''' The mail draft without Outlook: Mailprogramma.Open writes an unsent .eml and hands it to the
''' default mail program. The written file keeps every recipient, the Bcc addresses included.
''' </summary>
Public Class Part005MailprogrammaTests

    ''' <summary>Runs Open with an empty PATH, so no mail program is started; returns the .eml it wrote.</summary>
    Private Shared Function OpenZonderMailprogramma(m As MailBericht) As String
        Dim pad = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", "")
        Try
            Mailprogramma.Open(m, Array.Empty(Of String)())
        Catch ex As ComponentModel.Win32Exception
            ' No program to open it with: the .eml has been written by then.
        Finally
            Environment.SetEnvironmentVariable("PATH", pad)
        End Try
        Return IO.Directory.GetFiles(IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix"), m.Onderwerp & ".eml", IO.SearchOption.AllDirectories).Single()
    End Function

    <Fact>
    Public Sub MailingConceptHoudtZijnBccOntvangers()
        Dim m As New MailBericht With {.Aan = "", .Cc = "boekhouding@voorbeeld.be", .Bcc = "a@klant.be; b@klant.be, geen-adres",
                                       .Onderwerp = "Mailing " & Guid.NewGuid().ToString("N"), .Html = "<p>Hallo</p>",
                                       .Afzender = "verkoop@voorbeeld.be"}
        Dim tekst = IO.File.ReadAllText(OpenZonderMailprogramma(m))
        Dim kop = tekst.Substring(0, tekst.IndexOf(Environment.NewLine & Environment.NewLine))
        Assert.StartsWith("Bcc: a@klant.be,", kop)
        Assert.Contains(" b@klant.be", kop)
        Assert.DoesNotContain("geen-adres", kop)
        Assert.Contains("From: verkoop@voorbeeld.be", kop)
        Assert.Contains("boekhouding@voorbeeld.be", kop)
        Assert.DoesNotContain("X-Receiver", kop)
        Assert.DoesNotContain("concept@privonix.local", kop)
    End Sub

End Class

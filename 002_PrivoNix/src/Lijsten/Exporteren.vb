Namespace Lijsten
Public Class GeplandeExport
    ' Een geplande export van een lijst: wanneer, welk scherm en welke weergave, welk formaat,
    ' het incrementele deel en het manifest.

    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property Scherm As String = ""      ' tabel/var van het scherm
    Public Property Weergave As String = ""    ' weergave binnen het scherm; kan leeg (de hele lijst)
    Public Property Formaat As String = "xlsx" ' een waarde uit Exportformaten.Alle
    Public Property Incrementeel As Boolean    ' alleen wat sinds de laatste uitvoer veranderde
    Public Property Manifest As Boolean = True ' een manifest naast de bestanden

    Public Property Map As String = ""         ' bijv. "Exports/Dagelijks"
    Public Property Bestand As String = ""     ' naam van het bestand
    Public Property Frequentie As String = "dag" ' "uur" | "dag" | "week" | "maand"
    Public Property Minuut As Integer = 360    ' minuut van de dag (tijd van de dag), 0..1439
    Public Property Weekdag As Integer = 1     ' 1 = maandag .. 7 = zondag (bij "week")
    Public Property Maanddag As Integer = 1    ' 1..31 (bij "maand"; geclamped op 28/29/30/31)
    Public Property Actief As Boolean = True

    Public Property Volgende As DateTime?      ' de volgende uitvoering
    Public Property Laatste As DateTime?       ' wanneer het laatst uitgevoerd
    Public Property LaatsteBestand As String = ""
    Public Property LaatsteFout As String = ""
    Public Property GemaaktDoor As String = ""

    ' De volgende uitvoering na 'na'.
    Public Function VolgendeNa(na As DateTime) As DateTime
        ' Clamped so the run time stays within one day; 360 gives 06:00.
        Dim tijd As TimeSpan = TimeSpan.FromMinutes(Math.Max(0, Math.Min(1439, Minuut)))
        Select Case Frequentie
            Case "uur"
                ' Hourly runs ignore Minuut and go to the next whole hour: 14:35 and 14:00 both
                ' give 15:00.
                Dim uur = New DateTime(na.Year, na.Month, na.Day, na.Hour, 0, 0)
                Return uur.AddHours(1)
            Case "week"
                Dim dag = na.Date.Add(tijd)
                ' Maps 1..6 to the same DayOfWeek values and 7 to 0, Sunday.
                Dim doel = Math.Max(1, Math.Min(7, Weekdag)) Mod 7 ' Zaterdag=6..Zondag=0
                ' Must be strictly after na, so a run due exactly at na moves a week on; ends
                ' within seven steps.
                While CInt(dag.DayOfWeek) <> doel OrElse dag <= na : dag = dag.AddDays(1) : End While
                Return dag
            Case "maand"
                ' Starting on day 1 keeps AddMonths from shifting the day; the wanted day is set
                ' per month below.
                Dim maand = New DateTime(na.Year, na.Month, 1).Add(tijd)
                For i = 0 To 13
                    Dim m = maand.AddMonths(i)
                    ' Maanddag is cut to the month's length: 31 gives the 28th in a 28-day
                    ' February and the 30th in April.
                    Dim dag = New DateTime(m.Year, m.Month, Math.Min(Math.Max(1, Maanddag), DateTime.DaysInMonth(m.Year, m.Month))).Add(tijd)
                    If dag > na Then Return dag
                Next
                Return na.AddMonths(1)
            Case Else ' dag
                Dim dag = na.Date.Add(tijd)
                ' Equal to na counts as passed: at 06:00 with Minuut 360 the next run is the
                ' following day at 06:00.
                Return If(dag > na, dag, dag.AddDays(1))
        End Select
    End Function

    ' Het schema als mens-leesbare tekst: "elke dag om 06:00", "elke maandag om 06:00", "elke 1e van de maand om 07:30".
    Public ReadOnly Property Wanneer As String
        Get
            Dim tijd As String = TimeSpan.FromMinutes(Minuut).ToString("hh\:mm")
            Select Case Frequentie
                Case "uur" : Return Vt("elk uur")
                Case "week"
                    Dim dagen = {"", "maandag", "dinsdag", "woensdag", "donderdag", "vrijdag", "zaterdag", "zondag"}
                    ' Index 0 is empty so Weekdag 1..7 indexes directly.
                    Return VtF($"elke {Vt(dagen(Math.Max(1, Math.Min(7, Weekdag))))} om {tijd}")
                ' Maanddag is shown unclamped; 31 reads "31e" even in months where the run falls
                ' earlier.
                Case "maand" : Return VtF($"elke {Maanddag}e van de maand om {tijd}")
                Case Else : Return VtF($"elke dag om {tijd}")
            End Select
        End Get
    End Property
End Class

Public Module Exportformaten
    Public ReadOnly Alle As (String, String)() = {
        ("xlsx", "Excel (.xlsx)"),
        ("csv", "CSV (;, voor Power BI of de boekhouder)"),
        ("json", "JSON (een lijst met records)"),
        ("ndjson", "NDJSON (één JSON-record per regel, voor grote sets en AWS)"),
        ("md", "Markdown (een leesbare tabel)")
    }

    Public Function Extensie(formaat As String) As String
        ' Null and unknown formats give ".xlsx"; case is ignored, so "CSV" gives ".csv".
        Select Case (If(formaat, "")).ToLowerInvariant
            Case "csv", "json", "ndjson", "md" : Return "." & formaat.ToLowerInvariant
            Case Else : Return ".xlsx"
        End Select
    End Function
End Module

Public Class ExportRun
    Public Property Id As Integer
    Public Property ExportId As Integer
    Public Property Naam As String = ""
    Public Property Start As DateTime
    Public Property DuurMs As Integer
    Public Property Records As Integer
    Public Property Verwijderd As Integer
    Public Property Bestand As String = ""   ' gebruikt: het (laatste) bestand / de map
    Public Property Fout As String = ""      ' leeg: gelukt
    Public Property Pc As String = ""
    Public Property Door As String = ""      ' de gebruiker die de actie startte
    Public Property Proef As Boolean         ' alleen getoond, niets geschreven

    Public ReadOnly Property ProefTekst As String
        Get
            Return If(Proef, "ja", "")
        End Get
    End Property
End Class
End Namespace

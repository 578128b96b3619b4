Imports System.Runtime.CompilerServices

Namespace Onderhoud

    ''' <summary>
    ''' Domeinlogica van onderhoudscontracten:
    ''' indexatie, bufferregels, facturatie-maanden en planning van beurten.
    ''' </summary>
    Public Module OnderhoudIndexatie

        ''' <summary>
        ''' Indexformule: P = Po * (a * Sn / So + b).
        ''' </summary>
        Public Function Bereken(po As Double, a As Double, b As Double, so As Double, sn As Double) As Double

            ' So is the divisor. Without this check a zero would give Infinity or NaN instead of
            ' an error.
            If so = 0 Then
                Throw New InvalidOperationException("De basiswaarde So ontbreekt.")
            End If

            ' Each step rounds to three decimals, halves to even. Example: Sn 112.3456 and So 100
            ' give 1.123. With a 0.8 that is 0.898, plus b 0.2 gives 1.098, and Po 1000 gives
            ' 1098.00.
            Dim factor As Double = Math.Round(sn / so, 3, MidpointRounding.ToEven) * a
            Dim subtotaal As Double = Math.Round(factor, 3, MidpointRounding.ToEven) + b

            Return Math.Round(subtotaal * po, 2, MidpointRounding.ToEven)

        End Function

        ''' <summary>
        ''' Facturatie-interval vlak voor de nieuwe factuur.
        ''' </summary>
        Public Function Maanden(contractDatum As Date, factuurDatum As Date) As (Start As Date, [End] As Date)

            Dim start = New Date(contractDatum.Year, contractDatum.Month, 1)
            ' Example: contract 15 March, invoice 10 July gives 1 March to 1 June. End is a first
            ' day, and it falls before start when both are in the same month.
            Dim eind = New Date(factuurDatum.Year, factuurDatum.Month, 1).AddMonths(-1)
            Return (start, eind)

        End Function

        ''' <summary>
        ''' Domeinregel: bepaalt of een component meegaat op de beurt van de gegeven datum.
        ''' </summary>
        Public Function GaatMee(c As OnderhoudComponent, datum As Date, beurtenPerJaar As Double) As Boolean

            ' Werkbon: altijd mee
            If c.Werkbon Then Return True

            ' A component that is not a work order and has no replacement date never goes along.
            If Not c.VervangenOp.HasValue Then Return False

            Dim vervangen = c.VervangenOp.Value.Date

            ' Bufferregel
            If c.Buffer > 0 Then

                Dim bufferMaanden = CInt(c.Buffer)
                Return datum.Date >= vervangen.AddMonths(-bufferMaanden) AndAlso datum.Date <= vervangen.AddMonths(bufferMaanden)

            End If

            ' Tolerantie: helft van een interval
            Dim interval = If(beurtenPerJaar > 0, (365 / beurtenPerJaar) / 2, 0)
            ' Four visits a year give 45.625 days either side. At zero visits only the exact date
            ' matches.
            Return Math.Abs((vervangen - datum.Date).TotalDays) <= interval

        End Function

        ''' <summary>
        ''' Bereken de eerstvolgende datum.
        ''' </summary>
        Public Function Volgende(d As Date, perJaar As Double) As Date
            Return Datum(d, perJaar, 1)
        End Function

        ''' <summary>
        ''' Bereken de k-de opvolgende datum.
        ''' </summary>
        Public Function Datum(start As Date, perJaar As Double, k As Integer) As Date

            ' A zero or negative rate pushes the date 100 years out, in effect no next visit.
            If perJaar <= 0 Then Return start.AddYears(100)

            ' Gehele maanden: puur kalender-rekensom
            Dim stap = 12 / perJaar
            ' Four a year gives a 3-month step. Five gives 2.4 months, which falls back to 73 days
            ' times k. Counting from start avoids month-end clamping drift.
            If Math.Abs(stap - Math.Round(stap)) < 0.0001 Then
                Return start.AddMonths(CInt(Math.Round(stap)) * k)
            End If

            ' Anders: dagen
            Return start.AddDays(Math.Floor(365 / perJaar) * k)

        End Function

    End Module


End Namespace

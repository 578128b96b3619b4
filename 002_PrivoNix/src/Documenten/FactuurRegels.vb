Namespace Documenten
''' <summary>
''' Bevat alle code gerelateerd aan individuele factuurlijnen (detailregels) (zoals artikels en vrije lijnen)
''' en de totalen (subtotalen, facturatie en garantie, de lijnen met en zonder btw,...
''' </summary>
Public Module FactuurRegels

  ''' <summary>
  ''' The time of day is dropped. Codes 1 and 21, and any unlisted code, return the document date
  ''' itself.
  ''' </summary>
  Public Function Vervaldag(datum As Date, termijnCode As Integer) As Date
    Dim d = datum.Date
    Dim laatsteVanMaand = New DateTime(d.Year, d.Month, 1).AddMonths(1).AddDays(-1)
    Select Case termijnCode
      Case 1, 21 : Vervaldag = d
      Case 2 : Vervaldag = d.AddDays(7)
      Case 3 : Vervaldag = d.AddDays(14)
      Case 4 : Vervaldag = d.AddDays(30)
      ' Month-end codes take the last day of a later month. For example, 15 January with code 5
      ' gives 28 or 29 February.
      Case 5 : Vervaldag = LaatsteDag(d.AddMonths(1))
      Case 6 : Vervaldag = d.AddDays(60)
      Case 7 : Vervaldag = LaatsteDag(d.AddMonths(2))
      Case 8 : Vervaldag = d.AddDays(90)
      Case 9 : Vervaldag = LaatsteDag(d.AddMonths(3))
      Case 10 : Vervaldag = d.AddDays(45)
      Case 12 : Vervaldag = d.AddDays(15)
      Case 13 : Vervaldag = d.AddDays(50)
      ' These codes count from the end of the document's month. For example, 10 March with code 14
      ' gives 31 March plus 45 days, which is 15 May.
      Case 14 : Vervaldag = laatsteVanMaand.AddDays(45)
      Case 15 : Vervaldag = d.AddDays(75)
      Case 16 : Vervaldag = laatsteVanMaand.AddDays(75)
      Case 17 : Vervaldag = d.AddDays(120)
      Case 18 : Vervaldag = laatsteVanMaand.AddDays(120)
      Case 19 : Vervaldag = laatsteVanMaand.AddDays(15)
      Case 22 : Vervaldag = d.AddDays(10)
      Case 23 : Vervaldag = d.AddDays(25)
      Case 24 : Vervaldag = d.AddDays(8)
      Case Else : Vervaldag = d
    End Select
  End Function

  Private Function LaatsteDag(inMaand As Date) As Date
    Return New DateTime(inMaand.Year, inMaand.Month, 1).AddMonths(1).AddDays(-1)
  End Function

  ''' <summary>
  ''' Genereert de Gestructureerde Mededeling.
  ''' Als alle huidige nummers 5 cijfers tellen kon dit ook zonder tellen.
  ''' Indien de nummers meer cijfers zullen tellen, zullen er conflicten ontstaan omdat 
  ''' de laatste 5 cijfers niet meer uniek zullen zijn.
  ''' </summary>
  Public Function Ogm(facturatiebedrijf As Integer, nummer As String, datum As Date) As String

    ' Only the last five digits are kept, so numbers that agree in their last five digits give the
    ' same reference. Shorter numbers are left-padded with zeros.
    Dim numcode = NummerDeel(If(nummer, "").Trim) : If numcode.Length > 5 Then numcode = numcode.Substring(numcode.Length - 5) Else numcode = numcode.PadLeft(5, "0"c)
    Dim mededeling = facturatiebedrijf.ToString & numcode & datum.ToString("MM") & datum.ToString("yy")
    ' Decimal is used because the digit string can exceed the Integer range. For example, company
    ' 1, number 42, March 2024 gives 1000420324 mod 97 = 57, so the result is 100/0420/32457.
    Dim controle = CInt(Decimal.Remainder(Decimal.Parse(mededeling), 97))
    ' A remainder of 0 is written as 97, so the check pair is never 00.
    If controle = 0 Then controle = 97
    Dim code = mededeling & controle.ToString("00")
    code = code.PadLeft(12, "0"c)
    code = code.Substring(code.Length - 12)
    Return code.Substring(0, 3) & "/" & code.Substring(3, 4) & "/" & code.Substring(7, 5)
  End Function

  ''' <summary>
  ''' Leading digits stop at the first non-digit. Otherwise every digit from the first digit onward
  ''' is joined. For example, "F2024-0042" gives "20240042". Without any digits the result is "0".
  ''' </summary>
  Private Function NummerDeel(nummer As String) As String
    If nummer = "" Then Return "0"
    If nummer.All(Function(c) Char.IsDigit(c)) Then Return nummer
    If Char.IsDigit(nummer(0)) Then Return New String(nummer.TakeWhile(Function(c) Char.IsDigit(c)).ToArray)
    Dim i = 0
    While i < nummer.Length - 1 AndAlso Not Char.IsDigit(nummer(i)) : i += 1 : End While
    Dim cijfers = New String(nummer.Substring(i).Where(Function(c) Char.IsDigit(c)).ToArray)
    Return If(cijfers = "", "0", cijfers)
  End Function

End Module
End Namespace

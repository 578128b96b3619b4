' Presents one Projecten.IndexMaand as an editable row whose three number columns are strings in
' Belgian Dutch format. Each setter parses the text through Lees and, only on success, writes the
' result straight back into the wrapped month object, so edits land in the shared data rather than
' in the row. Klaar then marks the row touched and raises Gewijzigd plus a change of Bron, whose
' text depends on the values.
Imports System.ComponentModel
Imports System.Globalization

Public Class IndexRij : Implements INotifyPropertyChanged

  ''' <summary>
  ''' Shared by all rows so numbers use a comma as decimal separator, e.g. 1.5 shows as "1,5".
  ''' </summary>
  Private Shared ReadOnly Be As CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")

  Private ReadOnly _Maand As Projecten.IndexMaand
  Public ReadOnly Property Maand As Projecten.IndexMaand
    Get
      Return _Maand
    End Get
  End Property

  Private _Aangeraakt As Boolean
  Public Property Aangeraakt As Boolean
    Get
      Return _Aangeraakt
    End Get
    Set(value As Boolean)
      _Aangeraakt = value
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Public Event Gewijzigd()

  Public Sub New(m As Projecten.IndexMaand)

    _Maand = m

  End Sub

  Public ReadOnly Property Naam As String
    Get
      Return ProjectTaal.MaandJaar(New Date(Maand.Jaar, Maand.Maand, 1))
    End Get
  End Property

  Public ReadOnly Property Bron As String
    Get
      If Maand.S.HasValue OrElse Maand.I2021.HasValue Then
        Return ""
      Else
        Return Vt("nog niets")
      End If
    End Get
  End Property

  Friend Shared Function Tekst(d As Double?) As String

    If d Is Nothing Then

      Return ""

    Else
      ' At most five decimals, rounded, with trailing zeros dropped: 101.123456 becomes
      ' "101,12346" and 100.0 becomes "100".
      Return d.Value.ToString("0.#####", Be)
    End If

  End Function

  ''' <summary>
  ''' Blank text clears the value and counts as success; unreadable text returns False and leaves d
  ''' as passed, so callers that preload the current value keep it.
  ''' </summary>
  Friend Shared Function Lees(t As String, ByRef d As Double?) As Boolean

    If String.IsNullOrWhiteSpace(t) Then

      d = Nothing
      Return True

    Else

      Dim w As Double

      If Fichevelden.LeesGetal(t, w) Then

        d = w
        Return True

      Else

        Return False

      End If

    End If

  End Function



  Private Sub Klaar()

    Aangeraakt = True

    RaiseEvent Gewijzigd()
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Bron)))

  End Sub

  Public Property StandardValue As String
    Get
      Return Tekst(Maand.S)
    End Get
    Set(value As String)

      Dim w As Double? = Maand.S

      If Lees(value, w) Then

        Maand.S = w

        Klaar()

      End If

    End Set
  End Property


  Public Property Value2021 As String
    Get
      Return Tekst(Maand.I2021)
    End Get
    Set(value As String)

      Dim w As Double? = Maand.I2021

      If Lees(value, w) Then

        Maand.I2021 = w

        Klaar()

      End If

    End Set
  End Property


  Public Property InstrumentValue As String
    Get
      Return Tekst(Maand.I)
    End Get
    Set(value As String)
      Dim w As Double? = Maand.I
      If Lees(value, w) Then
        Maand.I = w
        Klaar()
      End If
    End Set
  End Property

End Class

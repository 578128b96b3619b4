''' <summary>Een handeling met een naam en een waarde.</summary>
Public Delegate Sub NameValueAction(Of TNaam, TWaarde)(naam As TNaam, waarde As TWaarde)

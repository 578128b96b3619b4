' Builds, once per application, a fixed list of predefined roles, each holding a dictionary from
' collection code to a pair of access level and read range. The shared initializer calls Maak for
' every role and the Alle property returns that same list to every caller.
Namespace Gebruikers
''' <summary> Een rol is WAT iemand kan: toegangsniveaus per verzameling. _
''' Hier de voorgedefinieerde rollen. </summary>
Public Class Rol
   Public Property Naam As String = ""
   Public Property Uitleg As String = ""
   ''' <summary> Verzamelingcode → (toegangsniveau, leesbereik id). Geen-toegang-rijen ontbreken. </summary>
   Public Property Rechten As New Dictionary(Of Integer, (niveau As Integer, bereik As Integer))

   Private Shared Function Maak(rolNaam As String, rolUitleg As String, ParamArray r() As (Integer, Integer, Integer)) As Rol
      Dim nieuweRol As New Rol With {.Naam = rolNaam, .Uitleg = rolUitleg}
      For Each t In r
         ' The indexer assignment overwrites instead of throwing, so a code given twice keeps its
         ' last pair. Example: the Technieker tuple (71, 2, 3) sets Rechten(71) to level 2 with
         ' read range 3.
         nieuweRol.Rechten(t.Item1) = (t.Item2, t.Item3)
      Next
      Return nieuweRol
   End Function

   ''' <summary>
   ''' Each tuple reads as (collection code, level, read range); most roles repeat the level as the
   ''' read range, with Technieker's code 71 as the exception. The list is built during the class's
   ''' shared initialization, so every later call to Alle hands out these same Rol instances.
   ''' </summary>
   Private Shared _Alle As IReadOnlyList(Of Rol) = {
      Maak("Administratie",
           "Klanten, offertes, bonnen, facturen, betalingen en aankoopfacturen. Projecten en voorraad bekijken.",
           (11, 4, 4), (12, 3, 3),
           (14, 4, 4), (34, 4, 4),
           (36, 4, 4), (51, 4, 4),
           (71, 3, 3), (99, 4, 4),
           (79, 4, 4), (35, 3, 3),
           (69, 3, 3), (66, 3, 3),
           (38, 1, 1), (49, 3, 3),
           (52, 2, 2), (74, 4, 4),
           (95, 4, 4), (47, 1, 1),
           (73, 1, 1), (61, 1, 1),
           (58, 1, 1), (3, 1, 1),
           (21, 1, 1), (20, 1, 1)),
      Maak("Projectleider",
           "Offertes en dossiers, projecten en vorderingen, werkvoorbereiding en bestellingen. Facturen bekijken.",
           (11, 3, 3), (32, 4, 4),
           (69, 4, 4), (66, 4, 4),
           (38, 4, 4), (49, 4, 4),
           (52, 3, 3), (89, 4, 4),
           (35, 4, 4), (79, 2, 2),
           (71, 4, 4), (36, 3, 3),
           (51, 3, 3), (34, 3, 3),
           (14, 1, 1), (74, 2, 2),
           (61, 1, 1), (58, 1, 1),
           (56, 3, 3), (73, 1, 1),
           (47, 1, 1), (46, 2, 2),
           (42, 1, 1), (3, 1, 1),
           (6, 1, 1), (2, 1, 1)),
      Maak("Technieker",
           "Werkbonnen invullen, klanten en projecten opzoeken, voorraad bekijken.",
           (11, 1, 1), (71, 2, 3),
           (38, 1, 1), (34, 1, 1),
           (61, 1, 1), (3, 1, 1)),
      Maak("Magazijn",
           "Voorraad, locaties, reservaties en bestellingen. Leveringsbonnen maken.",
           (11, 1, 1), (54, 4, 4),
           (55, 4, 4), (56, 4, 4),
           (57, 4, 4), (58, 1, 1),
           (59, 4, 4), (61, 4, 4),
           (62, 1, 1), (75, 4, 4),
           (35, 4, 4), (34, 3, 3),
           (71, 1, 1), (89, 2, 2),
           (38, 1, 1), (3, 2, 2))}

   Public Shared ReadOnly Property Alle As IReadOnlyList(Of Rol)
      Get
         Return _Alle
      End Get
   End Property

End Class
End Namespace

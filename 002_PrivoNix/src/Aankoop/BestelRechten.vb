' Plain data holder for a budget, an optional threshold and two flags.
Namespace Aankoop
Public Class BestelRechten
    Property Budget As Double
    Property GoedkeuringVanaf As Double?
    Property MagGoedkeuren As Boolean
    Property PrijzenVerborgen As Boolean
End Class
End Namespace

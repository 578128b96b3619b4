' Groups two identical sets of settings, one for Dagboek and one for Journaal, each made of a
' Boolean with Van and Tot integers.
Namespace Aankoop
Public Class UblImportOpties

    Public Property DagboekUitNaam As Boolean

    Public Property DagboekVan As Integer

    Public Property DagboekTot As Integer

    Public Property JournaalUitNaam As Boolean

    Public Property JournaalVan As Integer

    Public Property JournaalTot As Integer

End Class

End Namespace

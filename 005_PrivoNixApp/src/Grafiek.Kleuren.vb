''' <summary>
''' Five colour constants as "#RRGGBB" hex strings, usable project-wide without qualifying them by
''' the module name.
''' </summary>
Public Module Grafiek
    Public Const Blauw As String = "#0A72C2"
    Public Const Groen As String = "#81C019"
    Public Const Oranje As String = "#E3A21A"
    Public Const Rood As String = "#D64545"
    Public Const Grijs As String = "#B8C0CA"
End Module

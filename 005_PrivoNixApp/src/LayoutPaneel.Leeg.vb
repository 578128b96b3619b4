Option Strict On

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives

Partial Public Class LayoutPaneel
  Inherits UserControl

End Class

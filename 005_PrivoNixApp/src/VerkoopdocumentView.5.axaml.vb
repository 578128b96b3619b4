Imports Avalonia.Controls
Imports Avalonia.Markup.Xaml

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

End Class

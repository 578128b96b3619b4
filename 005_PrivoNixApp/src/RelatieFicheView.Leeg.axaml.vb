Imports Avalonia.Controls
Imports PrivoNix.TaltenixTemplateControl

Partial Public Class RelatieFicheView
    Inherits UserControl
    Implements IHerkenbaar

End Class

Partial Public Class HoofdvensterModel
    '''Alles voor het maken van van de overzichten
    Inherits VenstermasterModel

End Class

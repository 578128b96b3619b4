''' <summary>
''' Waar een urenlijn vandaan komt (kolom source van de urenlijnen); dezelfde waarden als in
''' SqlUren. Een andere waarde is een ingave in de ERP of manueel.
''' </summary>
Public Enum UrenBron
    Werkbon = 7
    TaltenixMobile = 8
    TaltenixTrack = 9
    Correctie = 10
End Enum

''' <summary>
''' Declares six named status values, numbered zero to five in declaration order.
''' </summary>
Public Enum EN_OnlineStatus
    Nichtvorhanden
    Aktuell
    Veraltet
    Unbekannt
    NeueVersion
    LokalNichtVorhanden
End Enum

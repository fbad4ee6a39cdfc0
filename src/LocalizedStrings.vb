''' <summary>
''' Holds public, changeable module-level strings used as display text: a title, short labels such
''' as Set, Options, Name, Pos and Desc, and a character set of Cyrillic and Latin letters, digits
''' and punctuation.
''' </summary>
Friend Module LocalizedStrings
    Public LocalizedText01$ = "Автоскрипт symetix"
    Public LocalizedText02$ = "Set"
    Public LocalizedText03$ = "MyDevices"
    Public LocalizedText04$ = "Options"
    Public LocalizedText05$ = "Pos"
    Public LocalizedText06$ = "Signatures"
    Public LocalizedText07$ = "DevList"
    Public LocalizedText08$ = "Docs"

    Public LocalizedText09$ = "Name"
    Public LocalizedText10$ = "Pos"
    Public LocalizedText11$ = "Desc"

    Public LocalizedText12$ = "АБВГДЕЖЗИЙКЛМНОПРСТУФХЦЧШЩЪЫЬЭЮЯабвгдежзийклмнопрстуфхцчшщъыьэюяABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890,.:!?;""')("
End Module

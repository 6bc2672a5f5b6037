''' <summary>
''' The language of the texts that Browser and ExpList show; OperatingSystem follows the culture
''' of the calling thread.
''' </summary>
Public Enum Language
    English
    Deutsch
    OperatingSystem
End Enum

''' <summary>
''' Numbers of the Windows shell. CSIDL holds the special-folder numbers, which equal those of
''' Environment.SpecialFolder.
''' </summary>
Public Class ShellDll
    Public Enum CSIDL
        DESKTOP = &H0
        PROGRAMS = &H2
        PERSONAL = &H5
        FAVORITES = &H6
        MYMUSIC = &HD
        DESKTOPDIRECTORY = &H10
        DRIVES = &H11
        MYPICTURES = &H27
    End Enum
End Class

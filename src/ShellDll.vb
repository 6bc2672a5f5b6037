''' <summary>
''' Numbers of the Windows shell. CSIDL holds the special-folder numbers, which equal those of
''' Environment.SpecialFolder; any ExpTree.StartDir value is cast to it.
''' </summary>
Public Class ShellDll
    Public Enum CSIDL
        DESKTOP = &H0
        DRIVES = &H11
    End Enum
End Class

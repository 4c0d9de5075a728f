' Lists three registry base keys as the integer codes 0, 1 and 2.
Imports Microsoft.Win32
Friend Enum RegBaseKeys
    HKCU = 0
    HKLM = 1
    HKCR = 2
End Enum

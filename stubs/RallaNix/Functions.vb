' Stand-in for the maker's RallaNix library: the path and registry helpers, doing their real work.
Public Module Functions

    ' Each run of \ or / becomes one separator of this platform; a trailing one is kept.
    Public Function SafePath(ByVal Path As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(Path, "[\\/]+", System.IO.Path.DirectorySeparatorChar.ToString.Replace("\", "\\"))
    End Function

    ' Reads a string value; throws when the key or the value is missing.
    Public Function ReadRegStr(ByVal Hive As Microsoft.Win32.RegistryHive, ByVal Key As String, ByVal ValueName As String) As String
        Using BaseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Hive, Microsoft.Win32.RegistryView.Default), SubKey As Microsoft.Win32.RegistryKey = BaseKey.OpenSubKey(Key)
            If SubKey Is Nothing Then Throw New System.IO.IOException("Registry key not found: " & Key)
            Dim Value As Object = SubKey.GetValue(ValueName)
            If Value Is Nothing Then Throw New System.IO.IOException("Registry value not found: " & Key & "\" & ValueName)
            Return Value.ToString
        End Using
    End Function

End Module

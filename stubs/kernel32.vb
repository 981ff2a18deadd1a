' Stand-in for kernel32's GetPrivateProfileString (a Windows DLL, not to be had here), in the call form
' that LoadConfig uses: reads the key of a section of an INI file, names matched without regard to case,
' the default when absent; the value goes into the buffer, and its length is returned.
Module kernel32
    Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String,
                                     ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim value As String = lpDefault
        Dim section As String = ""
        If IO.File.Exists(lpFileName) Then
            For Each line As String In IO.File.ReadAllLines(lpFileName)
                line = line.Trim
                If line.StartsWith("[") And line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim
                ElseIf line.Contains("=") And String.Equals(section, lpAppName, StringComparison.OrdinalIgnoreCase) Then
                    If String.Equals(line.Substring(0, line.IndexOf("=")).Trim, lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                        value = line.Substring(line.IndexOf("=") + 1).Trim
                        Exit For
                    End If
                End If
            Next
        End If
        value = Left(value, nSize - 1)
        Mid(lpReturnedString, 1, value.Length) = value
        Return value.Length
    End Function
End Module

''' <summary>
''' Four helpers add or remove a separator at the start or end of a string. Adding happens only when
''' it is absent, so "C:\app" becomes "C:\app\" and "C:\app\" stays unchanged. Removal drops exactly
''' one character, matching only one-character separators. A Nothing string throws.
''' </summary>
Public Class Utilities
    Public Shared Function AddBackslashStartsWith(ByVal str As String, ByVal separator As String) As String
        If str.StartsWith(separator) = False Then
            str = separator & str
        End If
        Return str
    End Function
    Public Shared Function RemoveBackslashStartsWith(ByVal str As String, ByVal separator As String) As String
        If str.StartsWith(separator) = True Then
            str = str.Remove(0, 1)
        End If
        Return str
    End Function

    Public Shared Function AddBackslashEndsWith(ByVal str As String, ByVal separator As String) As String
        If str.EndsWith(separator) = False Then
            str = str & separator
        End If
        Return str
    End Function
    Public Shared Function RemoveBackslashEndsWith(ByVal str As String, ByVal separator As String) As String
        If str.EndsWith(separator) = True Then
            str = str.Substring(0, str.Length - 1)
        End If
        Return str
    End Function
End Class

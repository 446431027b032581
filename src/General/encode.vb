' Converts strings and byte arrays to and from Base64, optionally in the URL-safe form where + and
' / become - and _ and trailing = padding is dropped. The text paths use UTF-16 bytes from
' UnicodeEncoding, so fromBase64 recovers text made by fromTextToBase64 but not UTF-8 Base64. Both
' decoders first pass input through replaceUrlSafeToStandardBase64, so they accept standard and
' URL-safe input alike.
Namespace General
Public Class encode
    Public Shared Function fromTextToBase64(ByVal text As String, Optional ByVal isUrlSafe As Boolean = False) As String
        Dim result As String
        Dim unicode As New System.Text.UnicodeEncoding
        result = Convert.ToBase64String(unicode.GetBytes(text))
        If isUrlSafe Then
            result = replaceStandardToUrlSafeBase64(result)
        End If
        Return result
    End Function
    Public Shared Function fromBytesToBase64(ByVal bytes As Byte(), Optional ByVal isUrlSafe As Boolean = False) As String
        Dim result As String
        result = Convert.ToBase64String(bytes)
        If isUrlSafe Then
            result = replaceStandardToUrlSafeBase64(result)
        End If
        Return result
    End Function
    Public Shared Function fromBase64ToBytes(ByVal base64text As String) As Byte()
        base64text = replaceUrlSafeToStandardBase64(base64text)
        Return Convert.FromBase64String(base64text)
    End Function
    'if base64text is url safe then it replaces special chars before decodeing.
    Public Shared Function fromBase64(ByVal base64text As String) As String
        Dim result As String
        base64text = replaceUrlSafeToStandardBase64(base64text)
        Dim bytes As Byte() = Convert.FromBase64String(base64text)
        Dim unicode As New System.Text.UnicodeEncoding
        result = unicode.GetString(bytes)
        Return result
    End Function
    'replaces special chars in base64 string with url safe chars.
    Public Shared Function replaceStandardToUrlSafeBase64(ByVal text As String) As String
        text = functions.toStr(text, False).Replace("+", "-")
        text = functions.toStr(text, False).Replace("/", "_")
        ' Base64 has at most two padding characters, so stripping "==" and then a single "="
        ' removes all of it.
        If text.EndsWith("==") Then
            text = Mid(text, 1, text.Length - 2)
        End If
        If text.EndsWith("=") Then
            text = Mid(text, 1, text.Length - 1)
        End If
        Return text
    End Function
    'replaces url safe chars with special chars in base64 string so it can be decoded.
    Public Shared Function replaceUrlSafeToStandardBase64(ByVal text As String) As String
        text = functions.toStr(text, False).Replace("-", "+")
        text = functions.toStr(text, False).Replace("_", "/")
        ' Restores the padding that was stripped. For example, length 22 gives 2 and appends "==",
        ' while length 24 gives 4 and appends nothing. Length 21 gives 3, which is no valid Base64
        ' length, so no padding is added and the later Convert.FromBase64String call throws.
        Dim remainder As Integer = 4 - (text.Length Mod 4)
        If remainder > 0 And remainder < 3 Then
            text &= StrDup(remainder, "=")
        End If
        Return text
    End Function
    ''' <summary>
    ''' These helpers use UTF-8, unlike the Base64 text functions above, which use UTF-16.
    ''' </summary>
    Public Shared Function getUtf8Bytes(ByVal text As String) As Byte()
        Dim utf8 As New System.Text.UTF8Encoding
        Return utf8.GetBytes(text)
    End Function
    Public Shared Function getUtf8String(ByVal byts As Byte()) As String
        Dim utf8 As New System.Text.UTF8Encoding
        Return utf8.GetString(byts)
    End Function
End Class
End Namespace

''' <summary>
''' Turns a string into another by XOR-ing each character code with the key given to the
''' constructor, cycling through the key; Encode and Decode run the same loop, so applying either
''' twice with one key returns the input.
''' </summary>
Public Class ClassEncryption

    Private strEncryptionKey As String

    Public Function Decode(ByVal strSource As String) As String
        Dim lngEncpos As Integer = 0
        Dim intEKeyChar As Integer
        Dim intSChar As Integer
        Dim intDeChar As Integer
        Dim strDecoded As String = ""
        For i As Integer = 0 To strSource.Length - 1
            ' The key position wraps separately from i, so a 3-character key serves source indices
            ' 0, 1 and 2 and then restarts at 0; an empty key fails here unless the source is
            ' empty.
            intEKeyChar = AscW(strEncryptionKey.Chars(lngEncpos))
            intSChar = AscW(strSource.Chars(i))
            ' XOR undoes itself: 'A' (65) xor 'B' (66) gives 3, and 3 xor 66 gives 65 back.
            intDeChar = intSChar Xor intEKeyChar
            strDecoded = strDecoded & ChrW(intDeChar)
            lngEncpos = lngEncpos + 1
            If lngEncpos >= strEncryptionKey.Length Then
                lngEncpos = 0
            End If
        Next

        Return strDecoded
    End Function


    Public Function Encode(ByVal strSource As String) As String
        Dim lngEncpos As Integer = 0
        Dim intEKeyChar As Integer
        Dim intSChar As Integer
        Dim intEnChar As Integer
        Dim strEncoded As String = ""

        ' An empty source skips the loop and returns an empty string.
        For i As Integer = 0 To strSource.Length - 1
            intEKeyChar = AscW(strEncryptionKey.Chars(lngEncpos))
            intSChar = AscW(strSource.Chars(i))
            intEnChar = intSChar Xor intEKeyChar
            strEncoded = strEncoded & ChrW(intEnChar)
            lngEncpos = lngEncpos + 1
            If lngEncpos >= strEncryptionKey.Length Then
                lngEncpos = 0
            End If
        Next

        Return strEncoded

    End Function

    'new Encryption
    Public Sub New(ByVal strKey As String)
        ' Every later call uses this key, and its length sets how often the key repeats.
        strEncryptionKey = strKey
    End Sub

End Class

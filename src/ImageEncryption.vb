' Applies repeating-key XOR to strings and byte arrays, and makes a Base64 MD5 hash of a string.
' The functions share no state and do not call each other. Each XOR function walks its input once.
' It pairs every element with the next key element and wraps to the key's start when the key runs
' out. CryptGil alternates between two keys by even and odd position.
Imports System.Text

Module ImageEncryption

    ''' <summary>
    ''' Key position Z starts at 1 and wraps, so a two-character key pairs input positions 1, 2 and
    ''' 3 with key characters 1, 2 and 1.
    ''' </summary>
    Function CryptGixOLD(ByVal ToCrypt As String, Optional ByVal CryptString As String = "Advanced_Gil_Library") As String
        On Error Resume Next
        Dim X As Long
        Dim Z As Long
        Dim NewString As String

        NewString = Space(Len(ToCrypt)) 'fills up the variable with some spezies
        Z = 1

        For X = 1 To Len(ToCrypt)
            If Z > Len(CryptString) Then Z = 1
            Mid(NewString, X, 1) = Chr(Asc(Mid(ToCrypt, X, 1)) Xor Asc(Mid(CryptString, Z, 1)))
            ' A zero result keeps the input character, so a character equal to its key character
            ' passes through unchanged.
            If Asc(Mid(NewString, X, 1)) = 0 Then Mid(NewString, X, 1) = Mid(ToCrypt, X, 1)
            Z = Z + 1
        Next

        Return NewString
    End Function

    Function DeCryptSelectedGix(ByVal ToCrypt As String, Optional ByVal CryptString As String = "@~ȹψΩ►%") As String
        On Error Resume Next
        Dim X As Integer
        Dim Z As Integer = 0
        ' The marker is stripped before the XOR, so the output is shorter than the input by the
        ' removed markers.
        ToCrypt = ToCrypt.Replace("{#IndexCrypted}", "")
        Dim Encoding As ASCIIEncoding

        Dim NewString As String = Space(ToCrypt.Length)
        Encoding = New ASCIIEncoding
        Dim EncryptMap As Byte() = Encoding.GetBytes(CryptString)

        For X = 1 To Len(ToCrypt)
            If Z > EncryptMap.Length - 1 Then Z = 0
            Mid(NewString, X, 1) = Chr(Asc(Mid(ToCrypt, X, 1)) Xor EncryptMap(Z))
            If Asc(Mid(NewString, X, 1)) = 0 Then Mid(NewString, X, 1) = Mid(ToCrypt, X, 1)
            Z = Z + 1
        Next

        Return NewString
    End Function

    Function CryptGil(ByVal ToCrypt As Byte(), Optional ByVal CryptString As String = "ðþ", Optional ByVal CrossMixStr As String = "÷§^") As Byte()
        On Error Resume Next
        Dim i As Integer = 0
        Dim Z As Integer = 0
        Dim Z2 As Integer = 0
        Dim NewBytes As Byte() = New Byte(ToCrypt.Length - 1) {}
        Dim Encoding As ASCIIEncoding = New ASCIIEncoding
        Dim EncryptMap As Byte() = Encoding.GetBytes(CryptString)
        Dim CrossMixByte As Byte() = Encoding.GetBytes(CrossMixStr)

        For i = 0 To ToCrypt.Length - 1
            ' Z advances only on even indexes and Z2 only on odd ones, so with a two-byte first
            ' key, indexes 0, 2 and 4 use its bytes 0, 1 and 0.
            Select Case i Mod 2
                Case 0
                    If Z > EncryptMap.Length - 1 Then Z = 0
                    NewBytes(i) = ToCrypt(i) Xor EncryptMap(Z)
                    Z = Z + 1
                Case Else
                    If Z2 > CrossMixByte.Length - 1 Then Z2 = 0
                    NewBytes(i) = ToCrypt(i) Xor CrossMixByte(Z2)
                    Z2 = Z2 + 1
            End Select
        Next

        Return NewBytes
    End Function

    Function GenerateHash(ByVal SourceText As String) As String
        ' Create a UnicodeEncoder to convert between byte array and string.
        Dim ByteSourceText() As Byte
        Dim ByteHash() As Byte
        Dim Base64String As String

        Dim Ue As New System.Text.UnicodeEncoding()

        ByteSourceText = Ue.GetBytes(SourceText)
        ' Create a new MD5CryptoServiceProvider object.
        Dim Md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()

        ' Compute the hash value from the source.
        ByteHash = Md5.ComputeHash(ByteSourceText)


        ' The 16-byte MD5 result always encodes to 24 Base64 characters.
        Base64String = Convert.ToBase64String(ByteHash)

        Return (Base64String)

    End Function

End Module

''' <summary>
''' Encrypt XORs each character with a mask built from a random one-character key and the
''' character's position, then puts that key in front; Decrypt reads the key back and applies the
''' same masks, since XOR undoes itself.
''' </summary>
Public Class clsEncDec

    ''' <summary>
    ''' Converts the Unicode string into UTF-8 bytes.
    ''' </summary>
    ''' <param name="strData">The string to be converted to UTF-8 bytes.</param>
    Public Function StringAsUtf8Bytes(ByVal strData As String) As Byte()

        Return System.Text.Encoding.UTF8.GetBytes(strData)

    End Function

    Public Function Encrypt(ByVal strData As String) As String

        Dim lngByte As Integer          ' Byte of data to encrypt
        Dim lngKey As Integer           ' Encryption key
        Dim lngCount As Integer
        Dim strEncryptedData As String = ""

        Try

            Randomize()
            ' Rnd is below 1 and the result is rounded, so the key runs 0 to 256; 0 becomes 1 so
            ' the Mod below never divides by zero.
            lngKey = 256 * Rnd()
            If lngKey = 0 Then lngKey = 1
            For lngCount = 1 To Len(strData)
                ' Mod binds before minus, so the mask runs 1 to key; key 5 at position 1 gives 4,
                ' turning A (65) into E (69).
                lngByte = AscW(Mid$(strData, lngCount, 1)) Xor (lngKey - lngCount Mod lngKey)
                strEncryptedData = strEncryptedData & ChrW(lngByte)
            Next lngCount

            Encrypt = ChrW(lngKey) & strEncryptedData

        Catch ex As Exception

            Encrypt = ""

        End Try


    End Function

    Public Function Decrypt(ByVal strData As String) As String

        Dim lngByte As Integer          ' Byte of data to decrypt
        Dim lngKey As Integer           ' Encryption key
        Dim lngCount As Integer
        Dim strDecryptedData As String = ""

        Try

            ' Empty input makes AscW throw, so Decrypt returns an empty string.
            lngKey = AscW(Left$(strData, 1))
            strData = Mid$(strData, 2)
            For lngCount = 1 To Len(strData)
                lngByte = AscW(Mid$(strData, lngCount, 1)) Xor (lngKey - lngCount Mod lngKey)
                strDecryptedData = strDecryptedData & ChrW(lngByte)
            Next lngCount

            Decrypt = strDecryptedData

        Catch ex As Exception

            Decrypt = ""

        End Try


    End Function


End Class

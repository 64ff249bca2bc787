Imports PrireVik.General.Encrypt_Decrypt
Imports PrireVik.Communications.Flag

''' <summary>
''' The encryption (clsEncDec) and the telegram helpers of the flag that every meter and user job rests on.
''' </summary>
Public Class GeneralTests

    <Fact>
    Public Sub EncryptThenDecryptGivesTheTextBack()
        Dim objEncDec As New clsEncDec
        ' The cases cover plain ASCII, spaces and punctuation, characters outside ASCII, and the
        ' empty string. In each case the encrypted text is exactly one character longer than the
        ' plain text.
        For Each strText In New String() {"admin", "Pass Word 24 characters!", "ÄÖü€", ""}
            Dim strEncrypted = objEncDec.Encrypt(strText)
            Assert.Equal(strText.Length + 1, strEncrypted.Length)
            Assert.Equal(strText, objEncDec.Decrypt(strEncrypted))
        Next
    End Sub

    <Fact>
    Public Sub DecryptOfAMalformedValueGivesEmptyOrGarbage()
        Dim objEncDec As New clsEncDec
        ' Both Nothing and the empty string decrypt to "" rather than throwing.
        Assert.Equal("", objEncDec.Decrypt(Nothing))
        Assert.Equal("", objEncDec.Decrypt(""))
        ' A leading character that is not a valid encryption does not raise an error. Decrypt
        ' still returns text, just not the original.
        Assert.NotEqual("admin", objEncDec.Decrypt("Zadmin"))
    End Sub

    <Fact>
    Public Sub StringAsUtf8BytesEncodesUtf8()
        Assert.Equal(New Byte() {&H41, &HC3, &H84}, New clsEncDec().StringAsUtf8Bytes("AÄ"))
    End Sub

    <Fact>
    Public Sub AddBCCThenCheckBCCAcceptsTheTelegramAndRejectsAChangedOne()
        Dim objFlag As New clsFlagBase
        Dim strTelegram = Chr(1) & "R1" & Chr(2) & "0100(02)" & Chr(3)
        ' Once the check character has been added, CheckBCC accepts the telegram. Changing one
        ' address digit makes it fail, and an empty string is always rejected.
        objFlag.AddBCC(strTelegram)
        Assert.True(objFlag.CheckBCC(strTelegram))
        Dim strChanged = strTelegram.Replace("0100", "0101")
        Assert.False(objFlag.CheckBCC(strChanged))
        Assert.False(objFlag.CheckBCC(""))
    End Sub

    <Fact>
    Public Sub CharsToASCIIAndASCIIToCharsConvertBothWays()
        Dim objFlag As New clsFlagBase
        ' Each character becomes two uppercase hex digits (LF gives 0A). In the other direction,
        ' an odd number of hex digits gives "" instead of a partial result.
        Assert.Equal("41420A", objFlag.CharsToASCII("AB" & vbLf))
        Assert.Equal("AB" & vbLf, objFlag.ASCIIToChars("41420A"))
        Assert.Equal("", objFlag.ASCIIToChars("414"))
    End Sub

    <Fact>
    Public Sub StrToByteArrayParsesHexPairs()
        Assert.Equal(New Byte() {&HA, &H1B, &HFF}, clsFlagBase.StrToByteArray("0A1BFF"))
        ' StrToByteArray does not accept a trailing half byte: "0A1" throws.
        Assert.ThrowsAny(Of Exception)(Function() clsFlagBase.StrToByteArray("0A1"))
    End Sub

End Class

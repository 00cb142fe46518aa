''' <summary>
''' Round-trips a string through StrEnc and StrDec and an 8-byte block through EnCode and DeCode
''' with one 32-character key, then expects FindPort to return -92 when no key is present.
''' </summary>
Module SoftKeyTests
    Sub SoftKey()
        Const sKey As String = "0123456789ABCDEF0123456789ABCDEF"
        Dim sSecret As String = StrEnc("Hello KIMonitor", sKey)
        Check(sSecret.Length = 32 And Not sSecret.StartsWith("48656C6C6F"), "StrEnc gives hex cipher text: " & sSecret)
        Check(StrDec(sSecret, sKey) = "Hello KIMonitor", "StrDec gives the text back")
        Dim block() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim coded(7) As Byte, decoded(7) As Byte
        EnCode(block, coded, sKey)
        DeCode(coded, decoded, sKey)
        Check(Not coded.SequenceEqual(block) And decoded.SequenceEqual(block), "EnCode/DeCode round trip")
        Dim sPath As String = ""
        Check(FindPort(0, sPath) = -92, "no key present")
    End Sub
End Module

Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' The rules the jobs rest on: Decode and the tamper-proof strings of Web.config.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' Calls two helpers directly, with no HTTP. Decode must turn URL-escaped base64 of UTF-8 back
    ''' into text and leave non-base64 text as it is. TamperProofStringDecode must recover
    ''' AdminPassword from Web.config's stored password. The tampered case puts base64 of a
    ''' different password in front of the genuine part after the hyphen, and expects the fixed
    ''' refusal text.
    ''' </summary>
    <Fact>
    Public Sub DecodeReversesBase64OfUtf8Text()
        ' The "ë" checks that multi-byte UTF-8 survives the round trip.
        Assert.Equal("Zoë 8/9", New LorveRix.EncodingDecoding().Decode(Enc("Zoë 8/9")))
    End Sub

    <Fact>
    Public Sub DecodeUnescapesAUrlEncodedValueFirst()
        ' "~~~?" is "fn5+Pw==" in base64: URL-encoding changes its "+" and "=".
        Assert.Equal("~~~?", New LorveRix.EncodingDecoding().Decode(WebUtility.UrlEncode(Enc("~~~?"))))
    End Sub

    <Fact>
    Public Sub DecodeAnswersAValueThatIsNotBase64Unchanged()
        Assert.Equal("APKVer", New LorveRix.EncodingDecoding().Decode("APKVer"))
    End Sub

    <Fact>
    Public Sub TamperProofStringDecodeAcceptsWebConfigsAdminPassword()
        Assert.Equal(AdminPassword, New LorveRix.GFSBLL().TamperProofStringDecode(WebConfigPassword(), "TAMPER_PROOF_KEY_PLACEHOLDER"))
    End Sub

    <Fact>
    Public Sub TamperProofStringDecodeRefusesATamperedString()
        Dim tampered = Enc(AdminPassword & "x") & "-" & WebConfigPassword().Split("-"c)(1)
        Assert.Equal("invalid TamperProofString", New LorveRix.GFSBLL().TamperProofStringDecode(tampered, "TAMPER_PROOF_KEY_PLACEHOLDER"))
    End Sub

    Private Function WebConfigPassword() As String
        Return XDocument.Load(Path.Combine(SourceDir, "Web.config")).Descendants("add").First(Function(a) a.@key = "password").@value
    End Function
End Class

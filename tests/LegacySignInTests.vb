''' <summary>
''' Sign-in through the site's own Saml classes (SAMLLegacyCode 1, SAMLCertType SHA256), the account
''' found by its e-mail address.
''' </summary>
Public Class LegacySignInTests
    Public Sub New()
        Setup(1, "EmailAddress")
    End Sub

    <Fact>
    Public Sub SignsInByEmailAddress()
        AssertSignedIn(Post("ann@example.test"))
    End Sub

    <Fact>
    Public Sub RefusesAnotherKeyAndAnotherSignatureMethod()
        For Each response In {Post("ann@example.test", RSA.Create(2048)), Post("ann@example.test", signatureMethod:=SignedXml.XmlDsigRSASHA1Url)}
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Assert.DoesNotContain(".MONOAUTH=", response.Headers.ToString())
        Next
        Assert.Equal(0L, Execute("SELECT COUNT(*) FROM Auditing"))
    End Sub
End Class

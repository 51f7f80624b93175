' The tests share the site's one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes what a test needs into the site's database, and posts SAML responses to the started site as
''' the identity provider does, signed with a key made here.
''' </summary>
Public Module Site
    Const Issuer = "https://idp.example.test/"
    Const Audience = "https://mobile.example.test/"
    ReadOnly IdentityProviderKey As RSA = RSA.Create(2048)
    ReadOnly Certificate As String = New CertificateRequest("CN=idp", IdentityProviderKey, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1).CreateSelfSigned(Date.Now.AddDays(-1), Date.Now.AddDays(1)).ExportCertificatePem()
    ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False})

    ''' <summary>
    ''' Empties every table, then writes the settings and the account u1 (ann@example.test), whose own
    ''' home page is the password search.
    ''' </summary>
    Public Sub Setup(legacyCode As Integer, nameID As String)
        Execute("DELETE FROM UserAccounts; DELETE FROM UserAccountPolicies; DELETE FROM UserAccountPoliciesACL; DELETE FROM SecurityGroupsMembership; DELETE FROM SystemSettings; DELETE FROM Auditing; DELETE FROM FailedLoginAlerts;
            INSERT INTO UserAccounts (UserID, FirstName, Surname, EmailAddress, MobileHomePage, MobileMaxRecords) VALUES ('u1', 'Ann', 'Lee', 'ann@example.test', 'S', 20);
            INSERT INTO SystemSettings VALUES (@p0, @p1, 'SHA256', @p2, @p3, 'https://idp.example.test/sso', @p4)", legacyCode, Certificate, Audience, Issuer, nameID)
    End Sub

    Public Function Execute(sql As String, ParamArray values() As Object) As Object
        Using connection As New SqliteConnection("Data Source=../../../../src/App_Data/Security.db"), command As New SqliteCommand(sql, connection)
            connection.Open()
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A sign-in of u1: the redirect to its home page, the forms cookie (Mono names it .MONOAUTH) and the
    ''' success audit row.
    ''' </summary>
    Public Sub AssertSignedIn(response As HttpResponseMessage)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.Equal("/Passwords/search", response.Headers.Location.OriginalString)
        Assert.Contains(".MONOAUTH=", response.Headers.ToString())
        Assert.Equal(1L, Execute("SELECT COUNT(*) FROM Auditing WHERE Activity = 'Login Attempt Succeeded'"))
    End Sub

    Public Function Post(nameID As String, Optional key As RSA = Nothing, Optional signatureMethod As String = SignedXml.XmlDsigRSASHA256Url) As HttpResponseMessage
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml($"<samlp:Response xmlns:samlp=""urn:oasis:names:tc:SAML:2.0:protocol"" xmlns:saml=""urn:oasis:names:tc:SAML:2.0:assertion"" ID=""r1"" Version=""2.0"">
            <saml:Issuer>{Issuer}</saml:Issuer><samlp:Status><samlp:StatusCode Value=""urn:oasis:names:tc:SAML:2.0:status:Success""/></samlp:Status>
            <saml:Assertion ID=""a1"" Version=""2.0""><saml:Issuer>{Issuer}</saml:Issuer><saml:Subject><saml:NameID>{nameID}</saml:NameID></saml:Subject>
            <saml:Conditions NotBefore=""{Date.UtcNow.AddMinutes(-5):s}Z"" NotOnOrAfter=""{Date.UtcNow.AddMinutes(5):s}Z""><saml:AudienceRestriction><saml:Audience>{Audience}</saml:Audience></saml:AudienceRestriction></saml:Conditions>
            </saml:Assertion></samlp:Response>")
        Dim signer As New SignedXml(doc) With {.SigningKey = If(key, IdentityProviderKey)}
        signer.SignedInfo.SignatureMethod = signatureMethod
        Dim reference As New Reference("#r1")
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        reference.AddTransform(New XmlDsigExcC14NTransform())
        signer.AddReference(reference)
        signer.ComputeSignature()
        doc.DocumentElement.AppendChild(signer.GetXml())
        Dim form As New Dictionary(Of String, String) From {{"SAMLResponse", Convert.ToBase64String(Encoding.UTF8.GetBytes(doc.OuterXml))}, {"RelayState", ""}}
        Return Client.PostAsync("http://127.0.0.1:8080/default.aspx", New FormUrlEncodedContent(form)).Result
    End Function
End Module

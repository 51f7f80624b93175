Namespace PasswordstateMobile.Passwordstate.Saml
    Public Class AccountSettings
        Public certificate As String
        Public idp_sso_target_url As String
    End Class

    ''' <summary>
    ''' A SAML response as the identity provider posts it, checked against the account's certificate.
    ''' </summary>
    Public Class Response
        Private ReadOnly accountSettings As AccountSettings
        Private xmlDoc As XmlDocument

        Public Sub New(ByVal accountSettings As AccountSettings)
            Me.accountSettings = accountSettings
        End Sub

        ''' <summary>
        ''' A request without a response leaves the document empty, and IsValid then refuses it.
        ''' </summary>
        Public Sub LoadXmlFromBase64(ByVal response As String)
            xmlDoc = New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
            If response <> "" Then xmlDoc.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(response)))
        End Sub

        ''' <summary>
        ''' True when the document's signature uses rsa- with the certType hash ("SHA1", "SHA256") and
        ''' the certificate (PEM or bare base64) verifies it.
        ''' </summary>
        Public Function IsValid(ByVal certType As String) As Boolean
            Dim signatures = xmlDoc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
            If signatures.Count = 0 Then Return False
            Dim verifier As New SignedXml(xmlDoc)
            verifier.LoadXml(signatures(0))
            Dim certificate = accountSettings.certificate.Replace("-----BEGIN CERTIFICATE-----", "").Replace("-----END CERTIFICATE-----", "")
            Return verifier.SignatureMethod.EndsWith("#rsa-" & LCase(certType)) AndAlso verifier.CheckSignature(New X509Certificate2(Convert.FromBase64String(certificate)), True)
        End Function

        Public Function GetNameID() As String
            Return xmlDoc.GetElementsByTagName("NameID", "urn:oasis:names:tc:SAML:2.0:assertion")(0).InnerText
        End Function
    End Class
End Namespace

' Stand-in for ComponentSpace's SAML library, which no package registry here serves: only the
' members that default.aspx.vb calls, written from those calls.
Namespace ComponentSpace.SAML2.Configuration
    Public Class SAMLConfiguration
        Public Property LocalServiceProviderConfiguration As LocalServiceProviderConfiguration
        Public ReadOnly PartnerIdentityProviders As New List(Of PartnerIdentityProviderConfiguration)

        Public Sub AddPartnerIdentityProvider(partner As PartnerIdentityProviderConfiguration)
            PartnerIdentityProviders.Add(partner)
        End Sub
    End Class

    Public Class LocalServiceProviderConfiguration
        Public Property Name As String
    End Class

    Public Class PartnerIdentityProviderConfiguration
        Public Property Name As String
        Public Property DisableAudienceRestrictionCheck As Boolean
        Public Property SingleSignOnServiceUrl As String
        Public Property PartnerCertificates As List(Of CertificateConfiguration)
        Public Property OverridePendingAuthnRequest As Boolean
    End Class

    Public Class CertificateConfiguration
        ''' <summary>The certificate in base64.</summary>
        Public Property [String] As String
    End Class
End Namespace

Namespace ComponentSpace.SAML2
    Public Class SAMLController
        Public Shared Property Configuration As Configuration.SAMLConfiguration
    End Class

    Public Class SAMLServiceProvider
        ''' <summary>
        ''' Checks the posted SAMLResponse against SAMLController.Configuration and fills the output
        ''' arguments from it; throws when a check fails.
        ''' </summary>
        Public Shared Sub ReceiveSSO(request As HttpRequest, ByRef isInResponseTo As Boolean, ByRef partnerName As String, ByRef relayState As String, ByRef userName As String, ByRef sessionIndexes As IDictionary(Of String, String), ByRef notOnOrAfter As String)
            Dim doc As New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
            doc.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(request.Form("SAMLResponse"))))
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("p", "urn:oasis:names:tc:SAML:2.0:protocol")
            ns.AddNamespace("a", "urn:oasis:names:tc:SAML:2.0:assertion")
            ns.AddNamespace("d", SignedXml.XmlDsigNamespaceUrl)
            Dim response = doc.DocumentElement
            Dim assertion = response.SelectSingleNode("a:Assertion", ns)

            If response.SelectSingleNode("p:Status/p:StatusCode/@Value", ns)?.Value <> "urn:oasis:names:tc:SAML:2.0:status:Success" Then Throw New Exception("The SAML response does not report success.")
            Dim issuer = response.SelectSingleNode("a:Issuer", ns)?.InnerText
            Dim partner = SAMLController.Configuration.PartnerIdentityProviders.Find(Function(p) p.Name = issuer)
            If partner Is Nothing Then Throw New Exception("No partner identity provider is named '" & issuer & "'.")

            Dim signature = If(response.SelectSingleNode("d:Signature", ns), assertion.SelectSingleNode("d:Signature", ns))
            If signature Is Nothing Then Throw New Exception("The SAML response is not signed.")
            Dim verifier As New SignedXml(doc)
            verifier.LoadXml(signature)
            Dim certificate As New X509Certificate2(Convert.FromBase64String(partner.PartnerCertificates(0).String))
            If verifier.SignedInfo.References(0).Uri <> "#" & signature.ParentNode.Attributes("ID")?.Value OrElse Not verifier.CheckSignature(certificate, True) Then Throw New Exception("The SAML response's signature is not valid.")

            Dim audiences = assertion.SelectNodes("a:Conditions/a:AudienceRestriction/a:Audience", ns).Cast(Of XmlNode)
            If Not partner.DisableAudienceRestrictionCheck AndAlso Not audiences.Any(Function(a) a.InnerText = SAMLController.Configuration.LocalServiceProviderConfiguration.Name) Then Throw New Exception("The SAML assertion is not meant for this service provider.")

            Dim conditions = assertion.SelectSingleNode("a:Conditions", ns)
            Dim notBefore = conditions?.Attributes("NotBefore")?.Value
            notOnOrAfter = conditions?.Attributes("NotOnOrAfter")?.Value
            If (notBefore IsNot Nothing AndAlso Date.UtcNow < XmlConvert.ToDateTime(notBefore, XmlDateTimeSerializationMode.Utc)) OrElse (notOnOrAfter IsNot Nothing AndAlso Date.UtcNow >= XmlConvert.ToDateTime(notOnOrAfter, XmlDateTimeSerializationMode.Utc)) Then Throw New Exception("The SAML assertion is not valid at this time.")

            ' OverridePendingAuthnRequest is never read, and isInResponseTo only reports that the
            ' attribute is present. The InResponseTo value is not compared with any pending
            ' request, whereas the library checks it against the request it sent.
            isInResponseTo = response.Attributes("InResponseTo") IsNot Nothing
            partnerName = issuer
            relayState = request.Form("RelayState")
            userName = assertion.SelectSingleNode("a:Subject/a:NameID", ns).InnerText
            sessionIndexes = New Dictionary(Of String, String)
            For Each index As XmlAttribute In assertion.SelectNodes("a:AuthnStatement/@SessionIndex", ns)
                sessionIndexes(issuer) = index.Value
            Next
        End Sub
    End Class
End Namespace

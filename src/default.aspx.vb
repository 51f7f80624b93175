' Signs a mobile user in from a SAML response posted to this page. On the first request, Page_Load
' chooses between two paths based on a system setting. ProcessSAMLAuthentication builds a
' ComponentSpace configuration and validates the response through it.
' ProcessLegacySAMLAuthentication validates it with the Saml.Response class instead. Either path
' then looks up the account by the configured NameID column, stores profile values in Session,
' applies policy overrides through QueryUserAccountPolicySettings, issues a forms cookie and
' redirects. An unmatched NameID is audited and alerted instead.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Xml
Imports System.Web.Security
Imports PasswordstateMobile.Passwordstate

Namespace ASP
Public Class logins_saml_default_aspx
    Inherits PasswordstateMobile._default
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Only the initial request is handled, because that is the one that carries the posted
        ' SAMLResponse form field. Postbacks do nothing here.
        If Page.IsPostBack = False Then

            ' The setting is compared as a string. Any value other than exactly "False", including
            ' "false", selects the legacy path.
            If PasswordstateMobile.SystemSettings.SAMLLegacyCode = "False" Then
            
                ProcessSAMLAuthentication
            
            Else
                
                ProcessLegacySAMLAuthentication()            
            End If

        End If

    End Sub


    Public Sub ProcessSAMLAuthentication()

        Dim _Certificate As String = PasswordstateMobile.SystemSettings.SAMLCertificate
        ' Strips every dash and the PEM marker words, leaving the base64 body with any line
        ' breaks. For example, "-----BEGIN CERTIFICATE-----XYZ-----END CERTIFICATE-----" becomes
        ' "XYZ". The stripped form is written back to the setting, so later readers of
        ' SAMLCertificate see it too.
        _Certificate = _Certificate.Replace("-", "").Replace("BEGIN CERTIFICATE", "").Replace("END CERTIFICATE", "")
        PasswordstateMobile.SystemSettings.SAMLCertificate = _Certificate

        ' An empty SAMLAudienceRestriction turns the audience check off. Any non-empty value both
        ' enables the check and becomes the local service provider name below.
        Dim _disableAudienceRestrictionCheck As Boolean = True
        If PasswordstateMobile.SystemSettings.SAMLAudienceRestriction <> "" Then
            _disableAudienceRestrictionCheck = False
        End If

        Dim isInResponseTo As Boolean = False
        Dim relayState As String = Nothing
        
        Dim userName As String = Nothing

        Dim sessionIndexes As IDictionary(Of String, String) = Nothing
        Dim notOnOrAfter As String = Nothing

        Dim _SAMLConfiguration as New ComponentSpace.SAML2.Configuration.SAMLConfiguration With { 
                .LocalServiceProviderConfiguration = New ComponentSpace.SAML2.Configuration.LocalServiceProviderConfiguration With {
                    .Name = PasswordstateMobile.SystemSettings.SAMLAudienceRestriction
                } 
            } 

        ' The partner identity provider is registered under its issuer URL. ReceiveSSO is later
        ' given that same URL as the partner name, so the two values must match for the lookup to
        ' find this configuration.
        _SAMLConfiguration.AddPartnerIdentityProvider(New ComponentSpace.SAML2.Configuration.PartnerIdentityProviderConfiguration With {
              .Name = PasswordstateMobile.SystemSettings.SAMLIDPIssuerURL,
              .DisableAudienceRestrictionCheck = _disableAudienceRestrictionCheck,
              .SingleSignOnServiceUrl = PasswordstateMobile.SystemSettings.SAMLIDPTargetURL,
              .PartnerCertificates = New List(Of ComponentSpace.SAML2.Configuration.CertificateConfiguration) From {
                    New ComponentSpace.SAML2.Configuration.CertificateConfiguration With {
                        .[String] = PasswordstateMobile.SystemSettings.SAMLCertificate
                    }                  
                },
              .OverridePendingAuthnRequest = True
            }
        )
        
        ' SAMLController.Configuration is static. Each request replaces it with a configuration
        ' built from the current system settings.
        ComponentSpace.SAML2.SAMLController.Configuration = _SAMLConfiguration
        

        ' Validates the posted response against the configuration above. It fills isInResponseTo,
        ' relayState, userName, sessionIndexes and notOnOrAfter through their ByRef arguments.
        ' Only userName is used afterwards.
        ComponentSpace.SAML2.SAMLServiceProvider.ReceiveSSO(Request, isInResponseTo, PasswordstateMobile.SystemSettings.SAMLIDPIssuerURL, relayState, userName, sessionIndexes, notOnOrAfter)

        
        ' Decodes the raw SAMLResponse form field from base64 and UTF-8, then loads it into the
        ' shared xmlDoc field.
        LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(Request.Form("SAMLResponse"))))
            
        ' The NameID from the assertion becomes the lookup key for the account query and the name
        ' on the forms authentication cookie.
        Session("SAMLNameID") = userName
    

        Using sqlConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            sqlConnection.Open()

            Dim SqlString As String
            SqlString = ""

            Dim sqlCommand As New SqlCommand(SqlString, sqlConnection)
                                    
            ' SAMLNameID picks which UserAccounts column the NameID is matched against. For
            ' example, with "EmailAddress" and a NameID of "a@b", the query becomes WHERE
            ' EmailAddress = @EmailAddress with "a@b" bound. The setting must be one of these
            ' three values, or the command text stays empty.
            If PasswordstateMobile.SystemSettings.SAMLNameID = "UserID" Then
                SqlString = "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo FROM [UserAccounts] WHERE UserID = @UserID"
            End If

            If PasswordstateMobile.SystemSettings.SAMLNameID = "EmailAddress" Then
                SqlString = "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo FROM [UserAccounts] WHERE EmailAddress = @EmailAddress"
            End If

            If PasswordstateMobile.SystemSettings.SAMLNameID = "UserPrincipalName" Then
                SqlString = "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo FROM [UserAccounts] WHERE UserPrincipalName = @UserPrincipalName"
            End If

            ' The command is rebuilt here because its text is only known after the checks above.
            ' The parameter name added below must match the placeholder chosen there.
            sqlCommand = New SqlCommand(SqlString, sqlConnection)

            If PasswordstateMobile.SystemSettings.SAMLNameID = "UserID" Then
                sqlCommand.Parameters.AddWithValue("@UserID", Session("SAMLNameID"))
            End If

            If PasswordstateMobile.SystemSettings.SAMLNameID = "EmailAddress" Then
                sqlCommand.Parameters.AddWithValue("@EmailAddress", Session("SAMLNameID"))
            End If

            If PasswordstateMobile.SystemSettings.SAMLNameID = "UserPrincipalName" Then
                sqlCommand.Parameters.AddWithValue("@UserPrincipalName", Session("SAMLNameID"))
            End If

                
            Dim sqlDataReader_User As SqlDataReader = sqlCommand.ExecuteReader()
                                           
            ' Response.Redirect(url) ends the request, so the first matching row completes the
            ' sign-in and no later row is reached.
            If sqlDataReader_User.HasRows Then

                While sqlDataReader_User.Read()

                    ' These values are stored before the policy query runs.
                    ' QueryUserAccountPolicySettings may then overwrite MobileHomePage and
                    ' MobileMaxRecords, so the order of these steps decides which value wins.
                    Session("UserID") = sqlDataReader_User("UserID").ToString()
                    Session("FirstName") = sqlDataReader_User("FirstName").ToString()
                    Session("Surname") = sqlDataReader_User("Surname").ToString()
                    Session("MobileHomePage") = sqlDataReader_User("MobileHomePage").ToString()
                    Session("MobileMaxRecords") = sqlDataReader_User("MobileMaxRecords").ToString()
                    Session("UserCultureInfo") = sqlDataReader_User("CultureInfo").ToString()
                      
                    ' We'll get some settings here so we can access them later without a query
                    PasswordstateMobile.Common.QuerySystemSettings()

                    ' Retriving any policies applied to this UserID
                    QueryUserAccountPolicySettings(Session("UserID"))

                    ' Issues a non-persistent cookie (False). It is named with the SAML NameID,
                    ' not with the database UserID.
                    FormsAuthentication.SetAuthCookie(Session("SAMLNameID"), False)

                    PasswordstateMobile.Common.AddAuditing("Login Attempt Succeeded", "Successful 'Mobile' login for UserID '" & Session("UserID") & "' from the IP Address '" & PasswordstateMobile.Common.GetIPAddress & "'.", 0, 0, 1)

                    ' "L" sends the user to the Home page. Any other value, including an empty
                    ' one, goes to password search.
                    If Session("MobileHomePage") = "L" Then
                        Response.Redirect("~/Home")
                    Else
                        Response.Redirect("~/Passwords/search")
                    End If

                End While

            Else

                ' Without a match, the session is marked "Unknown". The audit entry and the alert
                ' therefore carry "Unknown" rather than the NameID that was sent. No redirect
                ' happens, so the page itself renders.
                Session("UserID") = "Unknown"
                Session("FirstName") = "Unknown"
                Session("Surname") = "Unknown"
                PasswordstateMobile.Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & PasswordstateMobile.Common.GetIPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, 1)
                PasswordstateMobile.Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")

            End If

            ' This is reached only on the no-match path, since a successful match redirects first.
            ' The Using block closes the connection in both cases.
            sqlDataReader_User.Dispose()

        End Using        
        
        
    End Sub

    ''' <summary>
    ''' The field is Shared, so it holds the most recently loaded response document for every
    ''' instance of this page class, not just the current request.
    ''' </summary>
    Public Shared xmlDoc as XmlDocument

    ''' <summary>
    ''' Builds a fresh XmlDocument for each call before storing it. PreserveWhitespace keeps the
    ''' document exactly as received, which signed XML depends on. Setting XmlResolver to Nothing
    ''' stops external resources and entities from being fetched while loading.
    ''' </summary>
    Public Sub LoadXml(xml as String)
        Dim doc As New XmlDocument
        doc.PreserveWhitespace = True
        doc.XmlResolver = Nothing
        xmlDoc = doc
        xmlDoc.LoadXml(xml)
    End Sub

    ''' <summary>
    ''' Validates through the Saml.Response class using the raw certificate setting and the
    ''' certificate type. When IsValid is false, nothing is stored, audited or redirected, and the
    ''' page simply renders.
    ''' </summary>
    Public Sub ProcessLegacySAMLAuthentication()
        
        Dim account_settings As New PasswordstateMobile.Passwordstate.Saml.AccountSettings
        account_settings.certificate = PasswordstateMobile.SystemSettings.SAMLCertificate
        account_settings.idp_sso_target_url = PasswordstateMobile.SystemSettings.SAMLIDPTargetURL
                    
        Dim SAML_Response as New PasswordstateMobile.Passwordstate.Saml.Response(account_settings)
        ' The response is read straight from the posted SAMLResponse form field as base64.
        SAML_Response.LoadXmlFromBase64(Request.Form("SAMLResponse"))
            
        If SAML_Response.IsValid(PasswordstateMobile.SystemSettings.SAMLCertType) Then
            
            
            ' From here on, the lookup, session setup, policy overrides, cookie and redirect
            ' follow the same steps as ProcessSAMLAuthentication. A change to one path usually
            ' needs the same change in the other.
            Session("SAMLNameID") = SAML_Response.GetNameID()

            Using sqlConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                sqlConnection.Open()

                Dim SqlString As String
                SqlString = ""

                Dim sqlCommand As New SqlCommand(SqlString, sqlConnection)
                                    
                If PasswordstateMobile.SystemSettings.SAMLNameID = "UserID" Then
                    SqlString = "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo FROM [UserAccounts] WHERE UserID = @UserID"
                End If

                If PasswordstateMobile.SystemSettings.SAMLNameID = "EmailAddress" Then
                    SqlString = "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo FROM [UserAccounts] WHERE EmailAddress = @EmailAddress"
                End If

                If PasswordstateMobile.SystemSettings.SAMLNameID = "UserPrincipalName" Then
                    SqlString = "SELECT UserID, Password, FirstName, Surname, MobileHomePage, MobileMaxRecords, MobileAccessPin, CultureInfo FROM [UserAccounts] WHERE UserPrincipalName = @UserPrincipalName"
                End If

                sqlCommand = New SqlCommand(SqlString, sqlConnection)

                If PasswordstateMobile.SystemSettings.SAMLNameID = "UserID" Then
                    sqlCommand.Parameters.AddWithValue("@UserID", Session("SAMLNameID"))
                End If

                If PasswordstateMobile.SystemSettings.SAMLNameID = "EmailAddress" Then
                    sqlCommand.Parameters.AddWithValue("@EmailAddress", Session("SAMLNameID"))
                End If

                If PasswordstateMobile.SystemSettings.SAMLNameID = "UserPrincipalName" Then
                    sqlCommand.Parameters.AddWithValue("@UserPrincipalName", Session("SAMLNameID"))
                End If

                
                Dim sqlDataReader_User As SqlDataReader = sqlCommand.ExecuteReader()
                                           
                ' As on the other path, the redirect inside the loop ends the request after the
                ' first matching row.
                If sqlDataReader_User.HasRows Then

                    While sqlDataReader_User.Read()

                        Session("UserID") = sqlDataReader_User("UserID").ToString()
                        Session("FirstName") = sqlDataReader_User("FirstName").ToString()
                        Session("Surname") = sqlDataReader_User("Surname").ToString()
                        Session("MobileHomePage") = sqlDataReader_User("MobileHomePage").ToString()
                        Session("MobileMaxRecords") = sqlDataReader_User("MobileMaxRecords").ToString()
                        Session("UserCultureInfo") = sqlDataReader_User("CultureInfo").ToString()
                      
                        ' We'll get some settings here so we can access them later without a query
                        PasswordstateMobile.Common.QuerySystemSettings()

                        ' Retriving any policies applied to this UserID
                        QueryUserAccountPolicySettings(Session("UserID"))

                        FormsAuthentication.SetAuthCookie(Session("SAMLNameID"), False)

                        PasswordstateMobile.Common.AddAuditing("Login Attempt Succeeded", "Successful 'Mobile' login for UserID '" & Session("UserID") & "' from the IP Address '" & PasswordstateMobile.Common.GetIPAddress & "'.", 0, 0, 1)

                        If Session("MobileHomePage") = "L" Then
                            Response.Redirect("~/Home")
                        Else
                            Response.Redirect("~/Passwords/search")
                        End If

                    End While

                Else

                    ' An unmatched NameID gets the same "Unknown" session values, audit entry and
                    ' alert as the non-legacy path.
                    Session("UserID") = "Unknown"
                    Session("FirstName") = "Unknown"
                    Session("Surname") = "Unknown"
                    PasswordstateMobile.Common.AddAuditing("Login Attempt Failed", "Failed 'Mobile' login attempt for UserID '" & Session("UserID") & "' from the IP Address '" & PasswordstateMobile.Common.GetIPAddress & "'. This UserID is not currently recorded in the database.", 0, 0, 1)
                    PasswordstateMobile.Common.SendFailedLoginAttemptAlert(Session("UserID"), "Mobile Client")

                End If

                sqlDataReader_User.Dispose()

            End Using
        End If
        
    End Sub

    ''' <summary>
    ''' Gathers every enabled policy that applies to UserID and lets it override the session's
    ''' MobileHomePage and MobileMaxRecords. The query has three UNION ALL branches: policies
    ''' granted to the user directly, policies granted through a security group the user belongs to,
    ''' and policies granted to everyone. One policy can therefore appear more than once.
    ''' </summary>
    Public Sub QueryUserAccountPolicySettings(ByVal UserID As String)

        Dim SqlString As String = ""
    
        ' Opens an OleDb connection by prefixing the SQL Server connection string with the
        ' SQLNCLI11 provider. That is why this query uses positional "?" markers rather than named
        ' parameters.
        Using sqlConnection As New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection.Open()

            ' UserAccountPolicies.* brings in the MobileHomePage and MobileMaxRecords columns read
            ' below.
            SqlString = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.* "
            SqlString = SqlString & "FROM [UserAccountPolicies] "
            SqlString = SqlString & "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
            ' The INNER JOIN keeps only ACL rows whose UserID names an existing account. The WHERE
            ' clause then narrows these to the requested user.
            SqlString = SqlString & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = UserAccountPoliciesACL.UserID "
            SqlString = SqlString & "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccounts.UserID = ?) "
            SqlString = SqlString & "UNION ALL "
            SqlString = SqlString & "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.* "
            SqlString = SqlString & "FROM [UserAccountPolicies] "
            SqlString = SqlString & "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
            ' Policies granted to a security group reach the user through
            ' SecurityGroupsMembership. The ACL row's SecurityGroupID is joined to the membership
            ' rows for that group.
            SqlString = SqlString & "LEFT OUTER JOIN SecurityGroupsMembership ON SecurityGroupsMembership.SecurityGroupID = UserAccountPoliciesACL.SecurityGroupID "
            SqlString = SqlString & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
            SqlString = SqlString & "WHERE (UserAccountPolicies.Enabled = 1) AND (SecurityGroupsMembership.UserID = ?) "
            SqlString = SqlString & "UNION ALL "
            SqlString = SqlString & "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccountPolicies.* "
            SqlString = SqlString & "FROM [UserAccounts], [UserAccountPolicies] "
            SqlString = SqlString & "INNER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
            ' A UserID of '0' with SecurityGroupID 0 marks a policy for everyone. The cross join with
            ' UserAccounts is kept to this account's row by the third parameter.
            SqlString = SqlString & "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccountPoliciesACL.UserID = '0') AND (UserAccountPoliciesACL.SecurityGroupID = 0) AND (UserAccounts.UserID = ?) "
            ' Every row carries the same UserID, so this ordering does not decide which branch's
            ' rows come last.
            SqlString = SqlString & "ORDER BY UserAccounts.UserID"

            Dim sqlCommand_Policies As New OleDbCommand(SqlString, sqlConnection)

            sqlCommand_Policies.Parameters.AddWithValue("@UserID", UserID)
            ' OleDb binds parameters by position to each "?" marker, not by name. These three values
            ' fill the three branches, in that order.
            sqlCommand_Policies.Parameters.AddWithValue("@UserID", UserID)
            sqlCommand_Policies.Parameters.AddWithValue("@UserID", UserID)

            Dim sqlDataReader_Policies As OleDbDataReader = sqlCommand_Policies.ExecuteReader()

            If sqlDataReader_Policies.HasRows Then

                While sqlDataReader_Policies.Read()

                    ' A NULL column reads as DBNull, whose ToString() is "". Such rows leave the
                    ' session value alone. Each later non-empty value overwrites the one before
                    ' it, so the last non-empty row read wins. For example, if rows arrive with
                    ' MobileHomePage "L", NULL and "S", the session ends with "S".
                    If sqlDataReader_Policies("MobileHomePage").ToString() <> "" Then
                        Session("MobileHomePage") = sqlDataReader_Policies("MobileHomePage").ToString()
                    End If

                    If sqlDataReader_Policies("MobileMaxRecords").ToString() <> "" Then
                        Session("MobileMaxRecords") = sqlDataReader_Policies("MobileMaxRecords").ToString()
                    End If

                End While

            End If

            ' Only the reader and the command are disposed here. The Using block closes the
            ' connection.
            sqlDataReader_Policies.Dispose()
            sqlCommand_Policies.Dispose()
        End Using

    End Sub

End Class
End Namespace

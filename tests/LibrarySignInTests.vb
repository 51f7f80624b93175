''' <summary>
''' Sign-in through the SAML library (SAMLLegacyCode 0), the account found by its UserID.
''' </summary>
Public Class LibrarySignInTests
    Public Sub New()
        Setup(0, "UserID")
    End Sub

    <Fact>
    Public Sub SignsInByUserID()
        AssertSignedIn(Post("u1"))
    End Sub

    ''' <summary>
    ''' An enabled policy's home page "L" replaces the account's own, whether the policy is given to the
    ''' account, to its security group 7, or to everyone; a disabled one does not.
    ''' </summary>
    <Theory>
    <InlineData("u1", 0, 1, "/Home")>
    <InlineData("0", 7, 1, "/Home")>
    <InlineData("0", 0, 1, "/Home")>
    <InlineData("u1", 0, 0, "/Passwords/search")>
    Public Sub AppliesPolicies(aclUserID As String, securityGroupID As Integer, enabled As Integer, location As String)
        Execute("INSERT INTO UserAccountPolicies VALUES (1, @p0, 'L', NULL); INSERT INTO UserAccountPoliciesACL VALUES (1, @p1, @p2); INSERT INTO SecurityGroupsMembership VALUES (7, 'u1')", enabled, aclUserID, securityGroupID)
        Assert.Equal(location, Post("u1").Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub AuditsAndAlertsUnknownNameID()
        Dim response = Post("nobody")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.DoesNotContain(".MONOAUTH=", response.Headers.ToString())
        Assert.Contains("UserID 'Unknown'", CStr(Execute("SELECT Description FROM Auditing WHERE Activity = 'Login Attempt Failed'")))
        Assert.Equal("Unknown Mobile Client", CStr(Execute("SELECT UserID || ' ' || Client FROM FailedLoginAlerts")))
    End Sub
End Class

CREATE TABLE [UserAccounts] (UserID NVARCHAR(50), Password NVARCHAR(255), FirstName NVARCHAR(50), Surname NVARCHAR(50), EmailAddress NVARCHAR(255), UserPrincipalName NVARCHAR(255), MobileHomePage NVARCHAR(1), MobileMaxRecords INT, MobileAccessPin NVARCHAR(50), CultureInfo NVARCHAR(20));
CREATE TABLE [UserAccountPolicies] (UserAccountPolicyID INT, Enabled BIT, MobileHomePage NVARCHAR(1), MobileMaxRecords INT);
CREATE TABLE [UserAccountPoliciesACL] (UserAccountPolicyID INT, UserID NVARCHAR(50), SecurityGroupID INT);
CREATE TABLE [SecurityGroupsMembership] (SecurityGroupID INT, UserID NVARCHAR(50));
CREATE TABLE [SystemSettings] (SAMLLegacyCode BIT, SAMLCertificate NVARCHAR(4000), SAMLCertType NVARCHAR(10), SAMLAudienceRestriction NVARCHAR(255), SAMLIDPIssuerURL NVARCHAR(255), SAMLIDPTargetURL NVARCHAR(255), SAMLNameID NVARCHAR(50));
CREATE TABLE [Auditing] (Activity NVARCHAR(100), Description NVARCHAR(4000), PasswordListID INT, PasswordID INT, Mobile INT, AuditDateTime DATETIME DEFAULT CURRENT_TIMESTAMP);
CREATE TABLE [FailedLoginAlerts] (UserID NVARCHAR(50), Client NVARCHAR(50), IPAddress NVARCHAR(50), AlertDateTime DATETIME DEFAULT CURRENT_TIMESTAMP);

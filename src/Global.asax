<%@ Application Language="VB" %>
<script runat="server">
    ' A new sign-in sees the system settings as they stand in the database.
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        PasswordstateMobile.Common.QuerySystemSettings()
    End Sub
</script>

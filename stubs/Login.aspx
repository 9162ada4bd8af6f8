<%@ Page Language="VB" %>
<%-- Stand-in for the hospital's sign-in service: takes a user code (no password), keeps it in Session("UserCode")
     and goes on to the bill review page. Logout=1 ends the session. The build copies it into the site as ~/Login.aspx. --%>
<script runat="server">
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsPostBack AndAlso Request.QueryString("Logout") = "1" Then Session.Abandon()
    End Sub

    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
        If txtUserCode.Text.Trim() = "" Then
            lblMessage.Text = "Enter your user code."
            Return
        End If
        Session("UserCode") = txtUserCode.Text.Trim()
        Dim target As String = "~/Insurance/DiagnoLinker.aspx"
        If Request.QueryString("Page") <> "" Then target += "?Page=" + HttpUtility.UrlEncode(Request.QueryString("Page"))
        Response.Redirect(target)
    End Sub
</script>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Sign in</title>
</head>
<body>
    <form id="form1" runat="server">
        <h3>Sign in</h3>
        User code: <asp:TextBox ID="txtUserCode" runat="server" />
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" OnClick="btnSignIn_Click" />
        <p><asp:Label ID="lblMessage" runat="server" ForeColor="Red" /></p>
    </form>
</body>
</html>

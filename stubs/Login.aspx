<%@ Page Language="VB" %>
<%-- Stand-in for the larger application's sign-in page, which is not in this project. It signs in
     whoever fills the form, with no password, into this application's session and goes back to the
     return address. --%>
<script runat="server">
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Request.HttpMethod = "POST" Then
            Session("HoCode") = Request.Form("HoCode")
            Session("UserCode") = Request.Form("UserCode")
            Session("UserName") = Request.Form("UserName")
            Response.Redirect(Request.QueryString("ReturnUrl"))
        End If
    End Sub
</script>
<html>
<body>
    <form method="post">
        Hospital code <input name="HoCode" /> User code <input name="UserCode" /> User name <input name="UserName" />
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>

Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography

''' <summary>
''' Covers the portal path, where a signed, expiring link replaces sign-in, and the redirect to
''' sign-in and back for a request that has no session.
''' </summary>
Public Class PortalAndSessionTests

    ' The portal's Session value: the hex HMAC-SHA256 of slno|IpNo|HoCode|Expiry under the page's key.
    Private Shared Function PortalQuery(ByVal strBill As String, ByVal strHoCode As String, Optional ByVal intValidSeconds As Integer = 300) As String
        ' A negative intValidSeconds gives an Expiry already in the past; for example, −60 makes
        ' the link expire a minute before it is sent.
        Dim strExpiry As String = (DateTimeOffset.UtcNow.ToUnixTimeSeconds() + intValidSeconds).ToString()
        ' The signed text must be built exactly as the page builds it. Here the bill number serves
        ' as both slno and IpNo.
        Dim bytHash As Byte() = New HMACSHA256(Text.Encoding.UTF8.GetBytes("YOUR_HMAC_KEY")).ComputeHash(Text.Encoding.UTF8.GetBytes(strBill & "|" & strBill & "|" & strHoCode & "|" & strExpiry))
        ' Session is placed last in the query, so text appended to the query lands in the Session
        ' value.
        Return "API=Y&HoCode=" & strHoCode & "&slno=" & strBill & "&IpNo=" & strBill & "&Expiry=" & strExpiry & "&mode=S&Session=" &
            String.Concat(bytHash.Select(Function(bytValue) bytValue.ToString("x2")))
    End Function

    <Fact>
    Public Sub PrintsForThePortalAsTheHospitalsPortalUser()
        Dim strBill As String = NewBill()
        ' Resets PU's menu rights so that the original-print right granted next is the only one in
        ' force, whatever earlier tests left behind.
        Exec("DELETE FROM user_menu WHERE um_uscode = 'PU'")
        Exec("INSERT INTO user_menu VALUES ('H1','PU','IP','ALLOW_ORIGINAL_DISCHARGE_PRINT')")
        ' The client has no sign-in cookie; the user comes from H1's portal_settings row, which
        ' names PU.
        Assert.Contains("Patient No: " & strBill, PdfText(Fetch(NewClient(), PortalQuery(strBill, "H1"))))
        ' The portal user holds the right to print the original, so a later print is no duplicate.
        Assert.DoesNotContain("Duplicate Bill", PdfText(Fetch(NewClient(), PortalQuery(strBill, "H1"))))
    End Sub

    <Fact>
    Public Sub RefusesAWrongPortalSession()
        Dim strBill As String = NewBill()
        Dim lngLog As Long = LogLength()
        ' The appended "0" extends the signature, so the page's comparison fails.
        Dim strBody As String = Text.Encoding.UTF8.GetString(Body(Fetch(NewClient(), PortalQuery(strBill, "H1") & "0")))
        Assert.StartsWith("Authentication failed", strBody)
        Assert.DoesNotContain("%PDF", strBody)
        Assert.Contains("PrintDisbillAPI: Authentication failed. Invalid Session", LogSince(lngLog))
        ' A session signed for one hospital does not sign in at another, nor once it has expired.
        Assert.StartsWith("Authentication failed", Text.Encoding.UTF8.GetString(Body(Fetch(NewClient(), PortalQuery(strBill, "H1").Replace("HoCode=H1", "HoCode=H9")))))
        Assert.StartsWith("Authentication failed", Text.Encoding.UTF8.GetString(Body(Fetch(NewClient(), PortalQuery(strBill, "H1", -60)))))
    End Sub

    <Fact>
    Public Sub PrintsNothingForAHospitalWithoutPortalSettings()
        Dim strBill As String = NewBill()
        Dim lngLog As Long = LogLength()
        ' This link is signed correctly for H9, but H9 has no portal_settings row. The page logs
        ' the failure and sends no PDF.
        Dim objResponse = Fetch(NewClient(), PortalQuery(strBill, "H9"))
        Assert.Equal("text/html", objResponse.Content.Headers.ContentType.MediaType)
        Assert.Contains("PrintDisbillAPI: Portal User is not configured in portal settings", LogSince(lngLog))
    End Sub

    <Fact>
    Public Sub SendsARequestWithoutSessionToSignInAndBack()
        Dim strBill As String = NewBill()
        Dim objClient = NewClient()
        Dim objResponse = Fetch(objClient, "mode=S&slno=" & strBill & "&IpNo=" & strBill)
        ' Redirects are not followed by this client, so the 302 sent by the session check is seen
        ' directly.
        Assert.Equal(HttpStatusCode.Found, objResponse.StatusCode)
        Dim uriLogin As New Uri(New Uri(BaseUrl), objResponse.Headers.Location)
        Assert.Equal("/Login.aspx", uriLogin.AbsolutePath)

        ' The sign-in post answers with a redirect back to the ReturnUrl, which is the original
        ' page and query.
        objResponse = objClient.PostAsync(uriLogin, New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"HoCode", "H1"}, {"UserCode", "U1"}, {"UserName", "Anna Clerk"}})).Result
        Dim uriBack As New Uri(uriLogin, objResponse.Headers.Location)
        Assert.Equal("/IP/PrintDisbill.aspx?mode=S&slno=" & strBill & "&IpNo=" & strBill, uriBack.PathAndQuery)
        ' The same client carries the session cookie it just received, so this request now prints.
        Assert.Contains("Patient No: " & strBill, PdfText(objClient.GetAsync(uriBack).Result))
    End Sub

End Class

Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports CylazaFx40.Mediware.CAS.Domain
Imports CylazaFx40.Mediware.CAS.Core

Partial Class IP_PrintDisbill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Declared WithEvents so that page events raised by the head element can be handled in this
    ''' class.
    ''' </summary>
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents spTitle As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Dim _genFun As New GenFunction
    ''' <summary>
    ''' Shared, so one value serves every request in the application; each Page_Load first sets it
    ''' to 3 and then to the decimal count of the first hospital that Retrieve returns.
    ''' </summary>
    Public Shared decimalcount As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            decimalcount = 3
            Dim Hospital As HospitalDto
            Dim hos As HospitalBLL = New HospitalBLL
            Dim crtg As Criteria = New Criteria
            ' An empty Criteria is passed and item 0 of the result is used, so the first hospital
            ' returned supplies the decimal count.
            Hospital = hos.Retrieve(crtg)(0)
            decimalcount = Hospital.HospitalDecimal
            If Not IsPostBack Then
                ' With API=Y the caller has not signed in; a signed, expiring link stands in for
                ' the sign-in, and the session values set below let the CheckSession call that
                ' follows pass.
                If Request("API") = "Y" Then
                    ' The portal signs the bill, the hospital and the Unix time (UTC) the link expires at, joined by "|".
                    If _genFun.GetHMACSHA256(Request("slno").ToString() & "|" & Request("IpNo").ToString() & "|" & Request("HoCode") & "|" & Request("Expiry"), "YOUR_HMAC_KEY", True) = Request("Session").ToString() AndAlso Val(Request("Expiry")) > DateTimeOffset.UtcNow.ToUnixTimeSeconds() Then
                        ' Val turns a missing or non-numeric Expiry into 0, which is never later
                        ' than the current Unix time, so such a link fails the check above.
                        ' Changing any one of slno, IpNo, HoCode or Expiry changes the signed
                        ' text, so the Session value no longer matches.
                        Dim dt_PortalMain As DataTable = New PortalUserBLL().GetPortalSettings(Request("HoCode"))
                        ' With no portal settings row, the failure is only logged and the sub ends
                        ' before printing, so no PDF is sent.
                        If Not IsNothing(dt_PortalMain) AndAlso dt_PortalMain.Rows.Count > 0 Then
                            Session("HoCode") = Request("HoCode")
                            ' Appending "" turns a DBNull column into an empty string before it is
                            ' stored in the session.
                            Session("UserName") = dt_PortalMain.Rows(0)("USC_NAME") & ""
                            Session("UserCode") = dt_PortalMain.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        Else
                            _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", PrintDisbillAPI: Portal User is not configured in portal settings", Nothing, "", "")
                            Exit Sub
                        End If
                    Else
                        Response.Write("Authentication failed")
                        _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", PrintDisbillAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                        ' Ending here means "Authentication failed" is the only text the page
                        ' writes for this request.
                        Exit Sub
                    End If
                End If
                ' Runs for portal requests as well, after the session values above have been set.
                _genFun.CheckSession()
                ' "S" prints the summary bill and "D" the detailed bill, which also takes the
                ' Topup flag; any other mode prints nothing.
                If Request("mode") = "S" Then
                    PrintDisbill(Request("slno").ToString(), Request("IpNo"))
                ElseIf Request("mode") = "D" Then
                    PrintDetailedDisbill(Request("slno").ToString(), Request("IpNo"), Request("Topup"))
                End If
            End If
            ' A postback only checks the session and prints nothing.
            If IsPostBack Then
                Dim genFun As New GenFunction
                genFun.CheckSession()
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' The sign-in redirect ends the response; this is no failure.
        Catch ex As Exception
            ' Logs the message together with the raw request URL, then writes a short failure text
            ' instead of the bill.
            Dim genFun As New GenFunction
            genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Printing the bill failed")
        End Try

    End Sub

End Class

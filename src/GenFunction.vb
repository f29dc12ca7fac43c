Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Linq
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

''' <summary>Shared helpers of the application's pages.</summary>
Public Class GenFunction

    Private Shared ReadOnly objLogLock As New Object

    ''' <summary>Appends a dated line, with the exception's details when one is given, to the LogFile setting's file.</summary>
    Public Sub AddToLogFile(ByVal strMessage As String, ByVal ex As Exception, ByVal strModule As String, ByVal strUser As String)
        Dim strLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strMessage
        If ex IsNot Nothing Then
            strLine = strLine & Environment.NewLine & ex.ToString()
        End If
        SyncLock objLogLock
            File.AppendAllText(HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFile")), strLine & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>Fills the template's hospital header placeholders from the hospital's row.</summary>
    Public Sub HospitalInformation(ByRef htmlContent As String, ByVal strHoCode As String)
        Dim objHospital As HospitalDto = New HospitalBLL().Retrieve(New Criteria)(0)
        htmlContent = htmlContent.Replace("[HospitalName]", objHospital.HospitalName) _
            .Replace("[HospitalAddress]", objHospital.HospitalAddress).Replace("[HospitalPhone]", objHospital.HospitalPhone)
    End Sub

    ''' <summary>
    ''' Reads the table layouts the template defines, each in a comment such as
    ''' &lt;!--&lt;PrintTable Name="Item List" ...&gt;&lt;Field Id="Sl#" Title="Sl#" /&gt;&lt;/PrintTable&gt;--&gt;.
    ''' </summary>
    Public Function GetPrintTable(ByVal htmlContent As String) As PrintTableList
        Dim lstTables As New PrintTableList
        For Each objMatch As Match In Regex.Matches(htmlContent, "<!--\s*(<PrintTable[\s\S]*?</PrintTable>)\s*-->")
            Dim xTable As XElement = XElement.Parse(objMatch.Groups(1).Value)
            Dim objTable As New PrintTable With {.Name = xTable.@Name, .TableStyle = xTable.@TableStyle & "",
                .HeaderRowStyle = xTable.@HeaderRowStyle & "", .HeaderDefaultCellStyle = xTable.@HeaderDefaultCellStyle & "",
                .ItemRowStyle = xTable.@ItemRowStyle & "", .ItemDefaultCellStyle = xTable.@ItemDefaultCellStyle & ""}
            For Each xField As XElement In xTable.<Field>
                objTable.Fields.Add(New PrintField With {.Id = xField.@Id, .Title = xField.@Title, .Visible = xField.@Visible <> "N",
                    .HeaderStyle = xField.@HeaderStyle & "", .ItemStyle = xField.@ItemStyle & ""})
            Next
            lstTables.Add(objTable)
        Next
        Return lstTables
    End Function

    ''' <summary>
    ''' The amount in words with its currency and coin names, the coins taken to intDecimals places:
    ''' 1234.5 with 2 places gives "One Thousand Two Hundred  and Thirty Four Rupees and Fifty Paise Only".
    ''' </summary>
    Public Function NumberToWords(ByVal decAmount As Decimal, ByVal intDecimals As Integer, ByVal strCurrency As String, ByVal strCoin As String) As String
        decAmount = Math.Round(decAmount, intDecimals, MidpointRounding.AwayFromZero)
        Dim decWhole As Decimal = Math.Floor(decAmount)
        Dim decCoins As Decimal = (decAmount - decWhole) * CDec(10 ^ intDecimals)
        Dim strWords As String = IP_PrintDisbill.NumberToWords(decWhole).Trim() & " " & strCurrency
        If decCoins > 0 Then
            strWords = strWords & " and " & IP_PrintDisbill.NumberToWords(decCoins).Trim() & " " & strCoin
        End If
        Return strWords & " Only"
    End Function

    ''' <summary>The HMAC-SHA256 of strMessage under strKey (UTF-8), as lower-case hex or as Base64.</summary>
    Public Function GetHMACSHA256(ByVal strMessage As String, ByVal strKey As String, ByVal blnHex As Boolean) As String
        Using objHmac As New HMACSHA256(Encoding.UTF8.GetBytes(strKey))
            Dim bytHash As Byte() = objHmac.ComputeHash(Encoding.UTF8.GetBytes(strMessage))
            If blnHex Then
                Return BitConverter.ToString(bytHash).Replace("-", "").ToLowerInvariant()
            End If
            Return Convert.ToBase64String(bytHash)
        End Using
    End Function

    ''' <summary>Sends a request whose session holds no signed-in user to the sign-in page, to come back after it.</summary>
    Public Sub CheckSession()
        Dim objContext As HttpContext = HttpContext.Current
        If objContext.Session("UserCode") & "" = "" Then
            objContext.Response.Redirect(ConfigurationManager.AppSettings("LoginPage") & "?ReturnUrl=" & HttpUtility.UrlEncode(objContext.Request.RawUrl))
        End If
    End Sub

End Class

Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The running site (./test.sh starts it) and the rows each test loads into its database.</summary>
Public Module Site

    ''' <summary>
    ''' SITE_URL, when set, replaces the local default address.
    ''' </summary>
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Public ReadOnly PageUrl As String = BaseUrl & "/IP/PrintDisbill.aspx"
    ''' <summary>
    ''' Set once the reference rows have been inserted, so later calls in the same run skip them;
    ''' tests run one at a time under the assembly attribute above.
    ''' </summary>
    Private blnShared As Boolean

    Public Sub Exec(ByVal strSql As String, ByVal ParamArray objValues() As Object)
        ' Each call opens and closes its own connection.
        Using objConnection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CASConnection").ConnectionString)
            objConnection.Open()
            Using objCommand As New NpgsqlCommand(strSql, objConnection)
                For intIndex As Integer = 0 To objValues.Length - 1
                    ' Values bind in order to @p0, @p1 and so on; one value can appear several
                    ' times in the SQL, as @p0 does below.
                    objCommand.Parameters.AddWithValue("p" & intIndex, objValues(intIndex))
                Next
                objCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A new bill, with patient, admission and bill under one new number: two Room Rent lines one after
    ''' the other (the second and the lab line billed to the top-up cover), a lab line and a pharmacy
    ''' line that stands for two pharmacy items.
    ''' </summary>
    Public Function NewBill(Optional ByVal decPayable As Decimal = 5234.56D) As String
        If Not blnShared Then
            ' ON CONFLICT DO NOTHING lets a rerun against a database that already holds these rows
            ' go on without key errors.
            Exec("INSERT INTO hospital VALUES ('H1','City Hospital','1 Main Road, Town','0123-456',2,'Y') ON CONFLICT DO NOTHING")
            ' The currency row is only added to an empty table, so an existing first currency
            ' keeps its names.
            Exec("INSERT INTO currency SELECT 'Rupees','Paise' WHERE NOT EXISTS (SELECT 1 FROM currency)")
            Exec("INSERT INTO tax VALUES ('T5',5),('T12',12) ON CONFLICT DO NOTHING")
            Exec("INSERT INTO users VALUES ('U1','Anna Clerk'),('PU','Portal User') ON CONFLICT DO NOTHING")
            Exec("INSERT INTO portal_settings VALUES ('H1','PU') ON CONFLICT DO NOTHING")
            Exec("INSERT INTO ip_param VALUES ('H1','PH',2,2) ON CONFLICT DO NOTHING")
            Exec("INSERT INTO charge_head VALUES ('RR','Room Rent'),('LAB','Laboratory'),('PHH','Pharmacy') ON CONFLICT DO NOTHING")
            blnShared = True
        End If
        ' "T" plus 12 hex digits of a new GUID makes a number that differs on each call. That
        ' number serves as the patient, admission and bill number, so tests never share a bill.
        Dim strNo As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Exec("INSERT INTO patient VALUES (@p0,'Mr.','john smith','M','1980-05-01','12 Main St','','Town','','9999','PAN1')", strNo)
        Exec("INSERT INTO ip_admission VALUES (@p0,@p0,'2026-12-01 14:15','2026-12-05 10:00','grace hopper','Medicine','B-12','General')", strNo)
        ' The advance (1,000) and the patient payable are stored values, so tests see decPayable
        ' whatever the line totals come to.
        Exec("INSERT INTO discharge_bill (dm_no, ip_no, dmd_date, dmc_cacr, usc_code, dmn_advancech, dmn_ptpayable) " &
             "VALUES (@p0,@p0,'2026-12-05','Cash','U1',1000,@p1)", strNo, decPayable)
        Exec("INSERT INTO discharge_bill_line (dm_no, dsl_slno, hd_code, pc_code, dsd_date, dsc_desc, dsn_qty, dsn_rate, gross, " &
             "dsn_discount, net, tx_code, cgst, sgst, dsc_topup) VALUES " &
             "(@p0,1,'RR','RM','2026-12-01','Ward bed day',2,1500,3000,0,3000,'T5',75,75,'N'), " &
             "(@p0,2,'RR','RM','2026-12-03','Ward bed night',1,1500,1500,100,1400,'T5',35,35,'Y'), " &
             "(@p0,3,'LAB','LB','2026-12-02','Blood test',1,500,500,0,500,'T12',30,30,'Y'), " &
             "(@p0,4,'PHH','PH','2026-12-04','Pharmacy issues',1,0,0,0,0,NULL,0,0,'N')", strNo)
        ' The two items give gross 200 + 300 = 500, discount 10 + 0 = 10 and net 190 + 300 = 490.
        Exec("INSERT INTO pharmacy_line VALUES (@p0,'S1','Paracetamol','Acme','Tablet','Analgesic',200,10,190,0,9.5,0), " &
             "(@p0,'S2','Amoxicillin','Beta','Capsule','Antibiotic',300,0,300,20,15,1)", strNo)
        Return strNo
    End Function

    ''' <summary>A client that keeps its cookies, signed in through the sign-in page when a user code is given.</summary>
    Public Function NewClient(Optional ByVal strUserCode As String = Nothing) As HttpClient
        ' The cookie container keeps the session cookie between requests, and redirects are left
        ' for the test to see.
        Dim objClient As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False})
        If strUserCode IsNot Nothing Then
            ' Only the cookie set by the sign-in matters, so the response is disposed unread; the
            ' user name is set to the user code.
            objClient.PostAsync(BaseUrl & "/Login.aspx?ReturnUrl=%2F", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"HoCode", "H1"}, {"UserCode", strUserCode}, {"UserName", strUserCode}})).Result.Dispose()
        End If
        Return objClient
    End Function

    Public Function Fetch(ByVal objClient As HttpClient, ByVal strQuery As String) As HttpResponseMessage
        ' Blocks on the request and returns the response without following a redirect.
        Return objClient.GetAsync(PageUrl & "?" & strQuery).Result
    End Function

    Public Function Body(ByVal objResponse As HttpResponseMessage) As Byte()
        Return objResponse.Content.ReadAsByteArrayAsync().Result
    End Function

    ''' <summary>The response's disposition and file name, as "attachment|name".</summary>
    Public Function Disposition(ByVal objResponse As HttpResponseMessage) As String
        ' If the response has no Content-Disposition header, the property is Nothing and the call
        ' throws, which fails the test.
        Return objResponse.Content.Headers.ContentDisposition.DispositionType & "|" & objResponse.Content.Headers.ContentDisposition.FileName
    End Function

    ''' <summary>The PDF's text through pdftotext, each run of white space made one space.</summary>
    Public Function PdfText(ByVal objResponse As HttpResponseMessage) As String
        Dim bytPdf As Byte() = Body(objResponse)
        ' Fails at once on a non-PDF body; Math.Min keeps bodies shorter than four bytes from
        ' throwing.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(bytPdf, 0, Math.Min(4, bytPdf.Length)))
        Dim strFile As String = Path.GetTempFileName()
        File.WriteAllBytes(strFile, bytPdf)
        ' -layout keeps table columns on one line in reading order, and "-" sends the text to
        ' standard output. Collapsing white space afterwards lets tests match whole rows as
        ' single-spaced text.
        Dim objInfo As New ProcessStartInfo("pdftotext", "-layout " & strFile & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using objProcess As Process = Process.Start(objInfo)
            Dim strText As String = objProcess.StandardOutput.ReadToEnd()
            objProcess.WaitForExit()
            File.Delete(strFile)
            Return Regex.Replace(strText, "\s+", " ")
        End Using
    End Function

    ''' <summary>The lines the site has logged since lngFrom, the log's length before the request.</summary>
    Public Function LogSince(ByVal lngFrom As Long) As String
        Dim strLog As String = LogPath()
        If Not File.Exists(strLog) Then Return ""
        ' Cutting at the length taken before the request leaves only what the request appended;
        ' this relies on the log only ever growing.
        Return File.ReadAllText(strLog).Substring(CInt(lngFrom))
    End Function

    Public Function LogLength() As Long
        ' Length is counted in characters, the same unit Substring uses in LogSince; it is 0 while
        ' no log exists.
        Return If(File.Exists(LogPath()), File.ReadAllText(LogPath()).Length, 0)
    End Function

    Private Function LogPath() As String
        ' The log lives under App_Data in the site folder, which SITE_DIR names and which defaults
        ' to ../.site.
        Return Path.Combine(If(Environment.GetEnvironmentVariable("SITE_DIR"), "../.site"), "App_Data", "PrintDisbill.log")
    End Function

End Module

Imports Cylaza.Mediware.CAS.Core

''' <summary>
''' Tests the summary print (mode=S), the Excel export, the payable caption and the helper functions
''' behind the summary.
''' </summary>
Public Class SummaryBillTests

    <Fact>
    Public Sub PrintsTheSummaryBillAsPdfAndCaptionsALaterPrintDuplicate()
        Dim strBill As String = NewBill()
        Dim objClient = NewClient("U1")
        Dim objResponse = Fetch(objClient, "mode=S&slno=" & strBill & "&IpNo=" & strBill)
        Assert.Equal("application/pdf", objResponse.Content.Headers.ContentType.MediaType)
        Dim strText As String = PdfText(objResponse)
        ' The stored name "john smith" prints capitalised. The 1980-05-01 birth date gives 46 at
        ' the December 2026 bill dates.
        Assert.Contains("Patient: Mr.John Smith/46/M Patient No: " & strBill, strText)
        ' The two Room Rent lines merge into one head line; the pharmacy line brings the pharmacy summary.
        Assert.Contains("1 Room Rent 4,500.00 0.00 3,000.00 150.00 3,150.00 2 Laboratory 500.00 0.00 500.00 60.00 560.00 " &
                        "3 Pharmacy 500.00 10.00 490.00 23.50 513.50", strText)
        ' Gross is 3,000 + 1,500 + 500 from the discharge lines plus the pharmacy gross of 500 =
        ' 5,500. Discount is 100 + 10 = 110, leaving 5,390 net.
        Assert.Contains("Gross Total 5,500.00 Discount 110.00 Net Total 5,390.00", strText)
        Assert.Contains("Patient Payable 5,234.56 Amount in words: Five Thousand Two Hundred and Thirty Four Rupees and Fifty Six Paise Only", strText)
        ' The 5% slab holds the two Room Rent nets, 3,000 + 1,400 = 4,400. CGST is 75 + 35 = 110,
        ' SGST the same, 220 in all.
        Assert.Contains("5.00% 4,400.00 110.00 110.00 220.00", strText)
        Assert.DoesNotContain("Duplicate Bill", strText)

        ' The first print counts as the original, so the same client's next print is captioned as
        ' a duplicate.
        Assert.Contains("IP Discharge Bill Duplicate Bill", PdfText(Fetch(objClient, "mode=S&slno=" & strBill & "&IpNo=" & strBill)))
    End Sub

    <Fact>
    Public Sub ExportsTheFilledBillToExcelWithoutCountingAPrint()
        Dim strBill As String = NewBill()
        Dim objClient = NewClient("U1")
        ' ExcelPrint=Y sends the filled bill as an attachment named IPBILL_ followed by the bill
        ' number and ".xls".
        Dim objResponse = Fetch(objClient, "mode=S&slno=" & strBill & "&IpNo=" & strBill & "&ExcelPrint=Y")
        Assert.Equal("attachment|IPBILL_" & strBill & ".xls", Disposition(objResponse))
        Dim strSheet As String = Text.Encoding.UTF8.GetString(Body(objResponse))
        Assert.Contains("Mr.John Smith/46/M", strSheet)
        Assert.Contains(">5,500.00<", strSheet)
        Assert.Contains(">5,234.56<", strSheet)
        Assert.EndsWith("</div>", strSheet.TrimEnd())

        ' The export did not count as a print, so the first PDF after it is still the original.
        Assert.DoesNotContain("Duplicate Bill", PdfText(Fetch(objClient, "mode=S&slno=" & strBill & "&IpNo=" & strBill)))
    End Sub

    <Fact>
    Public Sub CaptionsANegativePayableAsReturnToPatientUnsigned()
        Dim strBill As String = NewBill(-200.5D)
        Dim strText As String = PdfText(Fetch(NewClient("U1"), "mode=S&slno=" & strBill & "&IpNo=" & strBill))
        ' A payable of −200.50 is captioned "Return to patient", printed without its sign and
        ' written out in words.
        Assert.Contains("Return to patient 200.50 Amount in words: Two Hundred Rupees and Fifty Paise Only", strText)
    End Sub

    <Fact>
    Public Sub LogsABillThatDoesNotExistAndSendsNoPdf()
        Dim lngLog As Long = LogLength()
        ' An unknown bill number makes the print fail; the failure is logged with the request path
        ' and the response stays HTML.
        Dim objResponse = Fetch(NewClient("U1"), "mode=S&slno=NOSUCHBILL&IpNo=X")
        Assert.Equal("text/html", objResponse.Content.Headers.ContentType.MediaType)
        Assert.Contains("Method : PrintDisbill , Exception: There is no row at position 0. Exception Path : /IP/PrintDisbill.aspx?mode=S&slno=NOSUCHBILL", LogSince(lngLog))
    End Sub

    <Fact>
    Public Sub NumberToWordsNamesTheCurrencyFromTheDatabaseOnlyWithCoins()
        ' Called only so that the currency row exists before NumberToWords is used.
        NewBill()
        ' The expected texts keep the function's exact spacing, including the double space. The
        ' currency names are added only when there are coins: 1,205,000 with no paise ends after
        ' "Thousand " with no currency words.
        Assert.Equal("One Thousand Two Hundred  and Thirty Four Rupees and Fifty Six Paise Only", IP_PrintDisbill.NumberToWords(1234.56D))
        Assert.Equal("Twelve Lakh Five Thousand ", IP_PrintDisbill.NumberToWords(1205000D))
    End Sub

    <Fact>
    Public Sub SumsThePharmacyLinesByTheTemplatesGroupByCode()
        Dim strBill As String = NewBill()
        Dim objBLL As New IpDischargeBillBLL
        ' "P" gives one row per item, here the two pharmacy items.
        Dim dtByItem As DataTable = objBLL.PharmacyDataForSummaryPrint(strBill, "P")
        Assert.Equal({"Amoxicillin", "Paracetamol"}, dtByItem.Rows.Cast(Of DataRow).Select(Function(row) row("pcc_desc").ToString()))
        ' "N" gives a single total row, whose net is 190 + 300 = 490.
        Dim dtAll As DataTable = objBLL.PharmacyDataForSummaryPrint(strBill, "N")
        Assert.Equal(1, dtAll.Rows.Count)
        Assert.Equal(490D, Convert.ToDecimal(dtAll.Rows(0)("net")))
    End Sub

End Class

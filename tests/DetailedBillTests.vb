''' <summary>
''' Tests the detailed print (mode=D) end to end against the running site. Each test makes a fresh
''' bill with NewBill and fetches it with a signed-in client. It then reads the PDF through
''' pdftotext, or the raw body for the Excel export. The totals checked are sums of the discharge
''' lines; the patient payable is the value stored on the bill.
''' </summary>
Public Class DetailedBillTests

    <Fact>
    Public Sub PrintsEveryLineUnderItsHeadWithTheTotals()
        Dim strBill As String = NewBill()
        Dim objClient = NewClient("U1")
        Dim strText As String = PdfText(Fetch(objClient, "mode=D&slno=" & strBill & "&IpNo=" & strBill))
        ' The first line is 2 × 1,500 = 3,000 with 5% tax split 75 + 75 = 150, giving 3,150. The
        ' second is 1,500 less 100 discount = 1,400, plus 35 + 35 tax = 1,470.
        Assert.Contains("Room Rent 01/12/2026 Ward bed day 2 1,500.00 3,000.00 0.00 3,000.00 150.00 3,150.00 " &
                        "03/12/2026 Ward bed night 1 1,500.00 1,500.00 100.00 1,400.00 70.00 1,470.00 " &
                        "Laboratory 02/12/2026 Blood test 1 500.00 500.00 0.00 500.00 60.00 560.00 Pharmacy", strText)
        ' Gross is 3,000 + 1,500 + 500 = 5,000, less the 100 discount = 4,900. Tax is 150 + 70 +
        ' 60 = 280, giving 5,180. The payable 5,234.56 is the stored bill value, not one of these
        ' sums.
        Assert.Contains("Gross Total 5,000.00 Discount 100.00 Net Total 4,900.00 Tax 280.00 Net With Tax 5,180.00 Advance 1,000.00 " &
                        "Patient Payable 5,234.56 Amount in words: Five Thousand Two Hundred and Thirty Four Rupees and Fifty Six Paise Only", strText)
        Assert.DoesNotContain("Duplicate Bill", strText)

        ' A second print by the same client is captioned as a duplicate.
        Assert.Contains("IP Detailed Discharge Bill Duplicate Bill", PdfText(Fetch(objClient, "mode=D&slno=" & strBill & "&IpNo=" & strBill)))
    End Sub

    <Fact>
    Public Sub ListsOnlyTheTopUpLinesForTopupY()
        Dim strBill As String = NewBill()
        Dim strText As String = PdfText(Fetch(NewClient("U1"), "mode=D&slno=" & strBill & "&IpNo=" & strBill & "&Topup=Y"))
        Assert.Contains("Room Rent 03/12/2026 Ward bed night", strText)
        Assert.Contains("Laboratory 02/12/2026 Blood test", strText)
        Assert.DoesNotContain("Ward bed day", strText)
        Assert.Contains("Gross Total 2,000.00 Discount 100.00 Net Total 1,900.00", strText)
    End Sub

    <Fact>
    Public Sub ExportsTheDetailedBillToExcel()
        Dim strBill As String = NewBill()
        Dim objResponse = Fetch(NewClient("U1"), "mode=D&slno=" & strBill & "&IpNo=" & strBill & "&ExcelPrint=Y")
        ' The Excel export arrives as an attachment named IPBILLDETAILED_ followed by the bill
        ' number and ".xls".
        Assert.Equal("attachment|IPBILLDETAILED_" & strBill & ".xls", Disposition(objResponse))
        Assert.Contains("Ward bed night", Text.Encoding.UTF8.GetString(Body(objResponse)))
    End Sub

End Class

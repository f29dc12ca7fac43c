''' <summary>
''' Checks that DocDownload=Y together with ExcelPrint=Y sends the filled summary bill as a Word
''' attachment. The body is HTML text, named DischargeSummary_ with the patient number.
''' </summary>
Public Class DocDownloadTests

    <Fact>
    Public Sub DownloadsTheFilledBillAsAWordDocument()
        Dim strBill As String = NewBill()
        Dim objResponse = Fetch(NewClient("U1"), "mode=S&slno=" & strBill & "&IpNo=" & strBill & "&ExcelPrint=Y&DocDownload=Y&Pt_No=" & strBill)
        Assert.Equal("application/msword", objResponse.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment|DischargeSummary_" & strBill & ".doc", Disposition(objResponse))
        Dim strDoc As String = Text.Encoding.UTF8.GetString(Body(objResponse))
        Assert.Contains("Mr.John Smith/46/M", strDoc)
        Assert.Contains("Room Rent", strDoc)
        ' The stored patient payable appears as a cell value in the document's markup.
        Assert.Contains(">5,234.56<", strDoc)
        Assert.EndsWith("</html>", strDoc.TrimEnd())
    End Sub

End Class

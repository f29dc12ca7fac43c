' Sends the contents of PrintAreaDiv to the browser as a file download. When the DocDownload
' request value is "Y", the div's inner HTML goes to a PDF generator under a .doc name built from
' Pt_No. Otherwise the div is rendered as HTML and written as an .xls attachment named from slno.
' Errors are logged, not rethrown.
#Region "Imports"
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.IO
#End Region

Partial Class IP_PrintDisbill
    Inherits System.Web.UI.Page

    Protected WithEvents PrintAreaDiv As System.Web.UI.HtmlControls.HtmlGenericControl

    Public Sub ExportToExcel(Optional ByVal sType As String = "")
        Try
            If Request("DocDownload") = "Y" Then
                Dim objPDFGenerator As New Cylaza.Mediware.PdfGenerator.PDFGenerator
                Dim strDocFilePath As String
                ' InnerHtml leaves out the div's own tag, while RenderControl below includes it.
                objPDFGenerator.SourceHtmlString = PrintAreaDiv.InnerHtml
                strDocFilePath = "DischargeSummary_" + Request("Pt_No") + ".doc"
                objPDFGenerator.GenerateAndDownloadPdf(strDocFilePath, True, False)
            Else
                Dim stringWriter As New StringWriter
                Dim htmlWriter As New HtmlTextWriter(stringWriter)
                Response.Clear()
                Response.Charset = ""
                ' For example, with slno 42, "D" gives IPBILLDETAILED_42.xls, and any other value,
                ' including the default empty string, gives IPBILL_42.xls.
                If sType = "D" Then
                    Response.AddHeader("content-disposition", "attachment; filename=IPBILLDETAILED_" + Request("slno").ToString() + ".xls")
                Else
                    Response.AddHeader("content-disposition", "attachment; filename=IPBILL_" + Request("slno").ToString() + ".xls")
                End If

                Response.ContentType = "application/excel"
                ' The markup is captured in the StringWriter first, then written out in one piece.
                PrintAreaDiv.RenderControl(htmlWriter)
                Response.Write(stringWriter.ToString())
                ' The page's own markup would follow the file, so the rest of the response is
                ' suppressed; the request then completes without Response.End's abort.
                Response.Flush()
                Response.SuppressContent = True
                Context.ApplicationInstance.CompleteRequest()
            End If

        Catch ex As Exception
            ' The caller sees no failure; only the log records the method name and raw URL.
            Dim objGen As New GenFunction
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class

' Stand-in for the maker's PdfGenerator library, which this project cannot have. It hands the HTML
' to Debian's wkhtmltopdf and writes the result as the whole body of the current response.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Web

Namespace Cylaza.Mediware.PdfGenerator

    Public Class PDFGenerator

        Public Property SourceHtmlString As String = ""
        Public Property ErrorString As String = ""
        Public Property DebugMode As Boolean

        ''' <summary>
        ''' Makes the PDF of SourceHtmlString; with blnWriteToResponse it becomes the whole response
        ''' body. Returns "" for the caller's Response.Write, which adds nothing to the body.
        ''' </summary>
        Public Function GeneratePdfDocument(ByVal blnWriteToResponse As Boolean) As String
            Dim bytPdf As Byte() = ConvertToPdf()
            If blnWriteToResponse AndAlso bytPdf IsNot Nothing Then
                SendBody(bytPdf)
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Sends the document as a download named strFileName: a ".doc" name gets the HTML itself
        ''' (Word opens HTML), any other name the PDF.
        ''' </summary>
        Public Sub GenerateAndDownloadPdf(ByVal strFileName As String, ByVal blnWriteToResponse As Boolean, ByVal blnInline As Boolean)
            Dim bytBody As Byte()
            Dim strType As String = "application/pdf"
            If strFileName.EndsWith(".doc", StringComparison.OrdinalIgnoreCase) Then
                bytBody = Encoding.UTF8.GetBytes(SourceHtmlString)
                strType = "application/msword"
            Else
                bytBody = ConvertToPdf()
            End If
            If Not blnWriteToResponse OrElse bytBody Is Nothing Then
                Exit Sub
            End If
            Dim objResponse As HttpResponse = HttpContext.Current.Response
            objResponse.ContentType = strType
            objResponse.AddHeader("content-disposition", If(blnInline, "inline", "attachment") & ";filename=" & strFileName)
            SendBody(bytBody)
        End Sub

        Private Function ConvertToPdf() As Byte()
            ErrorString = ""
            Try
                Dim objInfo As New ProcessStartInfo("wkhtmltopdf", "-q - -")
                objInfo.UseShellExecute = False
                objInfo.RedirectStandardInput = True
                objInfo.RedirectStandardOutput = True
                objInfo.RedirectStandardError = True
                objInfo.EnvironmentVariables("QT_QPA_PLATFORM") = "offscreen"
                Using objProcess As Process = Process.Start(objInfo)
                    Dim bytHtml As Byte() = Encoding.UTF8.GetBytes(SourceHtmlString)
                    objProcess.StandardInput.BaseStream.Write(bytHtml, 0, bytHtml.Length)
                    objProcess.StandardInput.Close()
                    Dim objErr = objProcess.StandardError.ReadToEndAsync()
                    Dim objPdf As New MemoryStream()
                    objProcess.StandardOutput.BaseStream.CopyTo(objPdf)
                    objProcess.WaitForExit()
                    If objProcess.ExitCode <> 0 OrElse objPdf.Length = 0 Then
                        ErrorString = "wkhtmltopdf exited with " & objProcess.ExitCode & ": " & objErr.Result
                        Return Nothing
                    End If
                    Return objPdf.ToArray()
                End Using
            Catch ex As Exception
                ErrorString = ex.Message
                Return Nothing
            End Try
        End Function

        ' The body is flushed and the rest of the response suppressed, so the page's own markup
        ' does not follow the document.
        Private Shared Sub SendBody(ByVal bytBody As Byte())
            Dim objResponse As HttpResponse = HttpContext.Current.Response
            objResponse.ClearContent()
            objResponse.BinaryWrite(bytBody)
            objResponse.Flush()
            objResponse.SuppressContent = True
        End Sub

    End Class

End Namespace

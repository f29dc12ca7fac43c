Imports System.IO
Imports System.Globalization
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator

Partial Public Class IP_PrintDisbill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the detailed discharge bill for slno, each bill line under its charge head, and writes
    ''' it to the response as a PDF or an Excel export. Topup "Y" lists only the top-up lines.
    ''' </summary>
    Private Sub PrintDetailedDisbill(ByVal slno As String, Optional ByVal ipno As String = "", Optional ByVal Topup As String = "")
        Dim IpDischargeBillBLLObj As New IpDischargeBillBLL
        Dim stritemlist As New System.Text.StringBuilder
        ' These stay empty when the currency table has no row, and they are passed as-is into the
        ' amount in words.
        Dim strCurrancy As String = "", strCoinnotation As String = ""
        Dim dblGross, dblDiscount, dblNet, dblTax As Double
        Try
            Dim DtCur As DataTable = New OPBillBLL().GetCurrencyAsDt()
            If DtCur.Rows.Count > 0 Then
                strCurrancy = DtCur.Rows(0)("CURRANCY") & ""
                strCoinnotation = DtCur.Rows(0)("COINNOTATION") & ""
            End If
            ' The template is decoded before any Replace, so placeholders and PrintTable comments
            ' are matched in their decoded form.
            Dim htmlContent As String = Server.HtmlDecode(File.ReadAllText(Server.MapPath("~") & "\Html\PrintDetailedDisbillhtml.htm"))
            ' HospitalInformation fills the header from the first hospital by code, whatever code
            ' is passed.
            _genFun.HospitalInformation(htmlContent, "")
            ' An empty result throws here and ends in the Catch, as in PrintDisbill.
            Dim rowBill As DataRow = IpDischargeBillBLLObj.SearchResult(slno, "", "D", "N", False).Rows(0)
            Dim dtHospGstSettings As DataTable = New HospitalBLL().GetTaxSettings(Session("HoCode"))
            ' A missing settings row or a null MHC_GST gives False, which hides the tax columns
            ' below.
            Dim blnTax As Boolean = dtHospGstSettings.Rows.Count > 0 AndAlso dtHospGstSettings.Rows(0)("MHC_GST") & "" = "Y"

            ' Dots are stripped from the salutation and one is added back, so "Mr" and "Mr." both
            ' print "Mr.". For example, "SAMPLE NAME", age 40, sex M gives "Mr.Sample Name/40/M".
            htmlContent = htmlContent.Replace("[PatientName]", rowBill("SAC_DESC").ToString().Replace(".", "") + "." + StrConv(rowBill("PTC_PTNAME").ToString(), VbStrConv.ProperCase) + "/" + rowBill("AGE").ToString() + "/" + rowBill("PTC_SEX").ToString())
            htmlContent = htmlContent.Replace("[PatientNumber]", rowBill("PT_NO").ToString()).Replace("[ipno]", rowBill("IP_NO").ToString()).Replace("[Dischargeno]", rowBill("DM_NO").ToString())
            ' CDate throws on a null admission or discharge date, which sends control to the
            ' Catch. Only DMD_DATE is allowed to be null.
            htmlContent = htmlContent.Replace("[AdmissionDate]", CDate(rowBill("IPD_DATE")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            htmlContent = htmlContent.Replace("[DisBillDate]", CDate(rowBill("IPD_DISC")).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            htmlContent = htmlContent.Replace("[BillDate]", If(IsDBNull(rowBill("DMD_DATE")), "", CDate(rowBill("DMD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)))
            htmlContent = htmlContent.Replace("[doctor]", "Dr." + StrConv(rowBill("DONAME").ToString(), VbStrConv.ProperCase)).Replace("[dep]", rowBill("DEP").ToString())
            htmlContent = htmlContent.Replace("[bdno]", rowBill("BDNO").ToString()).Replace("[BillType]", rowBill("DMC_CACR").ToString())
            ' Empty or null address parts are dropped before joining, so "12 Main St", "", "Town",
            ' "" gives "12 Main St,Town".
            htmlContent = htmlContent.Replace("[Address]", String.Join(",", {"PTC_LOADD1", "PTC_LOADD2", "PTC_LOADD3", "PTC_LOADD4"}.Select(Function(strCol) rowBill(strCol).ToString()).Where(Function(strLine) strLine <> "")))

            ' A later print is a duplicate unless the user holds the right to print the original.
            Dim Dt_Menu As DataTable = New MenuBLL().GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "IP", "S", "")
            ' DetailPrintCopy is dmn_detailprint + 1, so the first print sees 1 and is never
            ' marked. From 2 onward, users without ALLOW_ORIGINAL_DISCHARGE_PRINT get "Duplicate
            ' Bill".
            If Val(rowBill("DetailPrintCopy")) > 1 AndAlso Dt_Menu.Select("CMENU_UNIQUEID = 'ALLOW_ORIGINAL_DISCHARGE_PRINT'").Length = 0 Then
                htmlContent = htmlContent.Replace("[DuplicateBill]", "Duplicate Bill")
            Else
                htmlContent = htmlContent.Replace("[DuplicateBill]", "")
            End If

            ' Tax columns are printed only when the hospital allocates tax, as in the summary.
            Dim objItemTable As PrintTable = _genFun.GetPrintTable(htmlContent).GetPrintTable("[Item List]")
            ' A template without an "[Item List]" layout leaves objItemTable as Nothing, and the
            ' next line throws into the Catch. Fields marked Visible="N" are dropped. The same
            ' filtered list sets both the columns and the head rows' colspan.
            Dim lstFields As List(Of PrintField) = objItemTable.Fields.Where(Function(objField) objField.Visible AndAlso (blnTax OrElse (objField.Id <> "Tax Amount" AndAlso objField.Id <> "Net Amount With Tax"))).ToList()
            stritemlist.AppendLine("<table id='tblproList' cellspacing='0' cellpadding='1' style='" & objItemTable.TableStyle & "'>")
            stritemlist.AppendLine("<thead><tr style='" & objItemTable.HeaderRowStyle & "'>")
            For Each objField As PrintField In lstFields
                ' The field style and the default cell style are joined directly, so the field's
                ' style needs a closing ";". When both set the same property, the later default
                ' wins.
                stritemlist.AppendLine("<th style='" & objField.HeaderStyle & objItemTable.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
            Next
            stritemlist.AppendLine("</tr></thead><tbody>")

            ' A head row opens each run of lines of one charge head.
            Dim prevHead As String = Nothing
            ' Lines come in dsl_slno order, not grouped by head. Heads A, B, A therefore print
            ' three head rows.
            For Each rowLine As DataRow In IpDischargeBillBLLObj.DischargeBillForDetailPrint(slno, ipno, "", "", False, False, False, "", "N", Topup, "", False, False).Rows
                ' VB compares a Nothing string as equal to "". Without the Is Nothing test, a
                ' first line with an empty hd_code would get no head row.
                If prevHead Is Nothing OrElse prevHead <> rowLine("hd_code").ToString() Then
                    stritemlist.AppendLine("<tr style='" & objItemTable.ItemRowStyle & "'><td colspan='" & lstFields.Count & "' style='" & objItemTable.ItemDefaultCellStyle & "'><b>" & Server.HtmlEncode(rowLine("hd_name").ToString()) & "</b></td></tr>")
                    prevHead = rowLine("hd_code").ToString()
                End If
                ' Val("") is 0, so null amounts count as zero. Totals cover only the lines listed,
                ' so with Topup "Y" they are the top-up lines' totals.
                Dim dblRowGross As Double = Val(rowLine("GROSS") & ""), dblRowDiscount As Double = Val(rowLine("DSN_DISCOUNT") & "")
                Dim dblRowNet As Double = Val(rowLine("NET") & ""), dblRowTax As Double = Val(rowLine("Tottax") & "")
                dblGross += dblRowGross
                dblDiscount += dblRowDiscount
                dblNet += dblRowNet
                dblTax += dblRowTax
                stritemlist.AppendLine("<tr style='" & objItemTable.ItemRowStyle & "'>")
                For Each objField As PrintField In lstFields
                    Dim strCell As String = ""
                    Select Case objField.Id
                        Case "Date"
                            strCell = If(IsDBNull(rowLine("DSD_DATE")), "", CDate(rowLine("DSD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        Case "Description"
                            strCell = Server.HtmlEncode(rowLine("DSC_DESC").ToString())
                        Case "Qty"
                            ' Quantity is written in the invariant culture, with "." as the
                            ' decimal point and no grouping.
                            strCell = Val(rowLine("DSN_QTY") & "").ToString(CultureInfo.InvariantCulture)
                        Case "Rate"
                            strCell = FormatNumber(Val(rowLine("DSN_RATE") & ""), decimalcount)
                        Case "Gross Amount"
                            strCell = FormatNumber(dblRowGross, decimalcount)
                        Case "Discount"
                            strCell = FormatNumber(dblRowDiscount, decimalcount)
                        Case "Net Amount"
                            strCell = FormatNumber(dblRowNet, decimalcount)
                        Case "Tax Amount"
                            strCell = FormatNumber(dblRowTax, decimalcount)
                        Case "Net Amount With Tax"
                            ' This is computed per line from the same Val values used in the
                            ' totals.
                            strCell = FormatNumber(dblRowNet + dblRowTax, decimalcount)
                    End Select
                    stritemlist.AppendLine("<td style='" & objField.ItemStyle & objItemTable.ItemDefaultCellStyle & "'>" & strCell & "</td>")
                Next
                stritemlist.AppendLine("</tr>")
            Next
            stritemlist.AppendLine("</tbody></table>")
            htmlContent = htmlContent.Replace("[Item List]", stritemlist.ToString())

            ' A negative payable is a refund. For example, -250 prints "Return to patient" and 250
            ' in figures and words.
            Dim dblPtPayable As Double = Val(rowBill("Dmn_Ptpayable") & "")
            htmlContent = htmlContent.Replace("[grosstot]", FormatNumber(dblGross, decimalcount)).Replace("[discount]", FormatNumber(dblDiscount, decimalcount))
            htmlContent = htmlContent.Replace("[TotalAmount]", FormatNumber(dblNet, decimalcount)).Replace("[taxamount]", FormatNumber(dblTax, decimalcount))
            htmlContent = htmlContent.Replace("[netamountwithtax]", FormatNumber(dblNet + dblTax, decimalcount))
            ' The printed advance is the sum of the two advance columns.
            htmlContent = htmlContent.Replace("[advance]", FormatNumber(Val(rowBill("Dmn_Advancecr") & "") + Val(rowBill("Dmn_Advancech") & ""), decimalcount))
            htmlContent = htmlContent.Replace("[PTPAYCAPTION]", If(dblPtPayable < 0, "Return to patient", "Patient Payable"))
            htmlContent = htmlContent.Replace("[ptpay]", FormatNumber(Math.Abs(dblPtPayable), decimalcount))
            ' The Double is converted to Decimal and the coins are put in words to decimalcount
            ' places, using the currency names read at the start.
            htmlContent = htmlContent.Replace("[Cash In Words]", _genFun.NumberToWords(Convert.ToDecimal(Math.Abs(dblPtPayable)), decimalcount, strCurrancy, strCoinnotation))
            ' No culture is given here, so "/" becomes the current culture's date separator,
            ' unlike the invariant dates above.
            htmlContent = htmlContent.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))

            ' The Excel path returns before the PDF and never calls UpdateBillForPrint, so it does
            ' not count as a print.
            If Request("ExcelPrint") = "Y" Then
                PrintAreaDiv.InnerHtml = htmlContent
                ExportToExcel("D")
                Exit Sub
            End If

            Dim PdfGenObj As New PDFGenerator()
            PdfGenObj.SourceHtmlString = htmlContent
            Response.ContentType = "application/pdf"
            ' "inline" asks the browser to show the PDF rather than save it. The file name carries
            ' the time down to the second.
            Response.AddHeader("content-disposition", "inline;filename=RES_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf")
            Response.Write(PdfGenObj.GeneratePdfDocument(True))
            ' Only a PDF without ErrorString is counted through UpdateBillForPrint. After that,
            ' DetailPrintCopy rises and later prints may be marked duplicate.
            If PdfGenObj.ErrorString <> "" Then
                _genFun.AddToLogFile("PrintDetailedDisbill ; Exception Name: " & PdfGenObj.ErrorString & ", Html Content: " & htmlContent, Nothing, "", "")
            Else
                IpDischargeBillBLLObj.UpdateBillForPrint(slno, "D")
            End If
        Catch ex As Exception
            ' Any failure above is logged with the request URL, and only a short message is
            ' written to the response.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                 " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Printing the bill failed")
        End Try
    End Sub

End Class

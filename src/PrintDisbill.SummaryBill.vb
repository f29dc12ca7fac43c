' Builds the summary discharge bill for one inpatient bill and sends it to the browser as an
' inline PDF, or hands it to Excel export when the request asks for that. An HTML template is
' read, its comment markers switch printing options, and its bracketed placeholders are filled
' from the bill query and from lookups for currency, lab, customer, scheme, insurance, receipts
' and IP parameters. One pass over the bill rows builds the totals, and the pharmacy row takes its
' figures from separate pharmacy data. Item and GST slab tables are then built from the template's
' table definitions, and the bill is marked printed only after a PDF is made without errors.
Imports System.IO
Imports System.Globalization
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator


Partial Public Class IP_PrintDisbill
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' slno picks the discharge bill and drives the bill, receipt and pharmacy queries. ipno is
    ''' used only for the insurance lookup and the GST split query; the lab and allocation lookups
    ''' take IP_NO from the first bill row instead. Nothing is returned: the result goes straight to
    ''' Response, and any exception is caught at the end of the method.
    ''' </summary>
    Private Sub PrintDisbill(ByVal slno As String, Optional ByVal ipno As String = "")
        Dim objCriteria As Criteria

        ' This is the single working copy of the template. Each step below calls Replace on it and
        ' keeps the result, so once a placeholder is replaced, a later Replace for the same
        ' placeholder finds nothing. The order of the replacements therefore decides what is
        ' printed.
        Dim htmlContent As String = ""
        Dim objHospitalBLL As HospitalBLL

        Dim objHospital As HospitalDto

        objHospitalBLL = New HospitalBLL
        objCriteria = New Criteria
        Dim billobj As RegistrationBLL
        ' stritemlist collects the HTML of the item table that replaces [Item List].
        ' stritemtaxlist collects the GST slab table that replaces [Item Tax].
        Dim stritemlist As New System.Text.StringBuilder
        Dim stritemtaxlist As New System.Text.StringBuilder
        ' This serial number feeds the Sl# column. Pharmacy sub-rows and head rows share it and it
        ' is never reset, so two pharmacy items followed by one head row print 1, 2 and 3.
        Dim intSubindex As Integer = 0
        Dim strAgeGender As String = "", str_PAN As String = ""
        billobj = New RegistrationBLL
        Dim sr As StreamReader
        Dim rw As PrintTable
        Dim objPrintTables As PrintTableList
        ' These lab figures stay 0 when the lab query returns no row. dblnettamt and
        ' dblLabDiscount are taken off the printed net and discount totals, and dblprvnettamt is
        ' printed as [OtherReturn].
        Dim dblnettamt As Double = 0, dblLabDiscount As Double = 0, dblprvnettamt As Double = 0
        ' This stays "N" when the template has no GroupBy marker. The value is only passed to the
        ' pharmacy data query.
        Dim strGroupByRegion As String = "N"
        Dim strCurrancy As String = "", strCoinnotation As String = ""
        ' This holds the head code of the last head row written to the item table. The next bill
        ' row is compared against it, so a run of rows under one head prints as a single line.
        Dim prevHead As String = ""
        Dim objMenuBLL As MenuBLL
        Dim PdfGenObj As PDFGenerator
        Dim IpAdmin As DateTime
        Dim blnUpperCase As Boolean
        Dim IpDischargeDate As DateTime
        Dim IpDischargereportdate As DateTime
        Dim filInfo As FileInfo
        Dim strCurFileName As String
        Dim blnFlagNonmember As Boolean
        Dim IpDischargeBillBLLObj As IpDischargeBillBLL
        Dim TaxAmot As Double
        Dim Dt_Menu As DataTable
        Dim blnOriginal As Boolean
        Dim DtCur As DataTable
        Dim PRntTable As PrintTable
        Dim dtBilltype As DataTable

        ' These are the rounding digits for the patient payable and credit amounts, read from the
        ' IP parameters. They stay 0 when no parameter row exists, which rounds to whole units.
        Dim strAdd As String, defNetDecpoints, defCrDecpoints As Integer
        Dim blnDescUpperCase As Boolean = False
        Dim strBillType As String
        Dim DsGstSplit As DataTable
        Dim blnGSTSplit As Boolean
        Dim Fqs, Fqr As Integer
        Dim TotalAmt As Double
        Dim strDisPlayColu As String

        ' The settlement amount is kept as Decimal. Only its sign is used, to choose the receipt
        ' caption.
        Dim Stlmt_amnt As Decimal
        Dim blnByStander As Boolean
        Dim intCount As Integer
        ' These are running totals for the whole bill. The loop over the bill rows fills them, and
        ' they are read only after the loop ends.
        Dim ptpayableRowTotalOrg, DiscAmount, taxretTotal As Double
        Dim AdvanceRowTotal, CoPayRow, dblNonInsured As Double
        Dim TotalBilAmtRow_With_sgst_cgst_ret, sgst_Row, cgst_Row, TotalAmtCess, PtPayableAdv As Double
        Dim ptpayableRowTotal As Double
        Dim strGetUser, strCounterName, strErrorString As String

        Try
            ' The currency and coin names are passed to every NumberToWords call. They keep their
            ' initial values when the currency query has no row.
            DtCur = New OPBillBLL().GetCurrencyAsDt()
            If DtCur.Rows.Count > 0 Then
                strCurrancy = DtCur.Rows(0)("CURRANCY") & ""
                strCoinnotation = DtCur.Rows(0)("COINNOTATION") & ""

            End If
            spTitle.InnerText = ""
            ' The template file has a fixed name under the Html folder of the site root. If the
            ' file is missing, opening it throws and the catch block below handles the failure.
            Dim strTemplateFolder As String = Server.MapPath("~") & "\Html\"
            filInfo = New FileInfo(strTemplateFolder & "PrintDisbillhtml.htm")
            sr = filInfo.OpenText()
            ' HtmlDecode turns encoded entities in the file into plain characters. Every marker
            ' check and placeholder replacement below works on this decoded text.
            htmlContent = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            _genFun.HospitalInformation(htmlContent, "")
            IpDischargeBillBLLObj = New IpDischargeBillBLL
            strBillType = "N"

            ' The marker switches the bill type sent to SearchResult to "Y".
            If htmlContent.IndexOf("<!--[HideDisbillHead=Y]-->") >= 0 Then
                strBillType = "Y"

            End If
            blnGSTSplit = False
            If htmlContent.Contains("<!--[Gstsplit=Y]-->") Then
                blnGSTSplit = True
            End If

            ' When the GST split marker is on, [taxamount] is set to 0 here, before the real tax
            ' total is known. The later replacement of [taxamount] then finds nothing, so a split
            ' bill always prints 0 in that place.
            If blnGSTSplit = True Then
                htmlContent = htmlContent.Replace("[taxamount]", 0)
            End If

            ' The bystander flag is passed to SearchResult as its last argument and is used
            ' nowhere else.
            blnByStander = False
            If htmlContent.IndexOf("<!--[ShowBystanderRent=Y]-->") >= 0 Then
                blnByStander = True
            End If
            ' The bill query returns one row per bill line. Header values such as patient, dates,
            ' advances and taxes are always read from Rows(0), so an empty result throws at the
            ' first Rows(0) access and nothing is printed.
            dtBilltype = IpDischargeBillBLLObj.SearchResult(slno, "", "S", strBillType, blnByStander)
            Dim strAllocateTax As String = ""
            Dim dtInvItemData As New Data.DataTable
            Dim dtLabData As New DataTable
            ' The first hospital record supplies decimalcount, the digit count used by most
            ' FormatNumber calls below.
            objHospital = objHospitalBLL.Retrieve(objCriteria)(0)
            decimalcount = objHospital.HospitalDecimal
            Dim dtHospGstSettings As New Data.DataTable

            ' Tax settings are fetched for the head office stored in the session. Only MHC_GST
            ' from the first row is used.
            dtHospGstSettings = objHospitalBLL.GetTaxSettings(Session("HoCode"))

            ' The GroupBy markers are tested in this fixed order and the first match wins. For
            ' example, a template holding both [GroupBy=P] and [GroupBy=C] groups by "P".
            If htmlContent.Contains("[GroupBy=O]") Then
                strGroupByRegion = "O"
            ElseIf htmlContent.Contains("[GroupBy=P]") Then
                strGroupByRegion = "P"
            ElseIf htmlContent.Contains("[GroupBy=MC]") Then
                strGroupByRegion = "MC"
            ElseIf htmlContent.Contains("[GroupBy=MT]") Then
                strGroupByRegion = "MT"
            ElseIf htmlContent.Contains("[GroupBy=C]") Then
                strGroupByRegion = "C"
            End If

            ' Pharmacy lines come from their own query. They stand in for the bill row whose item
            ' code equals the IP pharmacy code, both in the totals and in the item table.
            dtInvItemData = IpDischargeBillBLLObj.PharmacyDataForSummaryPrint(slno, strGroupByRegion)

            ' Lab figures are fetched by bill and by the IP number of the first bill row.
            dtLabData = IpDischargeBillBLLObj.LabGrossRefundForDetailPrint(slno, dtBilltype.Rows(0)("IP_NO"))

            If dtLabData.Rows.Count > 0 Then
                ' Each lab value is read from the first row only, with DBNull read as 0. The text
                ' is converted through Decimal before it becomes a Double.
                dblnettamt = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtLabData.Rows(0)("Netamt")), 0, dtLabData.Rows(0)("Netamt").ToString())))
                dblLabDiscount = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtLabData.Rows(0)("Discount")), 0, dtLabData.Rows(0)("Discount").ToString())))
                dblprvnettamt = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtLabData.Rows(0)("Amount")), 0, dtLabData.Rows(0)("Amount").ToString())))
            End If
            ' strAllocateTax stays empty when no setting row exists and becomes "N" when MHC_GST
            ' is DBNull. Two different tests read it. The tax columns of the item table need
            ' exactly "Y", while the credit customer suffix and the registration label only need a
            ' value other than "N". A missing setting row therefore shows the customer suffix but
            ' no tax columns.
            If Not IsNothing(dtHospGstSettings) AndAlso dtHospGstSettings.Rows.Count > 0 Then
                strAllocateTax = IIf(IsDBNull(dtHospGstSettings.Rows(0)("MHC_GST")), "N", dtHospGstSettings.Rows(0)("MHC_GST"))

            End If


            ' With the Uppercase marker, header texts such as name, address, doctor, customer and
            ' scheme are upper-cased. Without it, most of them are put in proper case.
            blnUpperCase = False
            If htmlContent.Contains("<!--[Uppercase=Y]-->") Then
                blnUpperCase = True

            End If

            ' The DescUppercase marker upper-cases only the Description column of the item table,
            ' independent of the Uppercase marker.
            blnDescUpperCase = False
            If htmlContent.Contains("<!--[DescUppercase=Y]-->") Then
                blnDescUpperCase = True

            End If
            strAdd = ""
            If dtBilltype.Rows(0)("PTC_LOADD1").ToString() <> "" Then
                strAdd = dtBilltype.Rows(0)("PTC_LOADD1").ToString()

            End If
            If dtBilltype.Rows(0)("PTC_LOADD2").ToString() <> "" Then
                If strAdd <> "" Then
                    strAdd = strAdd & ","
                End If
                strAdd = strAdd + dtBilltype.Rows(0)("PTC_LOADD2").ToString()

            End If
            If dtBilltype.Rows(0)("PTC_LOADD3").ToString() <> "" Then
                If strAdd <> "" Then
                    strAdd = strAdd & ","
                End If
                strAdd = strAdd + dtBilltype.Rows(0)("PTC_LOADD3").ToString()

            End If
            If dtBilltype.Rows(0)("PTC_LOADD4").ToString() <> "" Then
                If strAdd <> "" Then
                    strAdd = strAdd & ","
                End If
                strAdd = strAdd + dtBilltype.Rows(0)("PTC_LOADD4").ToString()

            End If
            If blnUpperCase Then
                strAdd = StrConv(strAdd, VbStrConv.Uppercase)

            End If


            ' The admission and discharge dates are direct casts, so a DBNull in IPD_DATE or
            ' IPD_DISC throws. DMD_DATE may be DBNull; it is then left unset and [BillDate] is
            ' blanked.
            IpAdmin = dtBilltype.Rows(0)("IPD_DATE")
            IpDischargeDate = dtBilltype.Rows(0)("IPD_DISC")
            If Not IsDBNull(dtBilltype.Rows(0)("DMD_DATE")) Then
                IpDischargereportdate = dtBilltype.Rows(0)("DMD_DATE")
            End If
            ' The patient name is built from the salutation with its dots removed, a single dot,
            ' then the name. "Mr." and "SAMPLE NAME" give "MR.SAMPLE NAME" here, or "Mr.Sample
            ' Name" in the proper-case branch, where only the name is converted. If the template
            ' has [AgeGender], age and sex go there as AGE/SEX; otherwise they are appended to the
            ' name with slashes.
            If blnUpperCase Then
                If htmlContent.IndexOf("[AgeGender]") <> -1 Then
                    htmlContent = htmlContent.Replace("[PatientName]", StrConv(dtBilltype.Rows(0)("SAC_DESC").ToString().Replace(".", "") + "." + dtBilltype.Rows(0)("PTC_PTNAME").ToString(), VbStrConv.Uppercase))
                    strAgeGender = dtBilltype.Rows(0)("AGE").ToString() + "/" + dtBilltype.Rows(0)("PTC_SEX").ToString()
                    htmlContent = htmlContent.Replace("[AgeGender]", strAgeGender)
                Else
                    htmlContent = htmlContent.Replace("[PatientName]", StrConv(dtBilltype.Rows(0)("SAC_DESC").ToString().Replace(".", "") + "." + dtBilltype.Rows(0)("PTC_PTNAME").ToString(), VbStrConv.Uppercase) + "/" + dtBilltype.Rows(0)("AGE").ToString() + "/" + dtBilltype.Rows(0)("PTC_SEX").ToString)

                End If
            Else
                If htmlContent.IndexOf("[AgeGender]") <> -1 Then
                    htmlContent = htmlContent.Replace("[PatientName]", dtBilltype.Rows(0)("SAC_DESC").ToString().Replace(".", "") + "." + StrConv(dtBilltype.Rows(0)("PTC_PTNAME").ToString(), VbStrConv.ProperCase))
                    strAgeGender = dtBilltype.Rows(0)("AGE").ToString() + "/" + dtBilltype.Rows(0)("PTC_SEX").ToString()
                    htmlContent = htmlContent.Replace("[AgeGender]", strAgeGender)

                Else
                    htmlContent = htmlContent.Replace("[PatientName]", dtBilltype.Rows(0)("SAC_DESC").ToString().Replace(".", "") + "." + StrConv(dtBilltype.Rows(0)("PTC_PTNAME").ToString(), VbStrConv.ProperCase) + "/" + dtBilltype.Rows(0)("AGE").ToString() + "/" + dtBilltype.Rows(0)("PTC_SEX").ToString)

                End If
            End If


            htmlContent = htmlContent.Replace("[PatientNumber]", dtBilltype.Rows(0)("PT_NO").ToString)
            ' Dates use the invariant culture and a 12-hour clock with AM/PM, so the output does
            ' not depend on the server's culture.
            htmlContent = htmlContent.Replace("[AdmissionDate]", IpAdmin.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            If Not IsDBNull(dtBilltype.Rows(0)("DMD_DATE")) Then
                htmlContent = htmlContent.Replace("[BillDate]", IpDischargereportdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

            Else
                htmlContent = htmlContent.Replace("[BillDate]", "")
            End If
            htmlContent = htmlContent.Replace("[Dischargeno]", dtBilltype.Rows(0)("DM_NO").ToString)
            htmlContent = htmlContent.Replace("[ipno]", dtBilltype.Rows(0)("IP_NO").ToString())

            ' The doctor's name gets a "Dr." prefix in both branches. In the proper-case branch
            ' the prefix is added after the conversion, so it stays as written.
            If blnUpperCase Then
                htmlContent = htmlContent.Replace("[ptype]", StrConv(dtBilltype.Rows(0)("PTDESC").ToString, VbStrConv.Uppercase))
                htmlContent = htmlContent.Replace("[dep]", StrConv(dtBilltype.Rows(0)("DEP").ToString, VbStrConv.Uppercase))
                htmlContent = htmlContent.Replace("[doctor]", StrConv("Dr." + dtBilltype.Rows(0)("DONAME").ToString, VbStrConv.Uppercase))
            Else
                htmlContent = htmlContent.Replace("[ptype]", dtBilltype.Rows(0)("PTDESC").ToString)
                htmlContent = htmlContent.Replace("[dep]", dtBilltype.Rows(0)("DEP").ToString)
                htmlContent = htmlContent.Replace("[doctor]", "Dr." + StrConv(dtBilltype.Rows(0)("DONAME").ToString, VbStrConv.ProperCase))
            End If
            htmlContent = htmlContent.Replace("[bdno]", dtBilltype.Rows(0)("BDNO").ToString())
            If blnUpperCase Then
                htmlContent = htmlContent.Replace("[BillType]", StrConv(dtBilltype.Rows(0)("DMC_CACR").ToString, VbStrConv.Uppercase))
            Else
                htmlContent = htmlContent.Replace("[BillType]", dtBilltype.Rows(0)("DMC_CACR").ToString)
            End If
            htmlContent = htmlContent.Replace("[DisBillDate]", IpDischargeDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            htmlContent = htmlContent.Replace("[Address]", strAdd)
            ' A credit bill shows the customer name after the payment type, as "Credit-" plus
            ' Cuc_name, unless tax allocation is "N". The comparison with "Credit" is
            ' case-sensitive.
            If dtBilltype.Rows(0)("DMC_CACR").ToString = "Credit" And strAllocateTax <> "N" Then
                If blnUpperCase Then
                    htmlContent = htmlContent.Replace("[Paymenttype]", StrConv(dtBilltype.Rows(0)("DMC_CACR").ToString + "-" + dtBilltype.Rows(0)("Cuc_name").ToString(), VbStrConv.Uppercase))
                Else
                    htmlContent = htmlContent.Replace("[Paymenttype]", dtBilltype.Rows(0)("DMC_CACR").ToString + "-" + dtBilltype.Rows(0)("Cuc_name").ToString())
                End If

            Else
                If blnUpperCase Then
                    htmlContent = htmlContent.Replace("[Paymenttype]", StrConv(dtBilltype.Rows(0)("DMC_CACR").ToString, VbStrConv.Uppercase))
                Else
                    htmlContent = htmlContent.Replace("[Paymenttype]", dtBilltype.Rows(0)("DMC_CACR").ToString)
                End If

            End If
            ' The PAN lookup runs only when the template contains [PANCARD].
            If htmlContent.IndexOf("[PANCARD]") <> -1 Then
                str_PAN = billobj.GetPANCardDetails(dtBilltype.Rows(0)("PT_NO").ToString())
                htmlContent = htmlContent.Replace("[PANCARD]", str_PAN)
            End If

            Dim dtalo As New DataTable
            dtalo = IpDischargeBillBLLObj.AllocationCustomer(slno, dtBilltype.Rows(0)("IP_NO"))
            If dtalo.Rows.Count > 0 Then
                If IsDBNull(dtalo.Rows(0)("CUC_NAME")) Then
                    htmlContent = htmlContent.Replace("[Customer]", "0")
                Else
                    Dim strPtCustomerAdd As String = ""
                    If dtalo.Rows(0)("CUC_ADD1").ToString <> "" Then
                        strPtCustomerAdd = dtalo.Rows(0)("CUC_ADD1").ToString
                    End If
                    If dtalo.Rows(0)("CUC_ADD2").ToString <> "" Then
                        If strPtCustomerAdd <> "" Then
                            strPtCustomerAdd = strPtCustomerAdd & ","
                        End If
                        strPtCustomerAdd = strPtCustomerAdd + dtalo.Rows(0)("CUC_ADD2").ToString
                    End If
                    If blnUpperCase Then
                        htmlContent = htmlContent.Replace("[Customer]", StrConv(dtalo.Rows(0)("CUC_NAME").ToString, VbStrConv.Uppercase))
                        htmlContent = htmlContent.Replace("[CustomerAddr]", StrConv(strPtCustomerAdd, VbStrConv.Uppercase))
                    Else
                        htmlContent = htmlContent.Replace("[Customer]", StrConv(dtalo.Rows(0)("CUC_NAME").ToString, VbStrConv.ProperCase))
                        htmlContent = htmlContent.Replace("[CustomerAddr]", StrConv(strPtCustomerAdd, VbStrConv.ProperCase))
                    End If
                    htmlContent = htmlContent.Replace("[CustGst]", dtalo.Rows(0)("Cuc_Gstin").ToString())

                    ' The registration label and value appear only for credit bills whose tax
                    ' allocation is not "N". Otherwise both placeholders are blanked.
                    If dtBilltype.Rows(0)("DMC_CACR").ToString = "Credit" And strAllocateTax <> "N" Then
                        htmlContent = htmlContent.Replace("[CusttinNo]", "Customer Reg. No")
                        htmlContent = htmlContent.Replace("[CustTinval]", dtalo.Rows(0)("Cuc_Gstin").ToString())
                    Else
                        htmlContent = htmlContent.Replace("[CusttinNo]", "")
                        htmlContent = htmlContent.Replace("[CustTinval]", "")

                    End If

                End If
            Else
                If IsDBNull(dtBilltype.Rows(0)("CUC_NAME")) Then
                    htmlContent = htmlContent.Replace("[Customer]", "0")
                Else
                    Dim strPtCustomerAdd As String = ""
                    If dtBilltype.Rows(0)("CUC_ADD1").ToString <> "" Then
                        strPtCustomerAdd = dtBilltype.Rows(0)("CUC_ADD1").ToString
                    End If
                    If dtBilltype.Rows(0)("CUC_ADD2").ToString <> "" Then
                        If strPtCustomerAdd <> "" Then
                            strPtCustomerAdd = strPtCustomerAdd & ","
                        End If
                        strPtCustomerAdd = strPtCustomerAdd + dtBilltype.Rows(0)("CUC_ADD2").ToString
                    End If
                    If blnUpperCase Then
                        htmlContent = htmlContent.Replace("[Customer]", StrConv(dtBilltype.Rows(0)("CUC_NAME").ToString, VbStrConv.Uppercase))
                        htmlContent = htmlContent.Replace("[CustomerAddr]", StrConv(strPtCustomerAdd, VbStrConv.Uppercase))
                    Else
                        htmlContent = htmlContent.Replace("[Customer]", StrConv(dtBilltype.Rows(0)("CUC_NAME").ToString, VbStrConv.ProperCase))
                        htmlContent = htmlContent.Replace("[CustomerAddr]", StrConv(strPtCustomerAdd, VbStrConv.ProperCase))

                    End If

                    If dtBilltype.Rows(0)("DMC_CACR").ToString = "Credit" And strAllocateTax <> "N" Then
                        htmlContent = htmlContent.Replace("[CusttinNo]", "Customer Reg. No")
                        htmlContent = htmlContent.Replace("[CustTinval]", dtBilltype.Rows(0)("Cuc_Gstin").ToString())
                    Else
                        htmlContent = htmlContent.Replace("[CusttinNo]", "")
                        htmlContent = htmlContent.Replace("[CustTinval]", "")

                    End If

                End If
            End If


            ' A DBNull scheme prints "0" rather than an empty cell.
            If IsDBNull(dtBilltype.Rows(0)("scc_desc")) Then
                htmlContent = htmlContent.Replace("[Scheme]", "0")
            Else

                If blnUpperCase Then
                    htmlContent = htmlContent.Replace("[Scheme]", StrConv(dtBilltype.Rows(0)("scc_desc").ToString(), VbStrConv.Uppercase))
                Else
                    htmlContent = htmlContent.Replace("[Scheme]", StrConv(dtBilltype.Rows(0)("scc_desc").ToString(), VbStrConv.ProperCase))

                End If
            End If
            ' The discount category lookup runs only when the template uses the placeholder and
            ' the bill has a scheme code. With no category row, both category and authority are
            ' blanked. Because And does not short-circuit, Sc_Code is read even when the
            ' placeholder is absent.
            If htmlContent.IndexOf("[SchemeDiscCategory]") <> -1 And dtBilltype.Rows(0)("Sc_Code").ToString() <> "" Then
                Dim dtschcat As New DataTable
                dtschcat = IpDischargeBillBLLObj.GetDiscountCategory(dtBilltype.Rows(0)("Sc_Code").ToString())
                If dtschcat.Rows.Count > 0 Then
                    htmlContent = htmlContent.Replace("[SchemeDiscCategory]", dtschcat.Rows(0)("DiscountCategory").ToString)
                    htmlContent = htmlContent.Replace("[SchemeDiscAuthority]", dtschcat.Rows(0)("DiscAuthority").ToString)
                Else
                    htmlContent = htmlContent.Replace("[SchemeDiscCategory]", "")
                    htmlContent = htmlContent.Replace("[SchemeDiscAuthority]", "")
                End If

            End If
            ' The user's IP menu rights are scanned for ALLOW_ORIGINAL_DISCHARGE_PRINT. One match
            ' sets blnOriginal, and later rows cannot clear it.
            objMenuBLL = New MenuBLL
            blnOriginal = False
            Dt_Menu = objMenuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "IP", "S", "")
            If Dt_Menu.Rows.Count > 0 Then
                For intCount = 0 To Dt_Menu.Rows.Count - 1
                    If Dt_Menu.Rows(intCount)("CMENU_UNIQUEID").ToString() = "ALLOW_ORIGINAL_DISCHARGE_PRINT" Then
                        blnOriginal = True
                    End If
                Next

            End If

            ' A SummPrintCopy above 1 marks a reprint. A reprint is labelled "Duplicate Bill"
            ' unless the user holds the original-print right; a copy count of 0 or 1 never shows
            ' the label.
            If Val(dtBilltype.Rows(0)("SummPrintCopy")) > 1 Then
                If blnOriginal = False Then
                    htmlContent = htmlContent.Replace("[DuplicateBill]", "Duplicate Bill")

                Else
                    htmlContent = htmlContent.Replace("[DuplicateBill]", "")

                End If

            Else
                htmlContent = htmlContent.Replace("[DuplicateBill]", "")

            End If
            htmlContent = htmlContent.Replace("[contactno]", dtBilltype.Rows(0)("PTC_MOBILE").ToString())
            htmlContent = htmlContent.Replace("[claimnumber]", dtBilltype.Rows(0)("DMC_INSCLAIM").ToString())
            ' Remarks get a "Remarks:" prefix only when dmc_desc is not DBNull.
            If Not IsDBNull(dtBilltype.Rows(0)("dmc_desc")) Then
                htmlContent = htmlContent.Replace("[Remarks]", "Remarks:" & StrConv(dtBilltype.Rows(0)("dmc_desc").ToString(), VbStrConv.ProperCase))
            Else
                htmlContent = htmlContent.Replace("[Remarks]", String.Empty)

            End If
            blnFlagNonmember = False

            ' An insurance row marks the patient as insured, which later decides whether
            ' [noninsured] shows the real non-insured sum or 0. The uppercase branch upper-cases
            ' the insurer, policy and TPA names. The other branch puts only the insurer name in
            ' proper case.
            Dim dtInsurance As New DataTable
            dtInsurance = IpDischargeBillBLLObj.GetPatientInsurance(ipno, Session("HoCode").ToString())

            If dtInsurance.Rows.Count > 0 Then
                blnFlagNonmember = True
                If blnUpperCase Then
                    htmlContent = htmlContent.Replace("[insurance]", IIf(IsDBNull(dtInsurance.Rows(0)("inc_desc")), "", StrConv(dtInsurance.Rows(0)("inc_desc").ToString(), VbStrConv.Uppercase)))
                    htmlContent = htmlContent.Replace("[PolicyName]", IIf(IsDBNull(dtInsurance.Rows(0)("POC_NAME")), "", StrConv(dtInsurance.Rows(0)("POC_NAME").ToString(), VbStrConv.Uppercase)))
                    htmlContent = htmlContent.Replace("[TPAName]", IIf(IsDBNull(dtInsurance.Rows(0)("TPA_NAME")), "", StrConv(dtInsurance.Rows(0)("TPA_NAME").ToString(), VbStrConv.Uppercase)))

                Else
                    htmlContent = htmlContent.Replace("[insurance]", IIf(IsDBNull(dtInsurance.Rows(0)("inc_desc")), "", StrConv(dtInsurance.Rows(0)("inc_desc").ToString(), VbStrConv.ProperCase)))
                    htmlContent = htmlContent.Replace("[PolicyName]", IIf(IsDBNull(dtInsurance.Rows(0)("POC_NAME")), "", dtInsurance.Rows(0)("POC_NAME").ToString()))
                    htmlContent = htmlContent.Replace("[TPAName]", IIf(IsDBNull(dtInsurance.Rows(0)("TPA_NAME")), "", dtInsurance.Rows(0)("TPA_NAME").ToString()))

                End If

                htmlContent = htmlContent.Replace("[PlolicyNo]", IIf(IsDBNull(dtInsurance.Rows(0)("INS_POLICYNO")), "", dtInsurance.Rows(0)("INS_POLICYNO").ToString()))
            Else
                ' Without insurance, the labels are removed from the template text itself.
                ' "Policy/Card No" must go before "Policy", because the second Replace removes
                ' every occurrence of that word; reversing them would leave "/Card No" behind.
                blnFlagNonmember = False
                htmlContent = htmlContent.Replace("Policy/Card No", "")
                htmlContent = htmlContent.Replace("Policy", "")
                htmlContent = htmlContent.Replace("[PolicyName]", "")
                htmlContent = htmlContent.Replace("[PlolicyNo]", "")
                htmlContent = htmlContent.Replace("[Name]", "")
                htmlContent = htmlContent.Replace("[insurance]", "")
                htmlContent = htmlContent.Replace("[TPAName]", "")
            End If


            ' The IP parameters supply the pharmacy item code and the net and credit rounding
            ' digits. With no parameter row, phcode stays unset and the rounding digits stay 0.
            Dim objbllappro As New ApproximateBLL
            Dim ds_IpParam As DataTable = objbllappro.GetIPParamDetails(Session("HoCode"))
            Dim phcode As String
            If ds_IpParam.Rows.Count > 0 Then
                phcode = If(IsDBNull(ds_IpParam.Rows(0)("Ipc_Phcode")), "", ds_IpParam.Rows(0)("Ipc_Phcode").ToString())
                defNetDecpoints = Val(ds_IpParam.Rows(0)("IPN_NETDECROUND") & "")
                defCrDecpoints = Val(ds_IpParam.Rows(0)("IPN_CRDECROUND") & "")
            End If


            Dim PtPayableRow As Double

            Dim PtpayCashRow As Double
            Dim strItemCode As String
            Dim dblAdvanceSettled As Double
            Dim TotalBilAmtRow As Double

            strItemCode = ""

            ' One pass over all bill rows builds the totals. A row whose Pc_Code equals phcode
            ' adds the gross, discount, net and return of every pharmacy row; any other row adds
            ' its own gross, discount and net. For example, a room row with gross 1000, discount
            ' 100 and net 900, plus pharmacy items with gross 500 and 300, discount 50 and 0 and
            ' net 450 and 300, gives gross 1800, discount 150 and net 1650.
            For Fqs = 0 To dtBilltype.Rows.Count() - 1
                strItemCode = IIf(IsDBNull(dtBilltype.Rows(Fqs)("Pc_Code")), 0, dtBilltype.Rows(Fqs)("Pc_Code").ToString())
                If strItemCode = phcode Then
                    For Fqr = 0 To dtInvItemData.Rows.Count() - 1

                        ptpayableRowTotalOrg = ptpayableRowTotalOrg + Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtInvItemData.Rows(Fqr)("Gross")), 0, dtInvItemData.Rows(Fqr)("Gross").ToString())))

                        DiscAmount += Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtInvItemData.Rows(Fqr)("Discount")), 0, dtInvItemData.Rows(Fqr)("Discount").ToString())))

                        TotalAmt += Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtInvItemData.Rows(Fqr)("Net")), 0, dtInvItemData.Rows(Fqr)("Net").ToString())))

                        taxretTotal += Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtInvItemData.Rows(Fqr)("Ret")), 0, dtInvItemData.Rows(Fqr)("Ret").ToString())))

                    Next
                Else


                    ptpayableRowTotalOrg = ptpayableRowTotalOrg + Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(Fqs)("Gross")), 0, dtBilltype.Rows(Fqs)("Gross").ToString())))
                    DiscAmount += Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(Fqs)("Dsn_Discount")), 0, dtBilltype.Rows(Fqs)("Dsn_Discount").ToString())))


                    TotalAmt += Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(Fqs)("Net")), 0, dtBilltype.Rows(Fqs)("Net").ToString())))

                End If


                ' Advance, co-payment, patient payable, credit, tax, GST split and cess amounts
                ' are read from the first row on every pass, so each pass sets the same values.
                ' Each CH and CR pair is added as Decimal before the sum becomes a Double.
                AdvanceRowTotal = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Dmn_Advancecr")), 0, dtBilltype.Rows(0)("Dmn_Advancecr").ToString())) + Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Dmn_Advancech")), 0, dtBilltype.Rows(0)("Dmn_Advancech").ToString())))

                CoPayRow = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Rpn_Totcopayment")), 0, dtBilltype.Rows(0)("Rpn_Totcopayment").ToString())))

                ' Non-insured amounts add up over every row, unlike the first-row header values.
                dblNonInsured = dblNonInsured + Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(Fqs)("Dsn_Notinsured")), 0, dtBilltype.Rows(Fqs)("Dsn_Notinsured").ToString())))
                PtPayableRow = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Dmn_Ptpayable")), 0, dtBilltype.Rows(0)("Dmn_Ptpayable").ToString())))

                PtpayCashRow = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Dmn_Credit")), 0, dtBilltype.Rows(0)("Dmn_Credit").ToString())))
                TotalBilAmtRow_With_sgst_cgst_ret = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Salestaxch")), 0, dtBilltype.Rows(0)("Salestaxch").ToString())) + Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Salestaxcr")), 0, dtBilltype.Rows(0)("Salestaxcr").ToString())))
                sgst_Row = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("DMN_TAXSPLIT1CH")), 0, dtBilltype.Rows(0)("DMN_TAXSPLIT1CH").ToString())) + Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("DMN_TAXSPLIT1CR")), 0, dtBilltype.Rows(0)("DMN_TAXSPLIT1CR").ToString())))
                cgst_Row = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("DMN_TAXSPLIT2CH")), 0, dtBilltype.Rows(0)("DMN_TAXSPLIT2CH").ToString())) + Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("DMN_TAXSPLIT2CR")), 0, dtBilltype.Rows(0)("DMN_TAXSPLIT2CR").ToString())))

                ' Net with tax is the tax total plus the net accumulated so far, so only the value
                ' from the last pass covers every row. With net 1650 and tax 82.50 it is 1732.50.
                TotalBilAmtRow = TotalBilAmtRow_With_sgst_cgst_ret + TotalAmt
                TotalAmtCess = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Cessch")), 0, dtBilltype.Rows(0)("Cessch").ToString())) + Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(0)("Cesscr")), 0, dtBilltype.Rows(0)("Cesscr").ToString())))


                ' The settled advance is recomputed on every pass and overwritten, so the printed
                ' value comes from the last bill row. It is non-zero only for a credit bill with
                ' multi-credit status "A", not sent for approval, whose row advance is positive. A
                ' row advance of 5000 with a payable of -1200 gives 3800; a payable of 0 or more
                ' gives the whole advance total.
                PtPayableAdv = Convert.ToDouble(Convert.ToDecimal(IIf(IsDBNull(dtBilltype.Rows(Fqs)("Adv")), 0, dtBilltype.Rows(Fqs)("Adv").ToString())))

                If dtBilltype.Rows(0)("dmc_cacr").ToString = "Credit" And dtBilltype.Rows(0)("DMC_MULTICREDITDISBILL").ToString = "A" And dtBilltype.Rows(0)("DMC_SENDFORAPPROVAL").ToString = "N" And PtPayableAdv > 0 Then
                    If PtPayableRow < 0 Then
                        dblAdvanceSettled = PtPayableAdv + PtPayableRow
                    Else
                        dblAdvanceSettled = AdvanceRowTotal
                    End If
                Else
                    dblAdvanceSettled = FormatNumber(0, decimalcount)
                End If
            Next Fqs
            ' Totals are printed with the lab figures taken off. A discount of 150 with a lab
            ' discount of 20 prints 130, and [TotalAmount] and [netamountwithtax] each lose the
            ' lab net amount.
            htmlContent = htmlContent.Replace("[grosstot]", FormatNumber(ptpayableRowTotalOrg, decimalcount))
            htmlContent = htmlContent.Replace("[discount]", FormatNumber(DiscAmount - dblLabDiscount, decimalcount))
            htmlContent = htmlContent.Replace("[TotalAmount]", FormatNumber(TotalAmt - dblnettamt, decimalcount))
            htmlContent = htmlContent.Replace("[copay]", FormatNumber(CoPayRow, decimalcount))
            htmlContent = htmlContent.Replace("[taxamount]", FormatNumber(TotalBilAmtRow_With_sgst_cgst_ret, decimalcount))
            htmlContent = htmlContent.Replace("[CESS]", FormatNumber(TotalAmtCess, decimalcount))
            htmlContent = htmlContent.Replace("[netamountwithtax]", FormatNumber(TotalBilAmtRow - dblnettamt, decimalcount))
            ' CGST and SGST are replaced only when the template has [CGST]. A template with [SGST]
            ' alone keeps that placeholder as it is.
            If htmlContent.Contains("[CGST]") Then
                htmlContent = htmlContent.Replace("[CGST]", FormatNumber(cgst_Row, decimalcount))
                htmlContent = htmlContent.Replace("[SGST]", FormatNumber(sgst_Row, decimalcount))
            End If
            ' User and counter names print empty when they are DBNull.
            strGetUser = IIf(IsDBNull(dtBilltype.Rows(0)("USC_NAME")), "", dtBilltype.Rows(0)("USC_NAME").ToString())
            htmlContent = htmlContent.Replace("[user]", strGetUser)
            strCounterName = IIf(IsDBNull(dtBilltype.Rows(0)("CNC_DESC")), "", dtBilltype.Rows(0)("CNC_DESC").ToString())
            htmlContent = htmlContent.Replace("[CounterName]", strCounterName)
            ' The non-insured sum is printed only for insured patients; everyone else gets 0.
            If blnFlagNonmember Then
                htmlContent = htmlContent.Replace("[noninsured]", FormatNumber(dblNonInsured, decimalcount))
            Else
                htmlContent = htmlContent.Replace("[noninsured]", FormatNumber(0, decimalcount))
            End If

            ' Payable and credit are rounded to the IP net digits with banker's rounding. With 0
            ' digits, 2.5 becomes 2 and 3.5 becomes 4. Everything after this step uses the rounded
            ' values.
            PtPayableRow = Math.Round(PtPayableRow, defNetDecpoints, MidpointRounding.ToEven)
            PtpayCashRow = Math.Round(PtpayCashRow, defNetDecpoints, MidpointRounding.ToEven)

            htmlContent = htmlContent.Replace("[advance]", FormatNumber(AdvanceRowTotal, decimalcount))
            htmlContent = htmlContent.Replace("[advancesettled]", FormatNumber(dblAdvanceSettled, decimalcount))
            ' [ptpay] shows the size of the payable and [ptpayorg] keeps its sign. A payable of
            ' -250 prints 250 and -250, and the caption switches to "Return to patient".
            htmlContent = htmlContent.Replace("[ptpay]", FormatNumber(Math.Abs(PtPayableRow), decimalcount))
            htmlContent = htmlContent.Replace("[ptpayorg]", FormatNumber(PtPayableRow, decimalcount))
            htmlContent = htmlContent.Replace("[claim]", FormatNumber(PtpayCashRow, decimalcount))
            If PtPayableRow < 0 Then
                htmlContent = htmlContent.Replace("[PTPAYCAPTION]", "Return to patient")
            Else
                htmlContent = htmlContent.Replace("[PTPAYCAPTION]", "Patient Payable")
            End If

            ' The amount in words uses the absolute payable, so a refund reads as a positive sum.
            ' The claim in words uses the signed credit amount.
            htmlContent = htmlContent.Replace("[Cash In Words]", _genFun.NumberToWords(Convert.ToDecimal(Math.Abs(PtPayableRow)), decimalcount, strCurrancy, strCoinnotation))

            htmlContent = htmlContent.Replace("[ClaimInWords]", _genFun.NumberToWords(PtpayCashRow, decimalcount, strCurrancy, strCoinnotation))

            Dim dtReceipList As New DataTable
            ' Receipt details come from the first receipt row only.
            dtReceipList = IpDischargeBillBLLObj.GetReceiptdetails(slno, "")
            Dim RecDiscount As Double = 0
            If dtReceipList.Rows.Count > 0 Then
                Stlmt_amnt = Convert.ToDecimal(IIf(IsDBNull(dtReceipList.Rows(0)("Settlement")), 0, dtReceipList.Rows(0)("Settlement").ToString()))
                If Stlmt_amnt < 0 Then
                    htmlContent = htmlContent.Replace("[SettlementCap]", "Refunded")
                Else
                    htmlContent = htmlContent.Replace("[SettlementCap]", "Received")
                End If
                ' The settlement prints as its absolute value, with the sign carried by the
                ' caption instead. The TriState.False argument turns off digit grouping, so with
                ' decimalcount 2, 1234.5 prints as 1234.50 rather than 1,234.50.
                htmlContent = htmlContent.Replace("[Settlement]", FormatNumber(Math.Abs(Convert.ToDecimal(IIf(IsDBNull(dtReceipList.Rows(0)("Settlement")), 0, dtReceipList.Rows(0)("Settlement").ToString()))), decimalcount, , , TriState.False))
                htmlContent = htmlContent.Replace("[RecDiscount]", FormatNumber(Convert.ToDecimal(IIf(IsDBNull(dtReceipList.Rows(0)("Discount")), 0, dtReceipList.Rows(0)("Discount").ToString())), decimalcount, , , TriState.False))

                ' The receipt discount category shows only when the template asks for it and the
                ' receipt discount is above 0. A single category prints its description alone.
                ' Several categories become a nested table with one row per category and its
                ' discount amount. The description is kept as stored with the Uppercase marker and
                ' put in proper case otherwise.
                If htmlContent.IndexOf("[IPReceiptDiscCategory]") <> -1 And Val(dtReceipList.Rows(0)("Discount").ToString()) > 0 Then
                    Dim dtdisccat As New DataTable
                    Dim disctable As String
                    dtdisccat = IpDischargeBillBLLObj.GetReceiptDiscountCategory(slno)
                    If dtdisccat.Rows.Count > 0 Then
                        If dtdisccat.Rows.Count = 1 Then
                            htmlContent = htmlContent.Replace("[IPReceiptDiscCategory]", dtdisccat.Rows(0)("DCC_DESC").ToString)
                        Else
                            disctable = ""
                            disctable = "<table style='width:100%;' class='clsdisccatTable'>"
                            For Each row As DataRow In dtdisccat.Rows
                                disctable += "<tr>"
                                If blnUpperCase Then
                                    disctable = disctable + "<td>" + row("dcc_desc").ToString() + "</td>"
                                Else
                                    disctable = disctable + "<td>" + StrConv(row("dcc_desc").ToString(), VbStrConv.ProperCase) + "</td>"

                                End If
                                disctable = disctable + "<td>" + FormatNumber(row("Discount").ToString(), decimalcount, , , TriState.False) + "</td>"
                                disctable += "</tr>"

                            Next
                            disctable += "</table>"
                            htmlContent = htmlContent.Replace("[IPReceiptDiscCategory]", disctable)
                        End If
                    Else
                        htmlContent = htmlContent.Replace("[IPReceiptDiscCategory]", "")
                    End If

                Else
                    htmlContent = htmlContent.Replace("[IPReceiptDiscCategory]", "")

                End If

                ' RecDiscount stays 0 when there is no receipt row or the discount is DBNull.
                If Not IsDBNull(dtReceipList.Rows(0)("Discount")) Then
                    RecDiscount = dtReceipList.Rows(0)("Discount")
                End If
            End If

            ' The final payable subtracts the receipt discount and then rounds its size with
            ' banker's rounding. Payable 1000 with discount 100 gives 900. Payable -200 with
            ' discount 50 gives 250 for [ptpayTotal] and -250 for [ptpayTotalOrg], which keeps the
            ' sign.
            ptpayableRowTotal = Math.Round(Math.Abs(PtPayableRow - RecDiscount), defNetDecpoints, MidpointRounding.ToEven)
            htmlContent = htmlContent.Replace("[ptpayTotal]", FormatNumber(ptpayableRowTotal, decimalcount))
            htmlContent = htmlContent.Replace("[ptpayTotalOrg]", FormatNumber(Math.Round(PtPayableRow - RecDiscount, defNetDecpoints, MidpointRounding.ToEven), decimalcount))
            ' Both word forms use the rounded absolute total; the Proper form only changes the
            ' letter case.
            htmlContent = htmlContent.Replace("[ptpayTotalinwords]", _genFun.NumberToWords(ptpayableRowTotal, decimalcount, strCurrancy, strCoinnotation))
            htmlContent = htmlContent.Replace("[ptpayTotalinProper]", StrConv(_genFun.NumberToWords(ptpayableRowTotal, decimalcount, strCurrancy, strCoinnotation), VbStrConv.ProperCase))
            ' The net in words uses the same lab-adjusted net as [TotalAmount].
            htmlContent = htmlContent.Replace("[Netamtinwords]", StrConv(_genFun.NumberToWords(TotalAmt - dblnettamt, decimalcount, strCurrancy, strCoinnotation), VbStrConv.ProperCase))
            htmlContent = htmlContent.Replace("[Netamttaxinwords]", StrConv(_genFun.NumberToWords(TotalBilAmtRow - dblnettamt, decimalcount, strCurrancy, strCoinnotation), VbStrConv.ProperCase))
            ' [PharmReturn] is the sum of pharmacy return amounts from the totals loop, and
            ' [OtherReturn] is the lab Amount value.
            htmlContent = htmlContent.Replace("[PharmReturn]", FormatNumber(taxretTotal, decimalcount))
            htmlContent = htmlContent.Replace("[OtherReturn]", FormatNumber(dblprvnettamt, decimalcount))

            ' Table definitions are read from the template only after all scalar placeholders are
            ' filled. The [Item List] definition must exist, because its style is used without a
            ' check. [Item Tax] may be absent, which only skips the slab table.
            objPrintTables = _genFun.GetPrintTable(htmlContent)
            rw = objPrintTables.GetPrintTable("[Item List]")
            PRntTable = objPrintTables.GetPrintTable("[Item Tax]")


            ' Header cells follow the visible fields in template order. The Tax Amount and Net
            ' Amount With Tax headers appear only when tax allocation is exactly "Y", matching the
            ' row cells below so header and body keep the same column count.
            stritemlist.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='1' style='" & rw.TableStyle & "'>")
            stritemlist.AppendLine("<thead>")
            stritemlist.AppendLine("      <tr style='" & rw.HeaderRowStyle & "' >")
            For Each objField As PrintField In rw.Fields
                If objField.Visible Then

                    strDisPlayColu = objField.Id
                    Select Case strDisPlayColu
                        Case "Tax Amount"
                            If strAllocateTax = "Y" Then
                                stritemlist.AppendLine("        <th style='" & objField.HeaderStyle & rw.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                            End If
                        Case "Net Amount With Tax"

                            If strAllocateTax = "Y" Then
                                stritemlist.AppendLine("        <th style='" & objField.HeaderStyle & rw.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                            End If

                        Case Else
                            stritemlist.AppendLine("        <th style='" & objField.HeaderStyle & rw.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")

                    End Select
                End If
            Next

            stritemlist.AppendLine("      </tr>")
            stritemlist.AppendLine("     </thead>")
            stritemlist.AppendLine("     <tbody >")


            ' A second pass over the bill rows, in table order, writes the body of the item table.
            For Each rows As DataRow In dtBilltype.Select()

                Dim dblRowNetAmt As Double
                dblRowNetAmt = 0
                ' Appending an empty string turns a DBNull code into empty text before the
                ' comparison with phcode.
                strItemCode = rows("Pc_Code") & ""

                ' The pharmacy row is replaced by one table row per pharmacy data row, each with
                ' its own serial number. The Cpt Code cell is left empty for these rows.
                If strItemCode = phcode Then


                    For intsubcount As Integer = 0 To dtInvItemData.Rows.Count() - 1
                        intSubindex = intSubindex + 1
                        stritemlist.AppendLine("<tr style='" & rw.ItemRowStyle & "' >")
                        For Each rk As PrintField In rw.Fields
                            If rk.Visible Then

                                strDisPlayColu = rk.Id
                                Select Case strDisPlayColu
                                    Case "Sl#"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & intSubindex & "</td>")
                                    Case "Description"
                                        If blnDescUpperCase = True Then
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & dtInvItemData.Rows(intsubcount)("pcc_desc").ToString.Replace("<", "&lt;").Replace(">", "&gt;").ToUpper() & "</td>")
                                        Else
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & dtInvItemData.Rows(intsubcount)("pcc_desc").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                        End If

                                    Case "Cpt Code"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'></td>")


                                    Case "Gross Amount"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("GROSS")), 0, dtInvItemData.Rows(intsubcount)("GROSS").ToString())), decimalcount) & "</td>")

                                    Case "Gross Normal"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("GROSS")), 0, dtInvItemData.Rows(intsubcount)("GROSS").ToString())), decimalcount) & "</td>")

                                    Case "Discount"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("DISCOUNT")), 0, dtInvItemData.Rows(intsubcount)("DISCOUNT").ToString())), decimalcount) & "</td>")

                                    Case "Net Amount"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("NET")), 0, dtInvItemData.Rows(intsubcount)("NET").ToString())), decimalcount) & "</td>")
                                    Case "Tax Amount"
                                        If strAllocateTax = "Y" Then
                                            ' Row tax is the tax less the tax returned. A tax of
                                            ' 22.50 with 5 returned prints 17.50.
                                            TaxAmot = Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("Taxamt")), 0, dtInvItemData.Rows(intsubcount)("Taxamt"))) - Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("TAXRET")), 0, dtInvItemData.Rows(intsubcount)("TAXRET")))
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(TaxAmot, decimalcount) & "</td>")
                                        End If

                                    Case "Net Amount With Tax"
                                        If strAllocateTax = "Y" Then
                                            ' Net with tax is net, less tax returned, plus tax:
                                            ' 450 - 5 + 22.50 gives 467.50. The value is
                                            ' formatted, stored back in a Double and formatted
                                            ' again.
                                            dblRowNetAmt = FormatNumber(Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("NET")), 0, dtInvItemData.Rows(intsubcount)("NET").ToString())) - Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("TAXRET")), 0, dtInvItemData.Rows(intsubcount)("TAXRET"))) + Convert.ToDouble(IIf(IsDBNull(dtInvItemData.Rows(intsubcount)("Taxamt")), 0, dtInvItemData.Rows(intsubcount)("Taxamt").ToString())), decimalcount)
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(dblRowNetAmt, decimalcount) & "</td>")

                                        End If

                                End Select
                            End If
                        Next
                        stritemlist.AppendLine("</tr>")

                    Next intsubcount

                Else


                    ' Gross Amount for a head is the sum of GROSS over every bill row with that
                    ' hd_CODE, found with DataTable.Compute; Gross Normal keeps the current row's
                    ' own gross. Two rows of one head with 200 and 300 print Gross Amount 500 and
                    ' Gross Normal 200 on the single line shown. A DBNull head keeps the row's own
                    ' gross.
                    Dim dblHeadGross As Double = Val(rows("GROSS") & "")
                    If Not IsDBNull(rows("hd_CODE")) Then
                        dblHeadGross = Val(dtBilltype.Compute("sum(GROSS)", "hd_CODE='" & rows("hd_CODE") & "'") & "")
                    End If

                    ' Only the first row of a run with the same head code is written, and rows
                    ' with an empty head are always written. The test compares against the
                    ' previously written head, so a head that appears again after a different head
                    ' is written a second time, again with the full summed gross.
                    If prevHead <> rows("hd_CODE").ToString() Or rows("hd_CODE").ToString() = "" Then
                        intSubindex = intSubindex + 1
                        stritemlist.AppendLine("<tr style='" & rw.ItemRowStyle & "' >")
                        For Each rk As PrintField In rw.Fields
                            If rk.Visible Then

                                strDisPlayColu = rk.Id
                                Select Case strDisPlayColu
                                    Case "Sl#"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & intSubindex & "</td>")
                                    Case "Description"
                                        If blnDescUpperCase = True Then
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & rows("hd_name").ToString.Replace("<", "&lt;").Replace(">", "&gt;").ToUpper() & "</td>")
                                        Else
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & rows("hd_name").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")

                                        End If

                                    Case "Cpt Code"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'></td>")


                                    Case "Gross Amount"

                                        ' Head rows format with -1 digits, which uses the regional
                                        ' settings' digit count rather than decimalcount.
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(dblHeadGross, -1) & "</td>")

                                    Case "Gross Normal"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Val(rows("GROSS")), -1) & "</td>")
                                    Case "Discount"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(rows("DSN_DISCOUNT")), -1) & "</td>")

                                    Case "Net Amount"
                                        stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(rows("NET")), -1) & "</td>")
                                    Case "Tax Amount"
                                        If strAllocateTax = "Y" Then
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(Convert.ToDouble(rows("Tottax")), -1) & "</td>")
                                        End If

                                    Case "Net Amount With Tax"
                                        If strAllocateTax = "Y" Then
                                            ' Net with tax for a head row is the NET plus Tottax
                                            ' of the first row of the run; it is not summed over
                                            ' the head.
                                            dblRowNetAmt = FormatNumber(Convert.ToDouble(rows("NET")) + Convert.ToDouble(rows("Tottax")), decimalcount)
                                            stritemlist.AppendLine("<td style='" & rk.ItemStyle & rw.ItemDefaultCellStyle & "'>" & FormatNumber(dblRowNetAmt, decimalcount) & "</td>")

                                        End If

                                End Select
                            End If
                        Next
                        stritemlist.AppendLine("</tr>")
                        prevHead = rows("hd_CODE").ToString()
                    End If
                End If
            Next rows
            ' [salesret] is always printed as 0.
            htmlContent = htmlContent.Replace("[salesret]", FormatNumber(0, decimalcount))

            stritemlist.AppendLine("        </tbody></table>")


            htmlContent = htmlContent.Replace("[Item List]", stritemlist.ToString())
            ' The slab table is built only when the GST split marker is on and an [Item Tax]
            ' definition exists. It has one body row per tax type from GetTax. Each row sums
            ' taxable amount, CGST, SGST and total tax over the detail rows with that Tx_Code.
            If blnGSTSplit = True Then
                If Not IsNothing(PRntTable) Then
                    ' The detail query supplies the per-line rows whose Tx_Code, Taxper, Taxable,
                    ' Cgst, Sgst and Tottax columns are used below.
                    DsGstSplit = IpDischargeBillBLLObj.DischargeBillForDetailPrint(slno, ipno, "", "", False, False, False, "", "N", "N", "", False, False)
                    stritemtaxlist.AppendLine("<table id='tblTaxList'  cellspacing='0' cellpadding='0' style='" & PRntTable.TableStyle & "'>")
                    stritemtaxlist.AppendLine("<thead>")
                    stritemtaxlist.AppendLine("      <tr style='" & PRntTable.HeaderRowStyle & "' >")
                    ' Only the five known field ids get a header cell; any other visible field
                    ' gets neither a header nor a body cell.
                    For Each objField As PrintField In PRntTable.Fields
                        If objField.Visible Then
                            strDisPlayColu = objField.Id
                            Select Case strDisPlayColu
                                Case "Tax%"
                                    stritemtaxlist.AppendLine("<th style='" & objField.HeaderStyle & PRntTable.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                                Case "Taxamount"
                                    stritemtaxlist.AppendLine("<th style='" & objField.HeaderStyle & PRntTable.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                                Case "Cgst"
                                    stritemtaxlist.AppendLine("<th style='" & objField.HeaderStyle & PRntTable.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                                Case "Sgst"
                                    stritemtaxlist.AppendLine("<th style='" & objField.HeaderStyle & PRntTable.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                                Case "Total"
                                    stritemtaxlist.AppendLine("<th style='" & objField.HeaderStyle & PRntTable.HeaderDefaultCellStyle & "'>" & objField.Title & "</th>")
                            End Select
                        End If
                    Next
                    stritemtaxlist.AppendLine("      </tr>")
                    stritemtaxlist.AppendLine("     </thead>")
                    stritemtaxlist.AppendLine("     <tbody>")
                    Dim dtTaxTypes As New Data.DataTable
                    Dim objPhrBll As PharmacyStoreBLL
                    objPhrBll = New PharmacyStoreBLL
                    dtTaxTypes = objPhrBll.GetTax("")
                    For intTax As Integer = 0 To dtTaxTypes.Rows.Count() - 1
                        Dim strtxcode As String = dtTaxTypes.Rows(intTax)("Tx_Code")
                        Dim rowstx = DsGstSplit.Select("Tx_Code='" & strtxcode & "'")
                        stritemtaxlist.AppendLine("      <tr  style='" & PRntTable.ItemRowStyle & "'>")
                        For Each rowschm As PrintField In PRntTable.Fields
                            If rowschm.Visible Then
                                ' A tax type with no matching detail rows still gets a table row,
                                ' but with no cells.
                                If rowstx.Length > 0 Then
                                    Select Case rowschm.Id
                                        Case "Tax%"
                                            ' Tax% comes from the first matching detail row, so a
                                            ' Taxper of 12 prints "12%".
                                            stritemtaxlist.AppendLine("<td style='" & rowschm.ItemStyle & PRntTable.ItemDefaultCellStyle & "'>" & rowstx(0)("Taxper").ToString() & "%" & "</td>")
                                        Case "Taxamount"
                                            Dim txamountTax = DsGstSplit.Compute("sum(Taxable)", "Tx_Code = '" & strtxcode & "'")
                                            ' A DBNull sum prints as 0.
                                            stritemtaxlist.AppendLine("<td style='" & rowschm.ItemStyle & PRntTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(txamountTax), 0, FormatNumber(Val(txamountTax), decimalcount)) & "</td>")
                                        Case "Cgst"
                                            Dim Cgst = DsGstSplit.Compute("sum(Cgst)", "Tx_Code = '" & strtxcode & "'")
                                            stritemtaxlist.AppendLine("<td style='" & rowschm.ItemStyle & PRntTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(Cgst), 0, FormatNumber(Val(Cgst), decimalcount)) & "</td>")
                                        Case "Sgst"
                                            Dim sgst = DsGstSplit.Compute("sum(Sgst)", "Tx_Code = '" & strtxcode & "'")
                                            stritemtaxlist.AppendLine("<td style='" & rowschm.ItemStyle & PRntTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(sgst), 0, FormatNumber(Val(sgst), decimalcount)) & "</td>")
                                        Case "Total"
                                            Dim tTax = DsGstSplit.Compute("sum(Tottax)", "Tx_Code = '" & strtxcode & "'")
                                            stritemtaxlist.AppendLine("<td style='" & rowschm.ItemStyle & PRntTable.ItemDefaultCellStyle & "'>" & IIf(IsDBNull(tTax), 0, FormatNumber(Val(tTax), decimalcount)) & "</td>")

                                    End Select
                                End If
                            End If
                        Next
                        stritemtaxlist.AppendLine("</tr>")
                    Next
                    stritemtaxlist.Append("</tbody>")
                    stritemtaxlist.Append("</table>")
                    htmlContent = htmlContent.Replace("[Item Tax]", stritemtaxlist.ToString())

                End If
            Else
                ' Without the split marker, [taxamountslab] is set to 0.
                htmlContent = htmlContent.Replace("[taxamountslab]", 0)

            End If

            ' The print date uses the server's current culture, whose date separator replaces each
            ' "/" in the format.
            htmlContent = htmlContent.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
            ' With ExcelPrint=Y in the request, the filled HTML goes to the page div and to
            ' ExportToExcel, and the method returns early. No PDF is made and the bill is not
            ' marked as printed.
            If Request("ExcelPrint") = "Y" Then
                PrintAreaDiv.InnerHtml = htmlContent
                ExportToExcel("")
                Exit Sub
            End If

            ' The PDF is generated from the filled HTML and sent with an inline disposition, so
            ' the browser shows it instead of saving it. The file name carries a timestamp down to
            ' the second.
            PdfGenObj = New PDFGenerator()
            PdfGenObj.SourceHtmlString = htmlContent

            strCurFileName = "RES_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"
            Response.ContentType = "application/pdf"
            Response.AddHeader("content-disposition", "inline;filename=" & strCurFileName)
            Response.Write(PdfGenObj.GeneratePdfDocument(True))

            ' The generator's error string is kept for the print update below. When it is set,
            ' both the error and the complete HTML are logged so the failing document can be
            ' inspected.
            strErrorString = PdfGenObj.ErrorString

            If PdfGenObj.ErrorString <> "" Then
                _genFun.AddToLogFile("PrintDisBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & PdfGenObj.ErrorString, Nothing, "", "")
                _genFun.AddToLogFile("PrintDisBill ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Html Content: " & htmlContent, Nothing, "", "")

            End If
            PdfGenObj.DebugMode = False


            ' This runs last, only when nothing above threw and the PDF was made.
            If strErrorString = "" Then IpDischargeBillBLLObj.UpdateBillForPrint(slno, "S")


        Catch ex As Exception


            ' Every failure ends here. Examples are a missing template, an empty bill result or a
            ' failed PDF step. The error is logged and not rethrown, the response says the bill
            ' failed and the bill is not updated.
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                        " Exception Path : " & Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Printing the bill failed")
        End Try

    End Sub


End Class

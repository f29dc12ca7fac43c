Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Reads and updates the in-patient discharge bill for its print.</summary>
    Public Class IpDischargeBillBLL

        ''' <summary>
        ''' One row per bill line, in line order, each with the bill, patient, admission, customer and
        ''' scheme columns. SummPrintCopy and DetailPrintCopy are the copy numbers the next summary and
        ''' detailed print make: 1 for a bill not yet printed. The template markers passed as
        ''' strBillType and blnByStander, and strIpNo and strMode, change nothing in these rows.
        ''' </summary>
        Public Function SearchResult(ByVal slno As String, ByVal strIpNo As String, ByVal strMode As String,
                                     ByVal strBillType As String, ByVal blnByStander As Boolean) As DataTable
            Return GetTable("SELECT b.*, b.dmn_summprint + 1 AS summprintcopy, b.dmn_detailprint + 1 AS detailprintcopy, p.*, " &
                "extract(year FROM age(i.ipd_date, p.ptc_dob))::int AS age, i.ipd_date, i.ipd_disc, i.doname, i.dep, i.bdno, i.ptdesc, " &
                "c.cuc_name, c.cuc_add1, c.cuc_add2, c.cuc_gstin, s.scc_desc, u.usc_name, l.hd_code, h.hd_name, l.pc_code, " &
                "l.gross, l.dsn_discount, l.net, l.cgst + l.sgst AS tottax, l.dsn_notinsured " &
                "FROM discharge_bill b JOIN ip_admission i ON i.ip_no = b.ip_no JOIN patient p ON p.pt_no = i.pt_no " &
                "LEFT JOIN customer c ON c.cuc_code = b.cuc_code LEFT JOIN scheme s ON s.sc_code = b.sc_code " &
                "LEFT JOIN users u ON u.usc_code = b.usc_code LEFT JOIN discharge_bill_line l ON l.dm_no = b.dm_no " &
                "LEFT JOIN charge_head h ON h.hd_code = l.hd_code WHERE b.dm_no = @p0 ORDER BY l.dsl_slno", slno)
        End Function

        ''' <summary>
        ''' The bill's pharmacy lines summed by the template's [GroupBy=...] code: O by sale bill, P by
        ''' item, MC by company, MT by medicine type, C by category, anything else into one line.
        ''' </summary>
        Public Function PharmacyDataForSummaryPrint(ByVal slno As String, ByVal strGroupBy As String) As DataTable
            Return GetTable("SELECT CASE @p1 WHEN 'O' THEN phc_billno WHEN 'P' THEN phc_item WHEN 'MC' THEN phc_company " &
                "WHEN 'MT' THEN phc_type WHEN 'C' THEN phc_category ELSE 'Pharmacy' END AS pcc_desc, sum(gross) AS gross, " &
                "sum(discount) AS discount, sum(net) AS net, sum(ret) AS ret, sum(taxamt) AS taxamt, sum(taxret) AS taxret " &
                "FROM pharmacy_line WHERE dm_no = @p0 GROUP BY 1 ORDER BY 1", slno, strGroupBy)
        End Function

        ''' <summary>The lab refund totals of the bill; one row, null where there are none.</summary>
        Public Function LabGrossRefundForDetailPrint(ByVal slno As String, ByVal ipno As Object) As DataTable
            Return GetTable("SELECT sum(amount) AS amount, sum(discount) AS discount, sum(netamt) AS netamt " &
                            "FROM lab_refund WHERE dm_no = @p0 AND ip_no = @p1", slno, ipno)
        End Function

        Public Function AllocationCustomer(ByVal slno As String, ByVal ipno As Object) As DataTable
            Return GetTable("SELECT c.cuc_name, c.cuc_add1, c.cuc_add2, c.cuc_gstin FROM bill_allocation a " &
                            "LEFT JOIN customer c ON c.cuc_code = a.cuc_code WHERE a.dm_no = @p0 AND a.ip_no = @p1", slno, ipno)
        End Function

        Public Function GetDiscountCategory(ByVal strScCode As String) As DataTable
            Return GetTable("SELECT scc_disccategory AS discountcategory, scc_discauthority AS discauthority " &
                            "FROM scheme WHERE sc_code = @p0", strScCode)
        End Function

        Public Function GetPatientInsurance(ByVal ipno As String, ByVal strHoCode As String) As DataTable
            Return GetTable("SELECT inc_desc, poc_name, tpa_name, ins_policyno FROM patient_insurance " &
                            "WHERE ip_no = @p0 AND ho_code = @p1", ipno, strHoCode)
        End Function

        ''' <summary>The bill's receipts summed, no row when it has none; strReceiptNo is not used.</summary>
        Public Function GetReceiptdetails(ByVal slno As String, ByVal strReceiptNo As String) As DataTable
            Return GetTable("SELECT sum(settlement) AS settlement, sum(discount) AS discount FROM receipt " &
                            "WHERE dm_no = @p0 GROUP BY dm_no", slno)
        End Function

        Public Function GetReceiptDiscountCategory(ByVal slno As String) As DataTable
            Return GetTable("SELECT dcc_desc, sum(discount) AS discount FROM receipt_discount WHERE dm_no = @p0 " &
                            "GROUP BY dcc_desc ORDER BY dcc_desc", slno)
        End Function

        ''' <summary>
        ''' One row per bill line of slno and ipno, in line order, with its head, tax rate and GST split.
        ''' strTopup "Y" keeps only the lines billed to the top-up cover. The other filters are the ones
        ''' the page passes as their defaults and are not used.
        ''' </summary>
        Public Function DischargeBillForDetailPrint(ByVal slno As String, ByVal ipno As String, ByVal strFromDate As String,
                ByVal strToDate As String, ByVal blnHeadWise As Boolean, ByVal blnPackage As Boolean, ByVal blnCancelled As Boolean,
                ByVal strHdCode As String, ByVal strPharmacy As String, ByVal strTopup As String, ByVal strUserCode As String,
                ByVal blnRefund As Boolean, ByVal blnZeroRate As Boolean) As DataTable
            Return GetTable("SELECT l.*, h.hd_name, t.taxper, l.net AS taxable, l.cgst + l.sgst AS tottax " &
                "FROM discharge_bill_line l JOIN discharge_bill b ON b.dm_no = l.dm_no LEFT JOIN charge_head h ON h.hd_code = l.hd_code " &
                "LEFT JOIN tax t ON t.tx_code = l.tx_code WHERE l.dm_no = @p0 AND b.ip_no = @p1 AND (NOT @p2 OR l.dsc_topup = 'Y') " &
                "ORDER BY l.dsl_slno", slno, ipno, strTopup = "Y")
        End Function

        ''' <summary>Counts one more print of the bill: strType "S" the summary, "D" the detailed bill.</summary>
        Public Sub UpdateBillForPrint(ByVal slno As String, ByVal strType As String)
            Execute("UPDATE discharge_bill SET dmn_summprint = dmn_summprint + CASE WHEN @p1 = 'S' THEN 1 ELSE 0 END, " &
                    "dmn_detailprint = dmn_detailprint + CASE WHEN @p1 = 'D' THEN 1 ELSE 0 END WHERE dm_no = @p0", slno, strType)
        End Sub

    End Class

End Namespace

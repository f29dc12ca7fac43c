Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    Public Class HospitalBLL

        ''' <summary>
        ''' The query has no filter, so the list holds every hospital ordered by ho_code. A caller
        ''' taking item (0) gets the lowest code.
        ''' </summary>
        Public Function Retrieve(ByVal objCriteria As Criteria) As List(Of HospitalDto)
            Dim lstHospital As New List(Of HospitalDto)
            For Each row As DataRow In GetTable("SELECT ho_code, ho_name, ho_address, ho_phone, ho_decimal FROM hospital ORDER BY ho_code").Rows
                ' Appending "" turns a DBNull text column into an empty string. ho_decimal gets no
                ' such step, so it must be non-null and convertible to Integer.
                lstHospital.Add(New HospitalDto With {.HospitalCode = row("ho_code") & "", .HospitalName = row("ho_name") & "",
                    .HospitalAddress = row("ho_address") & "", .HospitalPhone = row("ho_phone") & "", .HospitalDecimal = row("ho_decimal")})
            Next
            Return lstHospital
        End Function

        Public Function GetTaxSettings(ByVal strHoCode As Object) As DataTable
            ' The result may be empty, so callers check Rows.Count. A session value of Nothing
            ' binds as NULL, and ho_code = NULL matches no row.
            Return GetTable("SELECT mhc_gst FROM hospital WHERE ho_code = @p0", strHoCode)
        End Function

    End Class

    Public Class OPBillBLL

        Public Function GetCurrencyAsDt() As DataTable
            ' No ORDER BY is used, and the callers shown read only the first row.
            Return GetTable("SELECT currancy, coinnotation FROM currency")
        End Function

    End Class

    Public Class PharmacyStoreBLL

        Public Function GetCurrency() As DataTable
            ' Delegating here makes both classes read the same currency row.
            Return New OPBillBLL().GetCurrencyAsDt()
        End Function

        ''' <summary>Every tax code with its rate; strTxCode is not used by the queries the page makes.</summary>
        Public Function GetTax(ByVal strTxCode As String) As DataTable
            Return GetTable("SELECT tx_code, taxper FROM tax ORDER BY tx_code")
        End Function

    End Class

    Public Class RegistrationBLL

        Public Function GetPANCardDetails(ByVal strPtNo As String) As String
            Dim dtPatient As DataTable = GetTable("SELECT ptc_pancard FROM patient WHERE pt_no = @p0", strPtNo)
            ' A missing patient and a null ptc_pancard both give "".
            Return If(dtPatient.Rows.Count > 0, dtPatient.Rows(0)("ptc_pancard") & "", "")
        End Function

    End Class

    Public Class MenuBLL

        ''' <summary>The menu rights (CMENU_UNIQUEID) a user holds in a module of a hospital.</summary>
        Public Function GetUserMenuData(ByVal strHoCode As Object, ByVal strUserCode As Object, ByVal strUserName As Object,
                                        ByVal strModule As String, ByVal strMenuType As String, ByVal strMenuId As String) As DataTable
            ' Only hospital, user and module filter the rows. The user name, menu type and menu id
            ' take no part in the query.
            Return GetTable("SELECT cmenu_uniqueid FROM user_menu WHERE um_hocode = @p0 AND um_uscode = @p1 AND um_module = @p2",
                            strHoCode, strUserCode, strModule)
        End Function

    End Class

    Public Class ApproximateBLL

        Public Function GetIPParamDetails(ByVal strHoCode As Object) As DataTable
            Return GetTable("SELECT ipc_phcode, ipn_netdecround, ipn_crdecround FROM ip_param WHERE ipc_hocode = @p0", strHoCode)
        End Function

    End Class

    Public Class PortalUserBLL

        ''' <summary>The hospital's portal settings row with its default portal user and that user's name.</summary>
        Public Function GetPortalSettings(ByVal strHoCode As String) As DataTable
            ' The LEFT JOIN keeps the settings row when the default user has no users row;
            ' usc_name is then null.
            Return GetTable("SELECT p.psc_defportaluscode, u.usc_name FROM portal_settings p " &
                            "LEFT JOIN users u ON u.usc_code = p.psc_defportaluscode WHERE p.psc_hocode = @p0", strHoCode)
        End Function

    End Class

End Namespace

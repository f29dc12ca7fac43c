' Spells an amount in English words using crore, lakh, thousand and hundred groups. The whole part
' is split into groups and each group is spelled from fixed word tables. The paise are spelled by
' a recursive call on the two-digit fraction. Currency and coin names come from the first row of
' the table returned by PharmacyStoreBLL.GetCurrency, and are added only when the fraction is
' nonzero.
Imports System.Text
Imports Cylaza.Mediware.CAS.Core

Partial Class IP_PrintDisbill
    Inherits System.Web.UI.Page

    Public Shared Function NumberToWords(ByVal Num As Decimal) As String
        Dim i, j, Position, UnitsDigit As Integer
        Dim TensDigit, HundredsDigit As Integer
        Dim NewNumInt As Integer
        Dim NewNumDec As Decimal
        Dim strFirst As String
        Dim TwoNos(9) As String
        Dim AboveTen(9) As String
        Dim Tys(7) As String
        Dim Higher(2) As String
        Dim ThreeDigits(4) As Integer
        Dim dtCurrencyDetails As New DataTable
        Dim strResult As StringBuilder = New StringBuilder
        Dim strFinal As String

        ' Rounding to two places first keeps the fraction whole, so 1234.567 becomes 1234.57 and
        ' the paise work out to 57.
        Num = FormatNumber(Num, 2, TriState.False, TriState.UseDefault, TriState.False)
        NewNumInt = Math.Floor(Num)
        NewNumDec = (Num - NewNumInt) * 100

        TwoNos(0) = ""
        TwoNos(1) = "One "
        TwoNos(2) = "Two "
        TwoNos(3) = "Three "
        TwoNos(4) = "Four "
        TwoNos(5) = "Five "
        TwoNos(6) = "Six "
        TwoNos(7) = "Seven "
        TwoNos(8) = "Eight "
        TwoNos(9) = "Nine "

        AboveTen(0) = "Ten "
        AboveTen(1) = "Eleven "
        AboveTen(2) = "Twelve "
        AboveTen(3) = "Thirteen "
        AboveTen(4) = "Fourteen "
        AboveTen(5) = "Fifteen "
        AboveTen(6) = "Sixteen "
        AboveTen(7) = "Seventeen "
        AboveTen(8) = "Eighteen "
        AboveTen(9) = "Nineteen "

        Tys(0) = "Twenty "
        Tys(1) = "Thirty "
        Tys(2) = "Fourty "
        Tys(3) = "Fifty "
        Tys(4) = "Sixty "
        Tys(5) = "Seventy "
        Tys(6) = "Eighty "
        Tys(7) = "Ninety "

        Higher(0) = "Thousand "
        Higher(1) = "Lakh "
        Higher(2) = "Crore "

        Position = 0

        ' Only a zero amount returns "Zero"; 0.50 goes on to its paise.
        If NewNumInt = 0 AndAlso NewNumDec = 0 Then
            Return "Zero"
        End If

        ' Three digits go to units, two each to thousands and lakhs, and the rest to crores. For
        ' example, 12345678 gives 678, 45, 23 and 1.
        ThreeDigits(0) = CInt(Math.Floor(NewNumInt Mod 1000))
        ThreeDigits(1) = CInt((Math.Floor(NewNumInt / 1000)))
        ThreeDigits(2) = CInt((Math.Floor(NewNumInt / 100000)))
        ThreeDigits(1) = CInt(Math.Floor(ThreeDigits(1) - 100 * ThreeDigits(2)))
        ThreeDigits(3) = CInt((Math.Floor(NewNumInt / 10000000)))
        ThreeDigits(2) = CInt(Math.Floor(ThreeDigits(2) - 100 * ThreeDigits(3)))


        ' Finds the highest nonzero group so that spelling starts there.
        For i = 3 To 0 Step -1
            If ThreeDigits(i) <> 0 Then
                Position = i
                Exit For
            End If
        Next
        For j = Position To 0 Step -1
            If ThreeDigits(j) = 0 Then
                Continue For
            End If
            ' For 678 the units digit is 8, 678/10 floors to 67 and the hundreds digit is 6, so
            ' the tens digit becomes 67 - 60 = 7.
            UnitsDigit = CInt(Math.Floor(ThreeDigits(j) Mod 10))
            TensDigit = CInt(Math.Floor(ThreeDigits(j) / 10))
            HundredsDigit = CInt(Math.Floor(ThreeDigits(j) / 100))
            TensDigit = TensDigit - (10 * HundredsDigit)
            If HundredsDigit > 0 Then
                strResult.Append(TwoNos(HundredsDigit) + "Hundred ")
            End If
            If UnitsDigit > 0 Or TensDigit > 0 Then
                If HundredsDigit > 0 Then
                    strResult.Append(" and ")
                End If
                ' Teens index AboveTen by the units digit, and Tys starts at twenty, hence the
                ' offset of 2.
                If TensDigit = 0 Then
                    strResult.Append(TwoNos(UnitsDigit))
                ElseIf TensDigit = 1 Then
                    strResult.Append(AboveTen(UnitsDigit))
                Else
                    strResult.Append(Tys(TensDigit - 2) + TwoNos(UnitsDigit))
                End If
            End If
            ' Groups above the lowest get a scale word: group 1 gets Thousand, 2 gets Lakh and 3
            ' gets Crore.
            If j <> 0 Then
                strResult.Append(Higher(j - 1))
            End If
        Next
        strFirst = ""
        ' The paise are a whole number below 100, so the recursive call has no fraction of its own
        ' and returns bare words.
        If NewNumDec > 0 Then
            strFirst = NumberToWords(NewNumDec)
        End If
        strFinal = ""
        Dim PharmacyStoreBLLObj As PharmacyStoreBLL = New PharmacyStoreBLL()
        dtCurrencyDetails = PharmacyStoreBLLObj.GetCurrency()
        ' Without paise the bare words are returned with no currency name.
        If strFirst.Trim.Length > 0 Then
            strFinal = strResult.ToString() & dtCurrencyDetails.Rows(0).Item("CURRANCY") & " and " & strFirst & dtCurrencyDetails.Rows(0).Item("COINNOTATION") & " Only"
        Else
            strFinal = strResult.ToString()
        End If
        Return (strFinal)
    End Function

End Class

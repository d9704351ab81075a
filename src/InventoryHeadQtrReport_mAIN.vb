' Collects a date range and a set of head-quarter numbers, then runs the head-quarter inventory
' report over them. The dates come from the arguments, or from the company year when either is
' missing, and then pass through the date dialog. Districts with sales or transfer-outs in that
' range are offered in a selection grid, and the checked rows become a comma-separated number
' list. That list and the dates are pushed onto the display record and passed to
' InventoryHeadQtrReport. The stack counter and the record array are returned in a ListDictionary.
Partial Public Class PmsMGTReportNet4
    Public Function InventoryHeadQtrReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                                   ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                   ByVal DispStack As Integer, ByVal DispRecord(,) As Object, _
                                      ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                                      Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and the next statement runs, so a failed query or grid call
        ' leaves variables at their defaults instead of stopping the method.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim sql As String
        Dim strfromdate As String
        Dim strtodate As String
        Dim selectstring, ColWidth, ColAlign As String
        Dim J, K As Integer
        Dim CusAccCode As String
        Dim Report1 As New ADODB.Connection
        ADOStrcnn = constring
        Report1.Open(constring)
        myform.MSHFlexGrid1.Rows = 0

        myform.MSHFlexGrid1.set_Cols(0)
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim Ldtim As Date
            Dim rs1 As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs1.Open(sql, Report1, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date that was never set is the default Date value, which compares equal to
            ' "12:00:00 AM"; if either bound is missing, the company year from the first row of
            ' company is used.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs1.Fields("yearto").Value
                cdt1.AddDays(1)
                Ldtim = rs1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs1.Close()
            ' In this branch the date dialog is shown even when both dates were supplied, while
            ' the other branch shows it only for a missing date.
            If Sk_CallDateDialog(constring, 0) = 5 Then Report1.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Report1.Close() : Exit Function
            End If
        End If

        ' The escaped slashes give a literal "/" whatever the regional separator, so the
        ' month-first text matches what the # date literals in the query read as month/day/year.
        strfromdate = Format(cdt1, "MM\/dd\/yyyy")
        strtodate = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        ' The union lists each district having a sale or transfer-out invoice in the range; the
        ' right joins keep invoices whose party or district has no match, giving a row with empty
        ' name and number.
        sql = "select distinct district.districtname,district.districtno from " & _
              "(district right join party on party.partydistrict=district.districtno)" & _
              "right join sale on sale.pcode=party.pcode where sale.invdate between # " & strfromdate & _
              "# and # " & strtodate & "#  union select distinct district.districtname,district.districtno from " & _
              "(district right join party on party.partydistrict=district.districtno)right join " & _
              "TRANSFEROUT on TRANSFEROUT.pcode=party.pcode where TRANSFEROUT.invdate between # " & _
              strfromdate & "# and # " & strtodate & "# order by district.districtname"

        selectstring = "SELECT HEAD QTR NAME, NO"
        ColWidth = "1,1"
        ColAlign = "3000,2000"
        Sk_LoadCusparty(sql, 0, selectstring, ColAlign, ColWidth, 1, Report1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        'Exit if Rejected pressed
        If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_FrmCusparty.Close() : Report1.Close() : Exit Function
        'check if all is checked
        Dim ChkAll As Integer
        ChkAll = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SK_FrmCusparty.Close() : Report1.Close() : Exit Function
        ' Row 0 is skipped as the header; a 1 in column 1 marks a checked row and column 3 holds
        ' its number, so checking rows with numbers 4 and 7 gives "4,7".
        For J = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(J, 1) = 1 Then
                If CusAccCode = "" Then
                    CusAccCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(J, 3)
                Else
                    CusAccCode = CusAccCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(J, 3)
                End If
                K = K + 1
                ChkAll = ChkAll + 1
            End If
        Next
        'to prepare report for all entry
        If ChkAll = 0 Then
            For J = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If CusAccCode = "" Then
                    CusAccCode = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(J, 3)
                Else
                    CusAccCode = CusAccCode & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(J, 3)
                End If
                K = K + 1
            Next
        End If
        ' Reached only when every taken row has a blank number, so no report is run.
        If CusAccCode = "" Then SK_FrmCusparty.Close() : Report1.Close() : Exit Function
        SK_FrmCusparty.Close()
        Report1.Close()

        ' DispStack is passed by value, so the new count reaches the caller only through the
        ' returned dictionary, while writes to the DispRecord array are visible to the caller
        ' directly.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Inventory No./Head Qtr. Wise Report" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strfromdate
        DispRecord(DispStack, 4) = strtodate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CusAccCode

        InventoryHeadQtrReport(myform, constring, strfromdate, strtodate, cdt1, cdt2, CusAccCode, LoginOperator, RptMenuPath, RptLegend, 0)

        ' Key "1" carries the new stack count and key "2" the filled record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
    End Function
End Class

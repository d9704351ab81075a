' Runs an HQtr-wise report. It opens an ADODB connection, settles the date range and shows a
' selection form for invoice type and HQtr. The ticks become a type code and a "$"-joined HQtr
' list, which are handed to SK_CommonReport. The chosen parameters are pushed onto the caller's
' DispRecord stack at the next DispStack slot, and the new index and array come back in a
' ListDictionary under keys "1" and "2". Under On Error Resume Next a failing step does not stop
' the method; later steps run on whatever values remain.
Partial Public Class PmsMGTReportNet4
    '************************   Optional Paramaters *****************
    'RptMenuPath,RptLegend,letterformat
    Function SK_CommonReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                                  ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, _
                                  ByVal DispRecord(,) As Object, ByVal LoginOperator As String, _
                                  Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", _
                                  Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim err As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        cn.Open(constring)
        Dim cldtfromto, cDate1, cDate2 As String
        ' Clears the target form's grid and captions before any early exit, so a cancelled run
        ' leaves an empty report.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            Dim mdate1 As Date
            cldtfromto = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(cldtfromto, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or that shows only midnight, counts as unset, and the
            ' range then falls back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                mdate1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A result of 5 from the date dialog cancels the run, and the connection is closed
            ' before leaving.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        cDate1 = Format(cdt1, "MM/dd/yyyy")
        cDate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim filterstring, SQLText, fld1, fld2, Condparm, fld1width, fld2width, Condparm1, ReportName As String
        filterstring = "|SL|SALE, TRANSEROUT"
        fld1width = "3000"
        fld2 = "HQtr NAME, HQtr NO"
        Condparm = "1"
        Condparm1 = "1,1"
        fld1 = "SELECT TYPE"
        fld2width = "5000,1000"
        SQLText = "select district.districtname,district.districtno from district order by district.districtname"
        ReportName = "Select Invoice Type / HQtr Wise Report"
        ' Fills the selection form. The first grid lists the invoice types from filterstring, and
        ' the second lists district names and numbers ordered by name, with the given column
        ' widths.
        Call Sk_LoadCusparty(filterstring, 1, fld1, fld1width, Condparm, 1, cn, 0, "", "", SQLText, 0, fld2, fld2width, Condparm1, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, ReportName, "", "", False)
        Dim icnt As String, cnt, checkinactive, hqtrno As Integer, hqtrstring, party As String
        ' A ticked reject box on the selection form ends the run without a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        icnt = SK_FrmCusparty.MSHFlexGrid2.Rows
        Dim pcodeList(icnt), pnameList(icnt) As Object

        ' Maps the two type ticks in column 1 to a code: both or neither ticked gives 3, only row
        ' 1 gives 1, and only row 2 gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            checkinactive = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            checkinactive = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                checkinactive = 2
            End If
        End If
        Dim m As Integer, n As Integer
        n = 0
        ' A row count of 1 means the HQtr grid holds only its header row, so there is nothing to
        ' report.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
        ' Joins the column 2 names of ticked rows with "$". For example, rows A, B and C with A
        ' and C ticked give "A$C" and a count of 2.
        For m = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 1) = 1 Then
                If party = "" Then party = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 2) Else party = party & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 2)
                cnt = cnt + 1
                n = n + 1
            End If
        Next m
        ' With no row ticked, every listed name is taken ("A$B$C"), and the count stays 0.
        If n = 0 Then
            For m = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If party = "" Then party = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 2) Else party = party & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(m, 2)
            Next m
        End If
        If party = "" Then cn.Close() : Exit Function
        cn.Close()
        SK_FrmCusparty.Close()
        If cn.State = 1 Then cn.Close()
        hqtrno = cnt
        hqtrstring = party
        ' Each call takes a new slot, so the caller's array must have room for row DispStack+1 and
        ' columns 0 to 9.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Hqr/Party Wise Inventory Report|PMS|" & Sk_ListBoxId.Sk_reports
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cDate1
        DispRecord(DispStack, 4) = cDate2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(hqtrno)
        DispRecord(DispStack, 8) = CStr(checkinactive)
        DispRecord(DispStack, 9) = hqtrstring
        Call SK_CommonReport(myform, constring, cDate1, cDate2, cdt1, cdt2, checkinactive, party, LoginOperator, RptMenuPath, RptLegend, 0)
        ' The updated index has to be returned because DispStack is passed ByVal and the caller
        ' never sees the increment.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class

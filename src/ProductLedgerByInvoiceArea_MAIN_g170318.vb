' Collects a date range and a set of areas, then runs the product ledger by invoice report for
' them. It opens an ADO connection and settles the dates from the company year or a date dialog.
' It then lists the areas that have sales in that range on the shared selection form, and reads
' back the ticked area numbers and the batch-detail switch. Finally it records the run's
' parameters on the caller's display stack and hands them to the report routine.
Partial Public Class PmsMGTReportNet4
    Sub ProductLedgerByInvoiceArea_MAIN_g170318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection : ADOStrcnn = constring : cn.Open(constring)
        cdt1 = cddt1 : cdt2 = cddt2
        ' When the universal report date is off, the company year bounds become the defaults if
        ' either passed date is not a date or equals 12:00:00 AM. In both branches the date dialog
        ' is shown afterwards.
        If UseReportDateUniv = False Then
            Dim RSCP As New ADODB.Recordset
            Dim STR1 As Object = "SELECT yearfrom, yearto,prefix From company"
            RSCP.Open(STR1, cn, 3, -1)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = RSCP.Fields("yearfrom").Value : cdt1.AddDays(-1)
                cdt2 = RSCP.Fields("yearto").Value : cdt1.AddDays(1)
                h_cdt1 = RSCP.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            RSCP.Close() : Sk_CallDateDialog(constring, 0)
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then : Sk_CallDateDialog(constring, 0) : End If
        End If
        ' The MM/dd/yyyy text feeds the # date literals in the SQL below.
        Dim D1 As Object = Format(cdt1, "MM/dd/yyyy") : Dim D2 As Object = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        ' DISTINCT gives one row per area with at least one invoice in the range. The left joins
        ' still return a row, with empty area fields, for a sale whose party has no district or
        ' area.
        Dim STR As Object = "SELECT DISTINCT area.areaname, area.areano FROM ((sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT) left join area on area.areano=district.areano" & " " & "WHERE SALE.INVDATE between # " & D1 & "# and # " & D2 & "# ORDER BY AREANAME"
        Dim mshwid As Object = "3000,1500" : Dim mshalg As Object = "1,1"
        Dim arg1 As Object = "SELECT AREA NAME, NO" : Dim arg2 As Object = "BATCH WISE DETAIL" : Dim arg3 As Object = "SELECT TYPE" : Dim arg4 As Object = "3000" : Dim arg5 As Object = "1"

        ' The form shows the areas in MSHFlexGrid1 and the single "BATCH WISE DETAIL" option in
        ' MSHFlexGrid2. Both are read from the form after this call.
        Sk_LoadCusparty(STR, 0, arg1, mshwid, mshalg, 1, cn, 0, "", "", arg2, 1, arg3, arg4, arg5, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A checked cbCheckReject ends the run with nothing reported.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Sub
            Dim TTY As Object = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Sub
            Dim i As Object
            Dim temp, temp1 As Object
            ' Row 0 is the header, so rows start at 1. A 1 in column 1 marks a tick, and column 3
            ' is collected, so ticks on rows with values 7 and 12 give temp "7,12".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If temp = "" Then temp = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) Else temp = temp & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    temp1 = temp1 + 1 : TTY = TTY + 1
                End If
            Next i
            ' With nothing ticked, every listed row is taken, so an empty choice means all areas.
            If TTY = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If temp = "" Then temp = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3) Else temp = temp & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    temp1 = temp1 + 1
                Next i
            End If
            Dim Tse As Object
            ' Tse is 1 when BATCH WISE DETAIL is ticked.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then Tse = 1 Else Tse = 0
            Dim arg6 As Object
            If temp = "" Then cn.Close() : Exit Sub
            cn.Close()
            ' Incrementing first gives each run a fresh DispRecord row, with slots 0 to 8 holding
            ' the title, form, connection string, both date forms, area list and batch flag.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Product Wise Ledger By Invoice For Head Qtr"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(D1)
            DispRecord(DispStack, 4) = CStr(D2)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(temp)
            DispRecord(DispStack, 8) = CStr(Tse)
            ProductLedgerByInvoiceArea_g170318(myform, constring, D1, D2, cdt1, cdt2, temp, Tse, LoginOperator, RptMenuPath, RptLegend, 0)
            Exit Sub
hell:
            MsgBox(Err.Description & " " & Err.Number)
            Resume Next
        End If
    End Sub
End Class

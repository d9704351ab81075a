' Builds a head-quarter-wise target report for a chosen range of months. It settles the date range
' from the passed dates, the company's financial year or a date dialog. It lists each month in
' that range and shows a picker filled with the month list and a District/Target query. The ticked
' rows, or every row when none is ticked, are joined into comma-separated lists. The call's values
' are then pushed onto the shared DispRecord stack and handed to the report routine. Every exit
' before the report runs closes the connection opened at the start.
Partial Public Class PmsMGTReportNet4

    'SK_TargetHQRReportMonthwise_main
    Public Function SK_TargetHQRReportMonthwise_main_g25042019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Errors do not stop the method: a failing step falls through to the next line, so a
        ' failed query or missing field leaves variables at their defaults.
        On Error Resume Next
        Dim i, j, c As Object
        Dim rssk, rssk2, rssk7 As ADODB.Recordset
        Dim SqlStr, SqlStr2, SqlStr7 As String
        Dim jcd, fromdate, todate As Date
        Dim qrycriteria, prevdate, CurrDate As String
        Dim prevdateR, CurrDateR As Date
        Dim brokerProduct As String
        Dim vProduct, brokerProductType As String
        Dim BrokerAddr As Boolean, custAddr As Boolean, prevMonth As Boolean
        Dim ssk2 As ADODB.Recordset
        Dim ssk2Sql As String
        Dim vFirmName As String, vAddr1 As String, vAddr2 As String, vAddr3 As String
        Dim mail As Boolean, Every, Frequency, firmname, firmaddr, UserIdentity As String, localdispstack, Message, Time As String
        Dim okdispstack As Integer
        Dim ShowProductWiseValue As Boolean
        Dim vLH, vFH, vHA, vHT, vTRW, vOBW, vOBHO, vHO, vIG, vAH, vCTL, vHSP As Double, Monthstring As String, mfincyear As Double
        Dim rscdstk, rst2 As ADODB.Recordset, sqls, sqlstr1, rssundaysaturday As String, t1date, TDateWorking As Long, t2date As Date, t3date, lmatured As Long, TMatureWorking As Long, TDateHoliday As Long
        Dim hoqty, vMth, MatureDate, first, fnd, last As Double, salestaffno, salestaffname As String, savetarget, dValDef, megdealno As String, savebasic, qtydef, totqtydef As Double
        Dim ConnADO As ADODB.Connection
        Dim retval As Object
        Dim retval2() As Object
        Dim ajk_main As String
        Dim nn As Integer
        Dim UserReptCusnos As String
        Dim mfnosk As String

        ConnADO = New ADODB.Connection
        ' ADOStrcnn, cdt1 and cdt2 are not declared in this method, so setting them changes state
        ' that lives outside this call.
        ADOStrcnn = constring
        ConnADO.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        ' When the universal report date is off, the company row's yearfrom and yearto fill in for
        ' a passed date that is missing, or whose value equals CDate("12:00:00 AM"), the default
        ' Date value.
        If UseReportDateUniv = False Then
            rssk = New ADODB.Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            rssk.Open(SqlStr, ConnADO, ADODB.CursorTypeEnum.adOpenStatic)

            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = rssk.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssk.Fields("yearto").Value
                cdt1.AddDays(1)
                fromdate = rssk.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssk.Close()
            ' A dialog return of 5 ends the method without a report.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then ConnADO.Close() : Exit Function
        Else
            ' With the universal report date on, the dialog is shown only when a date is missing,
            ' and the company row is not read.
            If Not IsDate(cdt1) Or cdt1 = CDate("12:00:00 AM") Or Not IsDate(cdt2) Or cdt2 = CDate("12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then ConnADO.Close() : Exit Function
            End If
        End If

        ' The MM/dd/yyyy text feeds the #...# date literals in SqlStr2, which are read in
        ' month/day order.
        prevdate = Format(cdt1, "MM/dd/yyyy")
        CurrDate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1 : cddt2 = cdt2
        ' Starting at the first of cdt1's month counts a partial first month, and the loop's <=
        ' test keeps cdt2's month. Example: 15 Apr 2019 to 10 Jun 2019 gives "Apr 19,May 19,Jun
        ' 19" and mfincyear 3.
        jcd = DateSerial(Year(cdt1), Month(cdt1), 1)
        todate = cdt2
        Do While jcd <= todate
            If Monthstring = "" Then
                Monthstring = Format(jcd, "MMM yy")
            Else
                Monthstring = Monthstring & "," & Format(jcd, "MMM yy")
            End If
            jcd = DateAdd("M", 1, jcd)
            mfincyear = mfincyear + 1
        Loop
        ' ReDim to mfincyear gives room for every month; retval later holds the picked months
        ' and is cut to their number.
        ReDim retval(mfincyear)
        ReDim retval2(mfincyear)

        ' Only districts that have a Target row inside the range appear, once per name and number,
        ' sorted by name.
        SqlStr2 = "Select Distinct District.Districtname As Hqr, district.districtno From Target INNER JOIN " & _
                 "District On Target.Districtno = District.Districtno Where Target.targetmonth Between #" & prevdate & "# And #" & CurrDate & "#  order by District.Districtname "
        Dim Sqlcol As String, arrlen As String, ShowCol As String, defaultOrderBy As String, title As String, opt1 As String, opt2 As String
        Sqlcol = "SELECT DISTRICTNAME, DISTRICT NO"
        arrlen = "3000,1000"
        title = "|SL|SALE,TRANSFEROUT,TOTAL QTY VALUE"
        defaultOrderBy = "3000"
        opt2 = "1"
        opt1 = "SELECT TYPE"
        ' The picker leaves its choices on SK_FrmCusparty, and the code below reads them from that
        ' form's grids and checkbox.
        SK_LoadCusparty(Monthstring, 1, opt1, defaultOrderBy, opt2, 1, ConnADO, 0, "", "", SqlStr2, 0, _
                    Sqlcol, arrlen, ShowCol, 1, ConnADO, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", _
                    0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A ticked reject box on the picker ends the method.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            ConnADO.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ConnADO.Close()
            Exit Function
        End If
        Dim ccount As Integer = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            ConnADO.Close()
            Exit Function
        End If
        ' Column 1 holds the tick flag and column 3 the value. Values join without quotes, so
        ' ticked 12 and 15 give "12,15".
        For c = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(c, 1) = 1 Then
                If ajk_main = "" Then
                    ajk_main = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(c, 3)
                Else
                    ajk_main = ajk_main & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(c, 3)
                End If
                nn = nn + 1
                ccount = ccount + 1
            End If
        Next
        ' When no row is ticked, every row is taken.
        If ccount = 0 Then
            For c = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If ajk_main = "" Then
                    ajk_main = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(c, 3)
                Else
                    ajk_main = ajk_main & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(c, 3)
                End If
                nn = nn + 1
            Next
        End If

        ccount = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            ConnADO.Close()
            Exit Function
        End If
        ' Column 2 values go both into retval and, quoted, into mfnosk. Ticked A and B give
        ' "'A','B'".
        For c = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 1) = 1 Then
                retval(ccount) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 2)
                If mfnosk = "" Then
                    mfnosk = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 2) & "'"
                Else
                    mfnosk = mfnosk & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 2) & "'"
                End If
                nn = nn + 1
                ccount = ccount + 1
            End If
        Next
        If ccount = 0 Then
            For c = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                retval(ccount) = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 2)
                If mfnosk = "" Then
                    mfnosk = "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 2) & "'"
                Else
                    mfnosk = mfnosk & "," & "'" & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(c, 2) & "'"
                End If
                nn = nn + 1
                ccount = ccount + 1
            Next
        End If
        ' ccount is at least 1 here, because the grid had rows below its header and the fallback
        ' loop takes them all.
        ReDim Preserve retval(ccount - 1)
        ' An empty ajk_main, for example from blank column 3 cells, ends the method without a
        ' report.
        If ajk_main = "" Then
            ConnADO.Close()
            Exit Function
        End If

        ' The connection and picker form are not needed past this point; the report routine
        ' receives the connection string instead.
        ConnADO.Close()
        SK_FrmCusparty.Close()
        If ConnADO.State = 1 Then
            ConnADO.Close()
        End If

        ' A new DispRecord row is used for each call. Slot 0 joins the title, "PMS" and 5 with
        ' pipes, and slots 1 to 12 hold the values passed to the report call below.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Head Qtr Wise Sale/Credit Report|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = prevdate
        DispRecord(DispStack, 4) = CurrDate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = UserReptCusnos
        DispRecord(DispStack, 8) = ajk_main
        DispRecord(DispStack, 9) = brokerProduct
        DispRecord(DispStack, 10) = brokerProductType
        DispRecord(DispStack, 11) = mfnosk
        DispRecord(DispStack, 12) = CStr(retval)
        ' UserReptCusnos, brokerProduct and brokerProductType are never assigned in this method,
        ' so they go out as their defaults, and CBool(Val(...)) of the last turns into False.
        SK_TargetHQRReportMonthwise_g25042019(myform, constring, prevdate, CurrDate, cdt1, cdt2, UserReptCusnos, ajk_main, brokerProduct, CBool(Val(brokerProductType)), mfnosk, retval, LoginOperator, RptMenuPath, RptLegend, 0)
        Exit Function
    End Function
End Class

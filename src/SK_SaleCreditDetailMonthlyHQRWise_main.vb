' Shows a month / district / invoice-type selection form for a head-quarter-wise sale and credit
' report, turns the ticked choices into filter strings, and then runs the report with them. The
' date range comes from the caller's dates, the company year bounds or the date dialog, and is
' kept in the shared cdt1 and cdt2 fields. The selection form fills SK_FrmCusparty grids that are
' read only after Sk_LoadCusparty returns. The parameters are pushed onto the caller's
' DispStack/DispRecord stack before the report runs, and both are handed back in a ListDictionary.
Imports ADODB

Partial Public Class PmsMGTReportNet4

    Function SK_SaleCreditDetailMonthlyHQRWise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or grid read does
        ' not stop the function. Each early Exit Function returns Nothing rather than the
        ' dictionary.
        On Error Resume Next
        Dim intj As Object
        Dim ObjPmsErrorLog As New clsPmsErrorLog()
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2
        Dim sqlst, fromdate, todate As String
        Dim TranMonth As Object
        Dim monthcnt As String
        Dim Typestring() As String
        Dim selfield, field, title, width, searchfld, Tstr As String
        Dim RptOn As Integer
        Dim ProgTotalStr As String
        Dim ArySubTotal As Object
        Dim FilStr As String
        Dim FilterType As Integer
        Dim curdate, lastdate As Date

        'Find Date Range
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            sqlst = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sqlst, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A date that equals plain midnight is treated as not given. In that case the
            ' company's yearfrom and yearto become the range.
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value
                cdt1.AddDays(1)
                fromdate = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 cancels the report. This path always shows the dialog, whatever
            ' the dates.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If (Not IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                ' With UseReportDateUniv set, the dialog appears only when a date is missing or
                ' midnight.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' The loop starts on the first day of the start month, so a partial first month still gets
        ' its label. For example, a range from the 15th of one month to the 10th of the month two
        ' later yields three "MMM yy" labels and monthcnt 3.
        curdate = DateSerial(Year(cdt1), Month(cdt1), 1)
        lastdate = cdt2
        ' One label is added per step of one month from the first day of the start month, so
        ' every calendar month that the range touches gets a label.
        Do While curdate <= lastdate
            If TranMonth = "" Then
                TranMonth = Format(curdate, "MMM yy")
            Else
                TranMonth = TranMonth & "," & Format(curdate, "MMM yy")
            End If
            curdate = DateAdd("M", 1, curdate)
            monthcnt = monthcnt + 1
        Loop

        ' Both arrays have upper bound monthcnt, which leaves one spare slot beyond the month
        ' count.
        ArySubTotal = New Object(monthcnt) {}
        Typestring = New String(monthcnt) {}

        field = "Select Districtname,districtno From district order By Districtname"
        title = "DISTRICT NAME, DISTRICT NO"
        width = "3000,1000"
        selfield = "|SL|SALE,TRANSFER OUT,TOTAL QTY VALUE"
        searchfld = "3000"
        Tstr = "1"
        Dim sqlTmp As String = "SELECT TYPE"
        Dim CusReportName As String

        CusReportName = "Select Month / District / Invoice Type Report"
        ' The comma-separated month labels, the district query with its titles and widths, and the
        ' sale type choices all go to the selection form. The form's grids are read below.
        Sk_LoadCusparty(TranMonth, 1, sqlTmp, searchfld, Tstr, 1, cn, 0, "", "", field, 0, title, width, "", 1, cn, selfield, 1, sqlTmp, searchfld, Tstr, 1, cn, "", 0, "", "", "", 0, Nothing, "", False, False, False, False, False, False, False, False, CusReportName)

        ' The form's reject box means the user cancelled. A first grid with only its header row
        ' means there is nothing to choose.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' Row 1 and row 2 of the third grid are flags. Both ticked, or neither ticked, gives RptOn
        ' 3. Only row 1 ticked gives 1, and only row 2 ticked gives 2.
        If (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 0) Then
            RptOn = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            RptOn = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            RptOn = 2
        End If

        'For Party
        'ProgTotalStr as Defining Program Total String/Filter('AC1','AC222') for use in Where Condition in SQL String
        Dim CustCntval, CustPartystr As Integer
        CustCntval = 0

        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' The column-3 values of the ticked rows are joined with commas. If no row is ticked, the
        ' loop below takes every row instead.
        For intj = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(intj, 1) = 1 Then
                If ProgTotalStr = "" Then
                    ProgTotalStr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(intj, 3)
                Else
                    ProgTotalStr = ProgTotalStr & "," & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(intj, 3))
                End If
                ' CustPartystr keeps counting across this grid and the first grid. It ends as the
                ' total number of values used from both.
                CustPartystr = CustPartystr + 1
                CustCntval = CustCntval + 1
            End If
        Next
        If CustCntval = 0 Then
            For intj = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If ProgTotalStr = "" Then
                    ProgTotalStr = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(intj, 3)
                Else
                    ProgTotalStr = ProgTotalStr & "," & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(intj, 3))
                End If
                CustPartystr = CustPartystr + 1
            Next
        End If

        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
            ' FilterType is an Integer, so the True or False from the row-3 flag is stored as -1
            ' or 0.
            FilterType = True
        Else
            FilterType = False
        End If

        CustCntval = 0
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' The column-2 values of the ticked rows are stored in ArySubTotal in order and quoted
        ' into FilStr, for example 'A','B'. If none are ticked, every row is used.
        For intj = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(intj, 1) = 1 Then
                ArySubTotal(CustCntval) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(intj, 2)
                If FilStr = "" Then
                    FilStr = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(intj, 2) & "'"
                Else
                    FilStr = FilStr & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(intj, 2) & "'"
                End If
                CustPartystr = CustPartystr + 1
                CustCntval = CustCntval + 1
            End If
        Next
        If CustCntval = 0 Then
            For intj = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ArySubTotal(CustCntval) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(intj, 2)
                If FilStr = "" Then
                    FilStr = "'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(intj, 2) & "'"
                Else
                    FilStr = FilStr & ",'" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(intj, 2) & "'"
                End If
                CustPartystr = CustPartystr + 1
                CustCntval = CustCntval + 1
            Next
        End If

        If ProgTotalStr = "" Then
            cn.Close()
            Exit Function
        End If
        ' The connection is closed before the report runs. The report itself receives only the
        ' connection string.
        cn.Close()

        '----------for reporting in Multiple SalesPerson Sale Detail Bill Wise
        DispStack = DispStack + 1
        ' Slot 0 holds a pipe-delimited heading, followed by every argument needed to run this
        ' report again.
        DispRecord(DispStack, 0) = "Head Qtr Wise Sale/Credit Report" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = fromdate
        DispRecord(DispStack, 4) = todate
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = RptOn
        DispRecord(DispStack, 8) = ProgTotalStr
        DispRecord(DispStack, 9) = CustPartystr
        DispRecord(DispStack, 10) = FilterType
        DispRecord(DispStack, 11) = FilStr
        DispRecord(DispStack, 12) = ArySubTotal

        SK_SaleCreditDetailMonthlyHQRWise(myform, constring, fromdate, todate, cdt1, cdt2, RptOn, ProgTotalStr, CustPartystr, FilterType, FilStr, ArySubTotal, LoginOperator, RptMenuPath, RptLegend)
        ' Key "1" holds the new stack depth and key "2" holds the record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        'End of Reporting in Multiple SalesMan Sale Detailbill Wise
        Return retval11
    End Function

    '****************For Party Code End here
End Class

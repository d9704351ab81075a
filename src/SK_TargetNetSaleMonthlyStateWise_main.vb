' Builds a state-wise monthly target and net sale report over a date range. It first settles the
' range, either from the caller or the company's financial year, and lets a date dialog adjust it.
' It then lists every month the range touches and opens a selection form for the sale type, the
' states and the months. The chosen values come back from that form's grids and are packed into
' one frame on the caller's display stack. That frame is passed to the report routine, and the
' stack and its new depth are returned together.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4

    Function SK_TargetNetSaleMonthlyStateWise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement, including the connection open or a late-bound grid call, is
        ' skipped and execution carries on with the next line.
        On Error Resume Next
        Dim i As Object
        Dim ObjErrorLog As New clsPmsErrorLog
        Dim Pmsconn As Connection
        Pmsconn = New Connection
        Pmsconn.Open(constring)
        ' Empties the caller's grid, label and caption before anything else, so a cancelled run
        ' leaves a blank form rather than the previous report.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        ' cdt1 and cdt2 hold the working range from here on, and the date dialog and later steps
        ' read them rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim Rs As Recordset, SQLStr As String
        Dim sv_FromDate As String
        Dim sv_ToDate As String
        Dim HeadStr As String
        Dim lbmonth As String
        Dim tmonth As Date
        Dim fMonth As String
        Dim lMonth As String
        Dim SubShow As Integer
        Dim ArrCtr As Integer
        Dim sv_cusparty As Integer
        Dim sv_cuspartyname As String
        Dim f_sv_cuspartyname As String
        Dim sv_SaleLocal As String
        Dim sv_cc_serialno As String
        Dim sv_MonthList As String
        Dim sv_dIssetCurrency As Double
        Dim sv_statename As String
        Dim sv_stateno As String
        Dim sv_headConstr As String
        Dim sv_stateQry As String
        Dim stFieldName As String
        Dim stSelectField As String
        Dim stFieldWidth As String
        Dim stroutType As String
        Dim sv_RowDueDate As String
        Dim sv_ColDueDate As String
        Dim sv_HeadDueDate As String
        Dim ctr As Integer
        Dim MonthCtrFrom As Date
        Dim MonthCtrTo As Date
        Dim ArrCtrMonthCol As Integer
        Dim sv_HearderMonth As Object()
        Dim sv_HeaderMonthTitle As Object()

        Dim SV_Caption As String
        Dim SV_Total As Double

        Dim sv_TotMonth As String

        ' When the shared report dates are not in use, an unset range falls back to the company's
        ' yearfrom and yearto, and the date dialog is always shown.
        If UseReportDateUniv = False Then
            Rs = New Recordset
            SQLStr = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(SQLStr, Pmsconn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date counts as unset when it is not a date or equals a bare midnight time, which
            ' is the value an unassigned Date holds.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = CDate(Rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(Rs.Fields("yearto").Value)
                cdt1.AddDays(1)
                tmonth = CDate(Rs.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs.Close()

            ' A dialog result of 5 closes the connection and ends the function, so the caller
            ' receives Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Pmsconn.Close()
                Exit Function
            End If
        Else
            ' With the shared report dates in use, the dialog appears only when the range is
            ' unset. Otherwise the supplied dates go through unchanged.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or (IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Pmsconn.Close()
                    Exit Function
                End If
            End If

        End If
        ' Month-first text forms of the range are stored in the display frame and passed to the
        ' report.
        sv_FromDate = Format(cdt1, "MM/dd/yyyy")
        sv_ToDate = Format(cdt2, "MM/dd/yyyy")

        ' The parameters are ByVal, so this only updates the local copies and the caller's dates
        ' stay as they were.
        cddt1 = cdt1
        cddt2 = cdt2


        Dim sdate As Date
        Dim lastDate As Date
        sdate = DateSerial(Year(cdt1), Month(cdt1), 1)
        lastDate = cdt2
        ' sdate steps a month at a time from the first day of cdt1's month, so every month the
        ' range touches gets a label. Example: from the 10th of one month to the 5th of the month
        ' three later gives four labels.
        Do While sdate <= lastDate
            If lbmonth = "" Then
                lbmonth = Format(sdate, "MMM yy")
            Else
                lbmonth = lbmonth & "," & Format(sdate, "MMM yy")
            End If
            sdate = DateAdd("M", 1, sdate)
            ' Counts the months labelled in lbmonth. Four labels leave a count of 4.
            sv_TotMonth = sv_TotMonth + 1
        Loop

        ' ReDim takes an upper bound, so a count of 4 gives slots 0 to 4. That leaves room for
        ' every month filled in below.
        ReDim sv_HearderMonth(sv_TotMonth)
        ReDim sv_HeaderMonthTitle(sv_TotMonth)

        ' These strings set up the selection form: a state list ordered by name with two columns,
        ' and the two sale-type rows.
        sv_headConstr = "Select statename,stateno From state order By statename"
        sv_stateQry = "STATE NAME, STATE NO"
        stFieldWidth = "3000,1000"
        stFieldName = "|SL|SALE,TRANSFER OUT"
        sv_SaleLocal = "3000"
        stroutType = "1"
        sv_cc_serialno = "SELECT TYPE"

        ' Opens the selection form with the sale-type rows, the state list and the month labels.
        ' Its grids are read back after it closes.
        SK_LoadCusparty(stFieldName, 1L, sv_cc_serialno, sv_SaleLocal, stroutType, 1L, Pmsconn, 0L, "", "", _
                            sv_headConstr, 0L, sv_stateQry, stFieldWidth, sv_stateno, 1L, Pmsconn, lbmonth, 1L, sv_cc_serialno, _
                            sv_SaleLocal, stroutType, 1L, Pmsconn, "", 0L, "", "", "", 0L, Nothing, "", _
                            0L, 0L, 0L, 0L, 0L, 0L, 0L, False, _
                            "Select Invoice Type / District Wise Report", "", "", False)

        ' With the reject box ticked, the empty branch runs and the function returns Nothing
        ' without producing a report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Pmsconn.Close()
                Exit Function
            End If
            ' Rows 1 and 2 of the first grid are the two sale-type flags. Both set or both clear
            ' gives 3, only row 1 gives 1, and only row 2 gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                sv_cusparty = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                sv_cusparty = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                sv_cusparty = 2
            End If

            SubShow = 0
            ' A grid holding only its header row has no states to choose from, so the report is
            ' abandoned.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                Pmsconn.Close()
                Exit Function
            End If
            ' Ticked states (column 1 = 1) contribute their column 3 value to a comma-separated
            ' list.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                    If sv_cuspartyname = "" Then
                        sv_cuspartyname = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        sv_cuspartyname = sv_cuspartyname & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    ArrCtr = ArrCtr + 1
                    SubShow = SubShow + 1
                End If
            Next i

            ' When no state is ticked, every state is used, so an empty selection means "all".
            If SubShow = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If sv_cuspartyname = "" Then
                        sv_cuspartyname = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    Else
                        sv_cuspartyname = sv_cuspartyname & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3)
                    End If
                    ArrCtr = ArrCtr + 1
                Next
            End If

            SubShow = 0
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                Pmsconn.Close()
                Exit Function
            End If
            ' Ticked months are stored from slot 0 upward in the header array. They are also
            ' quoted into a comma list, for example 'Apr 24','May 24'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1) = 1 Then
                    sv_HearderMonth(SubShow) = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2)
                    If sv_MonthList = "" Then
                        sv_MonthList = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                    Else
                        sv_MonthList = sv_MonthList & ",'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                    End If
                    ArrCtr = ArrCtr + 1
                    SubShow = SubShow + 1
                End If
            Next i
            ' As with states, ticking no month selects every month row.
            If SubShow = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    sv_HearderMonth(SubShow) = SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2)
                    If sv_MonthList = "" Then
                        sv_MonthList = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                    Else
                        sv_MonthList = sv_MonthList & ",'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2) & "'"
                    End If
                    ArrCtr = ArrCtr + 1
                    SubShow = SubShow + 1
                Next
            End If

            ' An empty state list means there is nothing to report, so the function stops here.
            If sv_cuspartyname = "" Then
                Pmsconn.Close()
                Exit Function
            End If
            Pmsconn.Close()

            ' DispStack is passed ByVal, so the new depth reaches the caller only through the
            ' returned dictionary. The frame stores the title and every argument the report needs,
            ' so it can be run again.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "State Wise Monthly Target / Net Sale" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = sv_FromDate
            DispRecord(DispStack, 4) = sv_ToDate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(sv_cusparty)
            DispRecord(DispStack, 8) = sv_cuspartyname
            DispRecord(DispStack, 9) = SV_Caption
            DispRecord(DispStack, 10) = SV_Total
            DispRecord(DispStack, 11) = sv_MonthList
            DispRecord(DispStack, 12) = sv_HearderMonth


            ' Runs the report with the range, the sale-type code, the state list and the month
            ' selections just collected.
            SK_TargetNetSaleMonthlyStateWise(myform, constring, sv_FromDate, sv_ToDate, cdt1, cdt2, sv_cusparty, sv_cuspartyname, SV_Caption, SV_Total, sv_MonthList, sv_HearderMonth, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' Key "1" carries the new stack depth and key "2" carries the updated stack array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function


End Class

' Builds the area-wise deficit/surplus report request: it settles the report date range, shows a
' selection form with three checklists, turns the ticked rows into filter strings, and passes them
' to SK_AreaWisedeficitSurplus. The range is kept in cdt1 and cdt2, which are not local, so their
' values outlive the call. Before the report runs, the chosen parameters are written as a new
' DispRecord row at DispStack + 1. The new depth and DispRecord are returned in a ListDictionary,
' while every Exit Function returns Nothing.
Partial Public Class PmsMGTReportNet4

    Function SK_AreaWisedeficitSurplus_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Runtime errors are skipped and execution resumes at the next statement, so a failed open
        ' or query leaves values unset instead of stopping the report.
        On Error Resume Next
        Dim i As Object, j As Object
        Dim errlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim ss As String
        Dim CDT1new As Date
        ' When UseReportDateUniv is False, the company year bounds replace an unset range and the
        ' date dialog is always shown; otherwise the dialog appears only when a date is unset.
        If UseReportDateUniv = False Then
            Dim rssyn As New ADODB.Recordset
            ss = "SELECT yearfrom, yearto,prefix From company"
            rssyn.Open(ss, conn, 3)
            ' The time-only literal converts to the default Date value, so an uninitialised date
            ' is handled like an invalid one and yearfrom/yearto become the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CType(rssyn.Fields("yearfrom").Value, Date)
                cdt1.AddDays(-1)
                cdt2 = CType(rssyn.Fields("yearto").Value, Date)
                cdt1.AddDays(1)
                CDT1new = CType(rssyn.Fields("yearfrom").Value, Date)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssyn.Close()
            ' A dialog result of 5 ends the function after closing the connection, with no result.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim Sk_Cdt1 As String
        Dim Sk_Cdt2 As String
        ' The month-first strings go to the report call and DispRecord, while cdt1 and cdt2 keep
        ' the Date values.
        Sk_Cdt1 = Format(cdt1, "MM/dd/yyyy")
        Sk_Cdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim Sk_Rep_YEAR As String
        Dim Sk_Totmonth As Integer
        Dim Skmon As Date
        ' There is one "MMM yy" entry per month stepped from the first day of cdt1's month while
        ' it stays on or before cdt2, so every calendar month the range touches is listed.
        Skmon = DateSerial(Year(cdt1), Month(cdt1), 1)
        Do While Skmon <= cdt2
            If Sk_Rep_YEAR = "" Then
                Sk_Rep_YEAR = Format(Skmon, "MMM yy")
            Else
                Sk_Rep_YEAR = Sk_Rep_YEAR & "," & Format(Skmon, "MMM yy")
            End If
            Skmon = DateAdd("M", 1, Skmon)
            Sk_Totmonth = Sk_Totmonth + 1
        Loop
        ' Both arrays get indexes 0 to Sk_Totmonth, so a three-month range gives four slots;
        ' Sk_Rep_AreaNo is later trimmed to the number of items taken from the third grid.
        Dim Sk_Rep_Area(Sk_Totmonth) As String
        Dim Sk_Rep_AreaNo(Sk_Totmonth) As String
        Dim SaleString As String
        Dim LoadCuspartyString As String
        Dim LoadCuspartyColWidth As String
        Dim FillCustorder As String
        Dim Sk_CusFormname As String
        Dim Sk_Qrystring As String
        Dim Sk_Qryfld As String
        Dim Sk_Qrykey As String
        Dim Sk_ColWidth As Integer
        SaleString = "|SL|SALE,TRANSFEROUT"
        LoadCuspartyString = "Select AREANAME,AREANO From AREA order By AREANAME"
        LoadCuspartyColWidth = "AREA NAME, AREA NO"
        FillCustorder = "3000,1000"
        Sk_CusFormname = "Select Invoice Type / Area Wise Report"
        Sk_Qrystring = "SELECT TYPE"
        Sk_Qryfld = "3000"
        Sk_Qrykey = "1"
        Sk_ColWidth = 3000
        ' Three list sources are passed (SaleString, the AREA query ordered by name, and the month
        ' list), and the ticks are afterwards read back from SK_FrmCusparty's three grids.
        Call Sk_LoadCusparty(SaleString, 1, Sk_Qrystring, Sk_Qryfld, Sk_Qrykey, 1, conn, 0, "", "", _
        LoadCuspartyString, 0, LoadCuspartyColWidth, FillCustorder, Sk_ColWidth, 1, conn, _
        Sk_Rep_YEAR, 1, Sk_Qrystring, Sk_Qryfld, Sk_Qrykey, 1, conn, "", _
        0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, _
        0, 0, 0, False, Sk_CusFormname, "", "", False)
        Dim SK_Status As Integer
        ' With cbCheckReject ticked only the connection is closed, and control falls through to
        ' End Function, which returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn.Close()
        Else
            ' A grid holding only its header row (Rows = 1) offers nothing to pick, so the
            ' function stops.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                conn.Close()
                Exit Function
            End If
            ' Column 1 of the first two data rows holds the tick: both ticked or both clear gives
            ' status 3, only row 1 gives 1, only row 2 gives 2. And binds tighter than Or, so the
            ' test reads as (both 1) Or (both 0).
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                SK_Status = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                SK_Status = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                SK_Status = 2
            End If
            Dim Sk_Dispflag As Integer
            Dim Sk_Area As String
            Dim Sk_Ctr As Integer
            Dim Sk_Iv_Type As String
            Sk_Dispflag = 0
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                conn.Close()
                Exit Function
            End If
            ' Each ticked row adds its column 3 text to the comma-joined Sk_Area, so ticking rows
            ' holding 10 and 12 yields "10,12" and adds 2 to Sk_Ctr.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If Sk_Area = "" Then
                        Sk_Area = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        Sk_Area = Sk_Area & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    Sk_Ctr = Sk_Ctr + 1
                    Sk_Dispflag = Sk_Dispflag + 1
                End If
            Next
            ' With no row ticked, every row is taken, so an empty choice means all areas.
            If Sk_Dispflag = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Sk_Area = "" Then
                        Sk_Area = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        Sk_Area = Sk_Area & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    Sk_Ctr = Sk_Ctr + 1
                Next
            End If
            Sk_Dispflag = 0
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                conn.Close()
                Exit Function
            End If
            ' Column 2 of each ticked row goes into Sk_Rep_AreaNo at the next free index and into
            ' Sk_Iv_Type as a quoted item, so X and Y become 'X','Y'. Sk_Ctr keeps counting on
            ' from the area total, so two areas and two items give 4.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                    Sk_Rep_AreaNo(Sk_Dispflag) = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                    If Sk_Iv_Type = "" Then
                        Sk_Iv_Type = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                    Else
                        Sk_Iv_Type = Sk_Iv_Type & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                    End If
                    Sk_Ctr = Sk_Ctr + 1
                    Sk_Dispflag = Sk_Dispflag + 1
                End If
            Next
            If Sk_Dispflag = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    Sk_Rep_AreaNo(Sk_Dispflag) = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2)
                    If Sk_Iv_Type = "" Then
                        Sk_Iv_Type = "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                    Else
                        Sk_Iv_Type = Sk_Iv_Type & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 2) & "'"
                    End If
                    Sk_Ctr = Sk_Ctr + 1
                    Sk_Dispflag = Sk_Dispflag + 1
                Next
            End If
            ' Sk_Dispflag now equals the number of stored items, so the array is cut to exactly
            ' those entries.
            ReDim Preserve Sk_Rep_AreaNo(Sk_Dispflag - 1)
            If Sk_Area = "" Then
                conn.Close()
                Exit Function
            End If
            ' The connection is closed before the report call, which gets constring rather than
            ' this connection.
            conn.Close()
            DispStack = DispStack + 1
            ' Each DispRecord row holds a title tag and every argument needed to run the same
            ' report again. Its elements are written in place, so an array passed in shows the new
            ' row to the caller.
            DispRecord(DispStack, 0) = "Area Wise Deficit/Surplus" & "|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Sk_Cdt1
            DispRecord(DispStack, 4) = Sk_Cdt2
            DispRecord(DispStack, 5) = cdt1
            DispRecord(DispStack, 6) = cdt2
            DispRecord(DispStack, 7) = SK_Status
            DispRecord(DispStack, 8) = Sk_Area
            DispRecord(DispStack, 9) = Sk_Iv_Type
            DispRecord(DispStack, 10) = Sk_Ctr
            SK_AreaWisedeficitSurplus(myform, constring, Sk_Cdt1, _
            Sk_Cdt2, cdt1, cdt2, SK_Status, Sk_Area, Sk_Iv_Type, Sk_Rep_AreaNo, _
            Sk_Ctr, LoginOperator, RptMenuPath, RptLegend, 0)
            ' DispStack was passed ByVal, so the caller only sees the incremented depth through
            ' key "1"; key "2" carries DispRecord.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.add("1", DispStack)
            retval11.add("2", DispRecord)
            Return retval11

        End If
    End Function
End Class

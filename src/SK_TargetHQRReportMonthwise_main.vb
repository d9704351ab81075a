' Builds a month-by-headquarters target report. It settles a date range from the caller, the
' company year row or Sk_ModGlobal.Sk_CallDateDialog, then lists each month in that range.
' Sk_ModCusparty.Sk_LoadCusparty is given the month list and a headquarters query, and the ticked
' rows of SK_FrmCusparty's two grids are read back. The picks are recorded on the caller's display
' stack and passed to SK_TargetHQRReportMonthwise. One ADODB connection is opened at the start and
' closed on every path out, and the class-level cdt1, cdt2 and retval11 are shared with other
' members.
Imports MSDASC
Imports ADODB
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4
    Function SK_TargetHQRReportMonthwise_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed open or query leaves
        ' variables at their defaults instead of stopping the function.
        On Error Resume Next

        Dim rs As ADODB.Recordset
        Dim xx As String
        Dim cnt As Integer
        Dim A As Integer
        Dim gDbTrans As ADODB.Connection
        Dim hqrstring As String
        Dim i1 As Object
        Dim hqr() As Object
        Dim monthstring As String
        Dim DistrictNameWidth As String
        Dim DistrictNameAlign As String
        Dim noofmonth As Integer
        Dim hqtstring As String
        Dim monthArray() As Object
        Dim monthvalue() As Object
        Dim dt1 As Date
        Dim OptionString As String
        Dim FieldNameString As String
        Dim WidthString As String
        Dim OPplaceString As String
        Dim OPplaceStringWidth As String
        Dim PrintTitle As String
        Dim ErrLog As New clsPmsErrorLog
        ' This connection is used only for the company lookup and by Sk_LoadCusparty; each exit
        ' path below closes it.
        gDbTrans = New ADODB.Connection
        gDbTrans.Open(constring)

        ' The form is late-bound through Object, so these members are resolved only at run time.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
        myform.text = ""


        ' cdt1 and cdt2 are not declared in this function, so they are class-level state that
        ' other members can see.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            xx = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(xx, gDbTrans, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, ADODB.CommandTypeEnum.adCmdUnspecified)
            ' A date whose text is "12:00:00 AM" carries only a time part; in that case, or if
            ' either value is not a date, the company's yearfrom and yearto become the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                dt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' In this branch the dialog is called even when valid dates were supplied; a return
            ' value of 5 ends the function with nothing returned.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                gDbTrans.Close()
                Exit Function
            End If
        Else
            ' When the caller supplies the range, the dialog is called only if a date is missing
            ' or has no date part.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    gDbTrans.Close()
                    Exit Function
                End If
            End If
        End If
        Dim cdt1_S As String
        Dim cdt2_S As String
        ' These month-first strings sit between # delimiters in the SQL below, so the format must
        ' stay MM/dd/yyyy.
        cdt1_S = Format(cdt1, "MM/dd/yyyy")
        cdt2_S = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2

        ' Starting from day 1 makes a partly covered first month still count, since a day-15 start
        ' would otherwise pass the end date one step early.
        dt1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        Dim dt2 As Date
        dt2 = cdt2
        Dim monthcounter As Integer
        Dim monthstring_B As String

        ' Steps one month from the first day of cdt1's month. For example, 15 Apr 23 to 10 Jun 23
        ' gives "Apr 23,May 23,Jun 23" and monthcounter 3.
        While dt1 <= dt2
            If monthstring_B = "" Then
                monthstring_B = Format(dt1, "MMM yy")
            Else
                monthstring_B = monthstring_B & "," & Format(dt1, "MMM yy")
            End If
            dt1 = DateAdd("M", 1, dt1)
            monthcounter = monthcounter + 1
        End While

        ' Both arrays get monthcounter + 1 slots, indexed 0 to monthcounter.
        ReDim monthArray(0 To monthcounter)
        ReDim monthvalue(0 To monthcounter)

        ' Only headquarters with at least one Target row dated inside the range are offered,
        ' sorted by name.
        hqtstring = "Select Distinct District.Districtname As Hqr, district.districtno From Target INNER JOIN District On Target.Districtno = District.Districtno Where Target.targetmonth Between #" & cdt1_S & "# And #" & cdt2_S & "#  order by District.Districtname "
        DistrictNameWidth = "HQtr Name, HQtr NO"
        DistrictNameAlign = "3000,1000"
        PrintTitle = "Select Month HQtr Wise Report "

        FieldNameString = "|SL|SALE,TRANSFEROUT,TOTAL QTY VALUE"
        WidthString = "3000"
        OptionString = "1"
        OPplaceString = "SELECT TYPE"

        Call Sk_ModCusparty.Sk_LoadCusparty(monthstring_B, 1, OPplaceString, _
                                            WidthString, OptionString, 1, _
                                            gDbTrans, False, "", "", hqtstring, False, _
                                            DistrictNameWidth, DistrictNameAlign, OPplaceStringWidth, 1, _
                                            gDbTrans, "", False, "", "", "", _
                                            False, Nothing, "", False, _
                                            "", "", "", False, Nothing, _
                                            "", 0, 0, 0, 0, 0, 0, 0, False, PrintTitle, "", "", False)
        ' When the reject box is ticked, no Return is reached and the function returns Nothing.
        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            gDbTrans.Close()
        Else
            ' A grid with a single row has only its header, so there is nothing to choose.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                gDbTrans.Close()
                Exit Function
            End If
            cnt = 0
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                gDbTrans.Close()
                Exit Function
            End If
            ' A row counts as ticked when column 1 holds 1; for example, ticked rows with 12 and
            ' 15 in column 3 give hqrstring "12,15".
            For i1 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i1, 1) = 1 Then
                    If hqrstring = "" Then
                        hqrstring = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i1, 3)
                    Else
                        hqrstring = hqrstring & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i1, 3)
                    End If
                    A = A + 1
                    cnt = cnt + 1
                End If
            Next
            ' When no row is ticked, every row of the grid is taken.
            If cnt = 0 Then
                For i1 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If hqrstring = "" Then
                        hqrstring = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i1, 3)
                    Else
                        hqrstring = hqrstring & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i1, 3)
                    End If
                    A = A + 1
                Next
            End If
            cnt = 0
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                gDbTrans.Close()
                Exit Function
            End If
            ' Each ticked row's column 2 value grows hqr by one slot and is added quoted to
            ' monthstring; values X and Y give "'X','Y'".
            For i1 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 1) = 1 Then
                    ReDim Preserve hqr(cnt)
                    hqr(cnt) = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2)
                    If monthstring = "" Then
                        monthstring = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2) & "'"
                    Else
                        monthstring = monthstring & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2) & "'"
                    End If
                    A = A + 1
                    cnt = cnt + 1
                End If
            Next
            ' As with the other grid, no ticks means all rows are used.
            If cnt = 0 Then
                For i1 = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    ReDim Preserve hqr(cnt)
                    hqr(cnt) = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2)
                    If monthstring = "" Then
                        monthstring = "'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2) & "'"
                    Else
                        monthstring = monthstring & ",'" & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2) & "'"
                    End If
                    A = A + 1
                    cnt = cnt + 1
                Next
            End If


            ' The function ends without recording anything if no headquarters value was collected.
            If hqrstring = "" Then
                gDbTrans.Close()
                Exit Function
            End If


            gDbTrans.Close()
            ' DispStack is passed ByVal, so this increment is local, while DispRecord is filled in
            ' place. Slots 0 to 12 at the new index keep the title, form, connection string, dates
            ' and selections.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Head Qtr Wise Sale/Credit Report" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1_S
            DispRecord(DispStack, 4) = cdt2_S
            DispRecord(DispStack, 5) = cdt1
            DispRecord(DispStack, 6) = cdt2
            DispRecord(DispStack, 7) = noofmonth
            DispRecord(DispStack, 8) = hqrstring
            DispRecord(DispStack, 9) = monthcounter
            DispRecord(DispStack, 10) = monthvalue
            DispRecord(DispStack, 11) = monthstring
            DispRecord(DispStack, 12) = hqr

            ' The report is run with the same values that were just recorded, apart from the False
            ' passed where slot 10 holds monthvalue.
            SK_TargetHQRReportMonthwise(myform, constring, cdt1_S, cdt2_S,
                                     cdt1, cdt2, noofmonth, hqrstring,
                                     monthcounter, False, monthstring, hqr, LoginOperator, RptMenuPath, RptLegend, 0)
            ' retval11 is rebuilt on each call. Key "1" gives the caller the new stack count,
            ' which it cannot see through the ByVal argument, and key "2" gives the filled record
            ' array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class

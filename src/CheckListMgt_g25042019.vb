' Builds a check list report in the caller's form grid that lists, period by period across a date
' range, the records that have no matching entry in that period. It opens an ADODB connection and
' settles the range in the class fields cdt1 and cdt2, taking it from the arguments, the company
' year or a date dialog. It then shows a selection form whose first grid picks one of four checks.
' The chosen check steps through the range with ReturnDate, runs one NOT IN query per period and
' appends a month heading plus one row per returned name. The connection is closed at each early
' exit and at the end.
Imports ADODB
Imports System.Drawing
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient

Partial Public Class PmsMGTReportNet4
    Sub CheckListMgt_g25042019(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                               ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With errors resumed, a failing query or grid call is skipped silently; a failed rs1.Open
        ' leaves State not equal to 1, so that period simply adds no rows.
        On Error Resume Next
        Dim cnG As New ADODB.Connection
        Dim ll As Object, ccostval As String = ""
        cnG.Open(constring)
        ' Clearing rows, columns and captions first means an earlier report in the same form
        ' leaves nothing behind, and an early exit below leaves an empty grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim sstr As String, t1 As String, t2 As String, calltitle As String, seltitle As String
        Dim localfrm As Date, localto As Date
        Dim dtype As String, Flag As Integer, counter As Integer
        Dim Semi_Add_Less As String
        Dim calldate1 As Date, calldate2 As Date, datedifference As Long, fdate As Date, tdate As Date
        Dim tmprow As Integer, rowcnt As Integer, doneflg As Integer
        Dim rs1 As New ADODB.Recordset

        ' cdt1 and cdt2 are fields shared across the partial class, not locals; the rest of the
        ' sub reads the range from them, and each period loop later overwrites them.
        cdt1 = cddt1 : cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim RsCo As New ADODB.Recordset
            sstr = "SELECT yearfrom, yearto,prefix From company"
            RsCo.Open(sstr, cnG, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' A date counts as unset when it is not a date or equals the default Date value, since
            ' the string 12:00:00 AM converts to midnight of day one; in that case the company's
            ' yearfrom and yearto become the range.
            If Not IsDate(cdt1) = True Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2) = True Or (cdt2 = "12:00:00 AM")) Then
                cdt1 = RsCo("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RsCo("yearto").Value
                cdt1.AddDays(+1)
                localfrm = RsCo("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsCo.Close()
            ' In this branch the dialog is shown whatever the dates are; a return of 5 ends the
            ' sub with the connection closed and no grid built.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnG.Close()
                Exit Sub
            End If
        Else
            ' Here the dialog is only shown when a date is unset; if both dates are set, the
            ' arguments are used as given.
            If Not IsDate(cdt1) = True Or (cdt1 = "12:00:00 AM") Or (Not IsDate(cdt2) = True Or (cdt2 = "12:00:00 AM")) Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnG.Close()
                    Exit Sub
                End If
            End If
        End If
        ' The queries below use these month/day/year strings inside # date literals, for
        ' example 5 April 2019 becomes 04/05/2019. They are set here from the whole range and
        ' each period loop resets them to its current period.
        t1 = Format(cdt1, "MM/dd/yyyy")
        t2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 : cddt2 = cdt2
        calltitle = "|SL|Target For MSR, Target For Head Qtr.,Inventory For Party,Sharing Party For MSR"
        dtype = "2000"        ' initialise with Year 2000 
        Semi_Add_Less = "1"      ' This flag will decide what to display 
        seltitle = "Select Target/Inventory/Sharing Party"

        ' Sk_LoadCusparty presents the SK_FrmCusparty selection form; its first grid holds the
        ' four check types in the order of calltitle, with column 1 set to 1 when a type is
        ' ticked.
        Sk_LoadCusparty(calltitle, 1, "SELECT TYPE", dtype, Semi_Add_Less, 1, cnG, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, seltitle, "", "", False)
        Flag = 0
        ' Rejecting the form, or a first grid holding only its header row, ends the sub before
        ' anything is drawn.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cnG.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cnG.Close() : Exit Sub
        ' These tests run in order and each one overwrites Flag, so when several types are ticked
        ' the last one wins and only one report section below is built; with none ticked Flag
        ' stays 0 and the grid gets only its header.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then Flag = 1            'Target For MSR
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then Flag = 2            'Target For District
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then Flag = 3            'Inventory For Party?
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then Flag = 4            'Sharing For Party
        rowcnt = 0
        For ll = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ll, 1) = 1 Then
                If ccostval = "" Then
                    ccostval = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ll, 3)
                Else
                    ccostval = ccostval & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ll, 3)
                End If
                counter = counter + 1 : rowcnt = rowcnt + 1
            End If
        Next
        If rowcnt = 0 Then
            For ll = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
                If ccostval = "" Then
                    ccostval = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ll, 3)
                Else
                    ccostval = ccostval & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ll, 3)
                End If
            Next
        End If
        'END: Standar Code for Conditioning using Personalized Customer

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Check List Report"
        ' The caption uses day-first dd/MM/yy, unlike the month-first strings fed to the queries.
        myform.Label3.Text = "Check List Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The grid starts with a fixed header row and a single wide column; tmprow tracks the last
        ' written row, and each section grows Rows just ahead of it.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_cols(1)
        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 5000)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "CHECK LIST MANAGEMENT")
        ' calldate1 and calldate2 keep the full range because each section's loop advances
        ' localfrm, and the range must be restored before the next section.
        localfrm = cdt1 : localto = cdt2
        calldate1 = localfrm : calldate2 = localto
        tmprow = 1
        Dim varCheckVat As String
        Dim sstr1 As String
        ' The progress message is only opened for letterformat 0, while pmsCloseProcess at the end
        ' receives varCheckVat in every case.
        If letterformat = 0 Then
            sstr1 = "CheckList Management From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            varCheckVat = pmsSetProcess("Please Wait !!! Preparing Report.....", sstr1)
        End If
        If Flag = 1 Then
            ' Worked example: Rows is 3 and tmprow is 1 here, so the yellow section title goes to
            ' row 2 with Rows 4; a first period with results then writes its month heading at row
            ' 4, leaving row 3 blank as a spacer, and its names from row 5 on.
            tmprow = tmprow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = tmprow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, "TARGET NOT GIVEN TO MSR : ")
            ' Each pass handles one period, the span fdate to tdate that ReturnDate gives for
            ' localfrm, and then moves localfrm forward by that span's length; for 1 Apr to 30 Apr
            ' DateDiff gives 29, so localfrm moves 30 days, and the loop ends once localfrm
            ' reaches localto.
            Do While localfrm < localto
                If doneflg = 0 Then
                    ReturnDate(localfrm, fdate, tdate)
                    datedifference = DateDiff("d", fdate, tdate)
                    localfrm = localfrm.AddDays(datedifference + 1)
                    cdt1 = fdate : cdt2 = tdate
                    ' t1 and t2 are rebuilt for the period and cdt1 is reused for the month
                    ' heading, so the title label keeps the full range only because it was written
                    ' earlier.
                    t1 = Format(fdate, "MM/dd/yyyy") : t2 = Format(tdate, "MM/dd/yyyy")
                End If
                rs1 = Nothing : rs1 = New ADODB.Recordset
                ' Lists MSR rows whose msrno has no target row with targetmonth inside the period.
                rs1.Open("select * from msr where msrno not  in (select target.msrno from target where (targetmonth between #  " & t1 & "# and # " & t2 & " #))", cnG, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                ' A period with no missing MSRs adds no heading or rows, so complete months are
                ' left out of the report.
                If rs1.State = 1 AndAlso rs1.RecordCount > 0 Then
                    tmprow = tmprow + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs1.MoveFirst()
                    Dim counter1 = rs1.RecordCount
                    Do While Not rs1.EOF
                        tmprow = tmprow + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, rs1("msrname").Value.ToString)
                        rs1.MoveNext()
                    Loop
                End If
                ' The recordset is closed and dropped on each pass, so the next period opens a
                ' fresh one.
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            Loop
        End If
        ' Restoring the range here keeps each section independent of any loop that ran before it.
        localfrm = calldate1 : localto = calldate2
        Dim counter2 As Integer
        If Flag = 2 Then
            tmprow = tmprow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = tmprow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, "TARGET NOT GIVEN TO HEAD QTR.:")
            Do While localfrm < localto
                If doneflg = 0 Then
                    ReturnDate(localfrm, fdate, tdate)
                    datedifference = DateDiff("d", fdate, tdate)
                    localfrm = localfrm.AddDays(datedifference + 1)
                    cdt1 = fdate : cdt2 = tdate
                    t1 = Format(fdate, "MM/dd/yyyy") : t2 = Format(tdate, "MM/dd/yyyy")
                End If
                rs1 = Nothing : rs1 = New ADODB.Recordset
                ' Same pattern as the MSR section, matching district rows against
                ' target.districtno.
                rs1.Open("select * from district where districtno not in (select target.districtno from target where (targetmonth between # " & t1 & "# and # " & t2 & " #))", cnG, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs1.State = 1 AndAlso rs1.RecordCount > 0 Then
                    tmprow = tmprow + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs1.MoveFirst()
                    counter2 = rs1.RecordCount
                    Do While Not rs1.EOF
                        tmprow = tmprow + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, rs1("districtname").Value.ToString)
                        rs1.MoveNext()
                    Loop
                End If
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            Loop
        End If
        localfrm = calldate1 : localto = calldate2
        If Flag = 3 Then
            tmprow = tmprow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = tmprow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, "INVENTORY FOR PARTY:")
            Do While localfrm < localto
                If doneflg = 0 Then
                    ' The second ReturnDate call is the one that supplies fdate and tdate for this
                    ' period.
                    ReturnDate(localfrm, Nothing, Nothing) : ReturnDate(localfrm, fdate, tdate)
                    datedifference = DateDiff("d", fdate, tdate)
                    localfrm = localfrm.AddDays(datedifference + 1)
                    cdt1 = fdate : cdt2 = tdate
                    t1 = Format(fdate, "MM/dd/yyyy") : t2 = Format(tdate, "MM/dd/yyyy")
                End If
                rs1 = Nothing : rs1 = New ADODB.Recordset
                ' Only parties with accounttype 1 are checked; a party is listed when it has no
                ' inventory row dated inside the period.
                rs1.Open("select * from PARTY where (PCODE not in (select INVENTORY.pcode from inventory where (dateofinventory between # " & t1 & "# and # " & t2 & " #)) and accounttype=1)", cnG, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs1.State = 1 AndAlso rs1.RecordCount > 0 Then
                    tmprow = tmprow + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs1.MoveFirst()
                    Do While Not rs1.EOF
                        tmprow = tmprow + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, rs1("pname").Value)
                        rs1.MoveNext()
                    Loop
                End If
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            Loop
        End If
        localfrm = calldate1 : localto = calldate2
        If Flag = 4 Then
            tmprow = tmprow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.row = tmprow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, "SHARING FOR PARTY:")
            Do While localfrm < localto
                If doneflg = 0 Then
                    ReturnDate(localfrm, fdate, tdate)
                    datedifference = DateDiff("d", fdate, tdate)
                    localfrm = localfrm.AddDays(datedifference + 1)
                    cdt1 = fdate : cdt2 = tdate
                    t1 = Format(fdate, "MM/dd/yyyy") : t2 = Format(tdate, "MM/dd/yyyy")
                End If
                rs1 = Nothing : rs1 = New ADODB.Recordset
                ' Works as the inventory section does, but a party is listed when partyshare has
                ' no row with sdate inside the period.
                rs1.Open("select * from PARTY where (PCODE not in (select partyshare.pcode from partyshare where (sdate between # " & t1 & "# and # " & t2 & " #)) and accounttype=1)", cnG, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                If rs1.State = 1 AndAlso rs1.RecordCount > 0 Then
                    tmprow = tmprow + 2
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, Format(cdt1, "MMM yyyy") & ":")
                    rs1.MoveFirst()
                    Dim counter1 = rs1.RecordCount
                    Do While Not rs1.EOF
                        tmprow = tmprow + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        myform.MSHFlexGrid1.set_TextMatrix(tmprow, 0, rs1("pname").Value)
                        rs1.MoveNext()
                    Loop
                End If
                If IsNothing(rs1) = False Then
                    If rs1.State = 1 Then rs1.Close()
                    rs1 = Nothing
                End If
            Loop
        End If
        ' Cleanup runs whether or not any section produced rows.
        SK_ModGlobal.pmsCloseProcess(varCheckVat)
        cnG.Close()
        rs1 = Nothing
        GC.Collect()
    End Sub
End Class

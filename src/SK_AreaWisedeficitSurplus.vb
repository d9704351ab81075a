' Builds an area-wise target versus sales report in a flex grid on the passed form. Each month in
' P_GMonth gets a block of target, sale, deficit/surplus and achievement percent, and one
' accumulated block follows the months. The header loop lays out the columns and leaves stngdate
' at the last day of the final listed month. The area query then drives a loop that finds each
' area's headquarters districts and, for each district, queries monthly and accumulated sums over
' one shared ADO connection. Per-area arrays and counters feed an area total row, while
' report-wide arrays and counters, which are never reset between areas, feed the grand total row.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' myform is late bound and must expose MSHFlexGrid1, Label3 and Text. P_TPROD1 is a
    ''' comma-separated area number list. P_GMonth holds month labels such as "Feb 24". P_RTYPE
    ''' picks the sale source: 1 sales, 2 transfers out, 3 both. P_D sizes the total arrays. cdt1
    ''' and cdt2 appear only in titles, while p_Dt2 bounds which districts are listed. A progress
    ''' window is shown only when letterformat is 0.
    ''' </summary>
    Public Sub SK_AreaWisedeficitSurplus(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TPROD1 As String, ByVal P_Pmnth As String, ByVal P_GMonth() As String, ByVal P_D As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Every failing statement, such as a failed query or a field read on an empty recordset,
        ' is skipped and execution carries on with the next line, so no exception reaches the
        ' caller and the grid shows whatever values were left in the variables.
        On Error Resume Next
        Dim Rowk As Object
        Dim errlog As New clsPmsErrorLog
        Dim cn_1 As ADODB.Connection
        cn_1 = New ADODB.Connection
        ' This single connection serves every recordset below and is closed either at the end or
        ' on the early exit after the progress check.
        cn_1.Open(constring)
        Dim s As Integer, totcnt As Integer, safecol As Integer
        Dim s1 As String, y As String, yr As String, Vdate As String, Udate As String
        Dim mthn As Integer
        Dim rSql As String, stngdate As String, curtcode As String, Rowno As String, Qty1 As String, pgTitle As String
        Dim p_areano As Integer
        Dim P_FDT As String, P_TDT As String, QL As String, groupn As String
        Dim rcnt As Integer, itecntroamt As Integer, areacnt As Integer, itecntrodisc As Integer, grptotalamt As Integer, itecntrowdisc As Integer, accuper As Integer, totcol As Integer, SKK As Integer, colno As Integer, itecntroamount As Integer, monsale As Integer, montrans As Integer
        Dim tmpwk As String
        Dim mDisc As Double
        Dim mNetAmt As Integer, itecntromd As Integer
        Dim ssalamnt As String
        Dim cumsale As Integer
        Dim cumtrans As String, rowstr As String, strSalesPer As String, grpamt As String
        Dim grpsale As Integer, areadiff As Integer, lotqty As Integer
        Dim TmpStr As String
        ' Each array runs from 0 to CInt(P_D) and is indexed by P_GMonth positions, so P_D must be
        ' at least UBound(P_GMonth). Going by the code, dmfld and accudmfld hold one area's
        ' monthly target and sale sums and are cleared per area. salefld and accusalefld add the
        ' same two figures across all areas for the grand total.
        Dim dmfld(CInt(P_D)) As Object, salefld(CInt(P_D)) As Object, accudmfld(CInt(P_D)) As Object, accusalefld(CInt(P_D)) As Object
        Dim Rs_dmd As New ADODB.Recordset
        Dim Rs_inv As New ADODB.Recordset
        Dim rs_frt As New ADODB.Recordset

        With myform
            .MSHFlexGrid1.Clear()
            ' Two rows leave header row 0 and an empty row 1. New rows are always appended at
            ' index Rows, so the first area heading lands in row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "AREA / HQtr")
            .MSHFlexGrid1.set_ColWidth(0, 2500)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            totcnt = 0
            ' Each month appends four columns at the current column count. With three months the
            ' blocks sit at columns 1-4, 5-8 and 9-12, the accumulated block follows at 13-16, and
            ' the grid ends with 17 columns.
            For Rowk = LBound(P_GMonth) To UBound(P_GMonth)
                totcnt = totcnt + 1
                safecol = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(safecol + 4)

                .MSHFlexGrid1.set_TextMatrix(0, safecol, UCase(P_GMonth(Rowk)) & ":TGT")
                .MSHFlexGrid1.set_ColWidth(safecol, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(safecol, 7)
                .MSHFlexGrid1.set_ColAlignment(safecol, 7)

                .MSHFlexGrid1.set_TextMatrix(0, safecol + 1, "SALE")
                .MSHFlexGrid1.set_ColWidth(safecol + 1, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(safecol + 1, 7)
                .MSHFlexGrid1.set_ColAlignment(safecol + 1, 7)

                .MSHFlexGrid1.set_TextMatrix(0, safecol + 2, "DEF/SUR")
                .MSHFlexGrid1.set_ColWidth(safecol + 2, 1500)
                .MSHFlexGrid1.set_ColAlignmentFixed(safecol + 2, 7)
                .MSHFlexGrid1.set_ColAlignment(safecol + 2, 7)

                .MSHFlexGrid1.set_TextMatrix(0, safecol + 3, "ACH%")
                .MSHFlexGrid1.set_ColWidth(safecol + 3, 1000)
                .MSHFlexGrid1.set_ColAlignmentFixed(safecol + 3, 7)
                .MSHFlexGrid1.set_ColAlignment(safecol + 3, 7)

                ' The label must start with a three-letter English month and end in a two-digit
                ' year, which is always read as 20xx. For example, "Feb 24" gives s1 "Feb", y "24"
                ' and yr "2024".
                s1 = Left(Trim(P_GMonth(Rowk)), 3)
                y = Right(P_GMonth(Rowk), 2)

                yr = "20" & y
                ' Matching ignores case. A prefix that matches none of the twelve leaves mthn at
                ' whatever value it held before.
                If UCase(s1) = "JAN" Then mthn = 1
                If UCase(s1) = "FEB" Then mthn = 2
                If UCase(s1) = "MAR" Then mthn = 3
                If UCase(s1) = "APR" Then mthn = 4
                If UCase(s1) = "MAY" Then mthn = 5
                If UCase(s1) = "JUN" Then mthn = 6
                If UCase(s1) = "JUL" Then mthn = 7
                If UCase(s1) = "AUG" Then mthn = 8
                If UCase(s1) = "SEP" Then mthn = 9
                If UCase(s1) = "OCT" Then mthn = 10
                If UCase(s1) = "NOV" Then mthn = 11
                If UCase(s1) = "DEC" Then mthn = 12

                ' The first day of the next month minus one day gives the month's last day. For
                ' "Feb 24", Vdate is 1 Mar 2024, Udate is 29 Feb 2024 and stngdate is
                ' "02/29/2024". Every pass overwrites stngdate, so the accumulated queries are cut
                ' at whichever month comes last in the array, even if the list is not in date
                ' order.
                Vdate = DateAdd("m", 1, DateSerial(yr, mthn, 1))
                Udate = DateAdd("d", -1, Vdate)
                stngdate = Format(CDate(Udate), "MM/dd/yyyy")
            Next Rowk

            ' The accumulated block is added after all month blocks. It is exactly where colno
            ' arrives after stepping four columns per month in the row loops.
            safecol = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(safecol + 4)
            .MSHFlexGrid1.set_TextMatrix(0, safecol, "ACCU TGT")
            .MSHFlexGrid1.set_ColWidth(safecol, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(safecol, 7)
            .MSHFlexGrid1.set_ColAlignment(safecol, 7)
            .MSHFlexGrid1.set_TextMatrix(0, safecol + 1, "ACCU SALE")
            .MSHFlexGrid1.set_ColWidth(safecol + 1, 1500)
            .MSHFlexGrid1.set_ColAlignmentFixed(safecol + 1, 7)
            .MSHFlexGrid1.set_ColAlignment(safecol + 1, 7)

            .MSHFlexGrid1.set_TextMatrix(0, safecol + 2, "ACCU DEF / SUR")
            .MSHFlexGrid1.set_ColWidth(safecol + 2, 1700)
            .MSHFlexGrid1.set_ColAlignmentFixed(safecol + 2, 7)
            .MSHFlexGrid1.set_ColAlignment(safecol + 2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, safecol + 3, "ACCU ACH%")
            .MSHFlexGrid1.set_ColWidth(safecol + 3, 1400)
            .MSHFlexGrid1.set_ColAlignmentFixed(safecol + 3, 7)
            .MSHFlexGrid1.set_ColAlignment(safecol + 3, 7)

            ' AreaNoInList turns the parameter list into IN-list items. Sorting by area name fixes
            ' the order of the area sections in the grid.
            rSql = "select * from area where areano in (" & AreaNoInList(P_TPROD1) & ") order by areaname"
            Rs_dmd = Nothing
            Rs_dmd = New ADODB.Recordset
            Rs_dmd.Open(rSql, cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            Do While Rs_dmd.EOF = False
                If letterformat = 0 Then
                    ' A static cursor reports AbsolutePosition 1 on the first area. The progress
                    ' window is therefore created once, and later areas poll it with the handle s.
                    Rowno = Rs_dmd.AbsolutePosition
                    Qty1 = Rowno
                    pgTitle = "Area Wise Deficit / Surplus Report From : " + Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(Qty1) = 1 Then
                        s = pmsSetProcess("Please Wait !!! Preparing Report.....", pgTitle)
                    Else
                        ' When pmsProcessStatus returns True, the connection is closed and the
                        ' method leaves at once. The grid keeps the rows built so far, and no user
                        ' log entry is written.
                        If pmsProcessStatus(s, "") = True Then
                            cn_1.Close()
                            Exit Sub
                        End If
                    End If
                    curtcode = "Gathering Information....."
                End If

                Rs_inv = Nothing
                Rs_inv = New ADODB.Recordset
                ' The area's number is read back by its name. Doubling single quotes keeps the
                ' name a single SQL string literal.
                Rs_inv.Open("Select * From Area Where Areaname = '" & Replace(Rs_dmd.Fields("areaname").Value & "", "'", "''") & "'", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If IsDBNull(Rs_inv.Fields("Areano").Value) = False Then
                    p_areano = Rs_inv.Fields("Areano").Value
                End If
                Rs_inv.Close()

                'Select-From-Sale
                P_FDT = "Select Distinct District.Districtname As HQR , District.Districtno As Districtno From Sale,Party,District Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Val(District.Areano) = '" & p_areano & "' And Sale.Invdate <= #" & Replace(p_Dt2 & "", "#", "") & "#"

                'Select-From-Transferout
                P_TDT = "Select Distinct District.Districtname As HQR , District.Districtno As Districtno From Transferout,Party,District Where Transferout.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And Val(District.Areano) = '" & p_areano & "' And Transferout.Invdate <= #" & Replace(p_Dt2 & "", "#", "") & "#"

                'SelectFromTarget
                QL = "Select Distinct District.Districtname As HQR , District.Districtno As Districtno From Target,District Where Target.Districtno = District.Districtno And Val(District.Areano) = '" & p_areano & "' And Target.targetmonth <= #" & Replace(p_Dt2 & "", "#", "") & "#"

                ' UNION drops duplicate (HQR, Districtno) pairs, so a district with both sales and
                ' targets appears once. Because the target query is always part of the union, a
                ' district with a target but no sales is still listed.
                If P_RTYPE = 1 Then
                    groupn = P_FDT & " Union " & QL & " Order By HQR ASC"

                ElseIf P_RTYPE = 2 Then
                    groupn = P_TDT & " Union " & QL & " Order By HQR ASC"

                ElseIf P_RTYPE = 3 Then
                    groupn = P_FDT & " Union " & P_TDT & " Union " & QL & " Order By HQR ASC"
                End If

                rs_frt = Nothing
                rs_frt = New ADODB.Recordset
                rs_frt.Open(groupn, cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' The static cursor makes RecordCount available. An area with no qualifying
                ' district gets no heading and no rows, and it does not count toward areacnt,
                ' which gates the grand total.
                rcnt = rs_frt.RecordCount
                If rcnt > 0 Then
                    ' These per-area counters start again for every area. grpamt, grpsale, salefld
                    ' and accusalefld are deliberately left to run across the whole report.
                    itecntroamt = 0
                    areacnt = areacnt + 1
                    itecntrodisc = 0
                    grptotalamt = 0
                    itecntrowdisc = 0
                    accuper = 0
                    For mthn = LBound(P_GMonth) To UBound(P_GMonth)
                        dmfld(mthn) = 0
                        accudmfld(mthn) = 0
                    Next

                    ' totcol holds the index of the new heading row. The grid colours the
                    ' currently selected cell, so Row and Col are set before CellBackColor to make
                    ' the area name cell yellow.
                    totcol = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = totcol + 1
                    .MSHFlexGrid1.set_TextMatrix(totcol, 0, Rs_dmd.Fields("areaname").Value)

                    .MSHFlexGrid1.Row = totcol
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                    Do While rs_frt.EOF = False
                        ' This district number filters every target and sale query for the row
                        ' being built.
                        SKK = rs_frt.Fields("Districtno").Value
                        totcol = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = totcol + 1
                        .MSHFlexGrid1.set_TextMatrix(totcol, 0, rs_frt.Fields("HQR").Value)
                        ' Column 1 is the first month block, and colno moves on by four columns
                        ' per month.
                        colno = 1
                        For mthn = LBound(P_GMonth) To UBound(P_GMonth)

                            Rs_inv = Nothing
                            Rs_inv = New ADODB.Recordset
                            ' The monthly target is the sum of quantity times rate over target
                            ' details whose month formats to the same "MMM yy" text as the
                            ' P_GMonth entry. The labels must therefore match that format. When no
                            ' rows match, Sum returns NULL and the target becomes 0.
                            Rs_inv.Open("Select Sum(Targetdetail.Quantity * Targetdetail.Rate) As Amount From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno And Val(Target.Districtno) = '" & SKK & "' And Format(Target.Targetmonth,'MMM yy') = '" & Replace(P_GMonth(mthn), "'", "''") & "'", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                tmpwk = Rs_inv.Fields("Amount").Value
                            Else
                                tmpwk = 0
                            End If
                            If IsNothing(Rs_inv) = False Then
                                ' State 1 is adStateOpen. The recordset is closed only if open and
                                ' is then dropped, because the variable is reused for the very
                                ' next query.
                                If Rs_inv.State = 1 Then
                                    Rs_inv.Close()
                                End If
                                Rs_inv = Nothing
                            End If

                            If P_RTYPE = 1 Then
                                Rs_inv = Nothing
                                Rs_inv = New ADODB.Recordset

                                Rs_inv.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Format(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(mthn), "'", "''") & "'", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                    ' The Double sum is converted to Integer, so amounts are
                                    ' rounded to whole numbers with CInt rounding. For example,
                                    ' 1234.5 becomes 1234.
                                    itecntroamount = Rs_inv.Fields("Amount").Value
                                Else
                                    itecntroamount = 0
                                End If
                                If IsNothing(Rs_inv) = False Then
                                    If Rs_inv.State = 1 Then
                                        Rs_inv.Close()
                                    End If
                                    Rs_inv = Nothing
                                End If

                            ElseIf P_RTYPE = 2 Then
                                Rs_inv = Nothing
                                Rs_inv = New ADODB.Recordset

                                Rs_inv.Open("Select Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Format(Transferout.Invdate,'MMM yy') = '" & Replace(P_GMonth(mthn), "'", "''") & "'", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                    itecntroamount = Rs_inv.Fields("Amount").Value
                                Else
                                    itecntroamount = 0
                                End If
                                If IsNothing(Rs_inv) = False Then
                                    If Rs_inv.State = 1 Then
                                        Rs_inv.Close()
                                    End If
                                    Rs_inv = Nothing
                                End If
                            ElseIf P_RTYPE = 3 Then
                                Rs_inv = Nothing
                                Rs_inv = New ADODB.Recordset

                                Rs_inv.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Format(Sale.Invdate,'MMM yy') = '" & Replace(P_GMonth(mthn), "'", "''") & "'", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                    monsale = Rs_inv.Fields("Amount").Value
                                Else
                                    monsale = 0
                                End If
                                If IsNothing(Rs_inv) = False Then
                                    If Rs_inv.State = 1 Then
                                        Rs_inv.Close()
                                    End If
                                    Rs_inv = Nothing
                                End If

                                Rs_inv = Nothing
                                Rs_inv = New ADODB.Recordset

                                Rs_inv.Open("Select Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Format(Transferout.Invdate,'MMM yy') = '" & Replace(P_GMonth(mthn), "'", "''") & "'", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                    montrans = Rs_inv.Fields("Amount").Value
                                Else
                                    montrans = 0
                                End If
                                If IsNothing(Rs_inv) = False Then
                                    If Rs_inv.State = 1 Then
                                        Rs_inv.Close()
                                    End If
                                    Rs_inv = Nothing
                                End If
                                ' With P_RTYPE 3 the sale figure combines both sources. For
                                ' example, sales of 800 and transfers of 300 give 1100.
                                itecntroamount = Val(monsale) + Val(montrans)
                            End If
                            itecntroamount = Val(itecntroamount) - Val(mDisc)
                            ' The DEF/SUR value is sale minus target, so a target of 2000 with a
                            ' sale of 1500 shows -500.
                            mNetAmt = Val(itecntroamount) - Val(tmpwk)

                            itecntrowdisc = 0
                            ' The percentage is computed only when both target and sale are
                            ' positive, which also avoids dividing by zero; otherwise it stays 0.
                            ' It is stored in an Integer, so 1234 / 2000 * 100 = 61.7 is shown as
                            ' "62.00".
                            If Val(tmpwk) > 0 Then
                                If Val(itecntroamount) > 0 Then
                                    itecntrowdisc = Val(itecntroamount) / Val(tmpwk) * 100
                                End If
                            End If
                            ' The format prints plain numbers with two decimals and no thousands
                            ' separators. For example, 1500 becomes "1500.00" and -500 becomes
                            ' "-500.00".
                            .MSHFlexGrid1.set_TextMatrix(totcol, colno, Format(Val(tmpwk), "########0.00"))
                            ' Both arrays add the target amount: dmfld for this area's total row
                            ' and salefld for the grand total.
                            dmfld(mthn) = Val(dmfld(mthn)) + Val(tmpwk)
                            salefld(mthn) = Val(salefld(mthn)) + Val(tmpwk)

                            .MSHFlexGrid1.set_TextMatrix(totcol, colno + 1, Format(Val(itecntroamount), "########0.00"))
                            ' Both arrays add the sale amount: accudmfld for this area's total row
                            ' and accusalefld for the grand total.
                            accudmfld(mthn) = Val(accudmfld(mthn)) + Val(itecntroamount)
                            accusalefld(mthn) = Val(accusalefld(mthn)) + Val(itecntroamount)

                            .MSHFlexGrid1.set_TextMatrix(totcol, colno + 2, Format(Val(mNetAmt), "########0.00"))

                            .MSHFlexGrid1.set_TextMatrix(totcol, colno + 3, Format(Val(itecntrowdisc), "########0.00"))

                            colno = colno + 4
                        Next

                        ' The accumulated block repeats the target and sale queries with the date
                        ' only bounded by stngdate. It covers all history up to the end of the
                        ' last listed month, not just the months in P_GMonth.
                        Rs_inv = Nothing
                        Rs_inv = New ADODB.Recordset
                        Rs_inv.Open("Select Sum(Targetdetail.Quantity * Targetdetail.Rate) As Amount From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno And Val(Target.Districtno) = '" & SKK & "' And Target.Targetmonth <= #" & stngdate & "#", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                            itecntromd = Rs_inv.Fields("Amount").Value
                        Else
                            itecntromd = 0
                        End If
                        If IsNothing(Rs_inv) = False Then
                            If Rs_inv.State = 1 Then
                                Rs_inv.Close()
                            End If
                            Rs_inv = Nothing
                        End If

                        ' The same P_RTYPE choice as the monthly block decides which tables make
                        ' up the accumulated sale.
                        If P_RTYPE = 1 Then
                            Rs_inv = Nothing
                            Rs_inv = New ADODB.Recordset
                            Rs_inv.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Sale.Invdate <= #" & stngdate & "#", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                ssalamnt = Rs_inv.Fields("Amount").Value
                            Else
                                ssalamnt = 0
                            End If
                            If IsNothing(Rs_inv) = False Then
                                If Rs_inv.State = 1 Then
                                    Rs_inv.Close()
                                End If
                                Rs_inv = Nothing
                            End If

                        ElseIf P_RTYPE = 2 Then
                            Rs_inv = Nothing
                            Rs_inv = New ADODB.Recordset

                            Rs_inv.Open("Select Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Transferout.Invdate <= #" & stngdate & "#", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                ssalamnt = Rs_inv.Fields("Amount").Value
                            Else
                                ssalamnt = 0
                            End If
                            If IsNothing(Rs_inv) = False Then
                                If Rs_inv.State = 1 Then
                                    Rs_inv.Close()
                                End If
                                Rs_inv = Nothing
                            End If
                        ElseIf P_RTYPE = 3 Then
                            Rs_inv = Nothing
                            Rs_inv = New ADODB.Recordset

                            Rs_inv.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Sale.Invdate <= #" & stngdate & "#", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                cumsale = Rs_inv.Fields("Amount").Value
                            Else
                                cumsale = 0
                            End If

                            Rs_inv = Nothing
                            Rs_inv = New ADODB.Recordset

                            Rs_inv.Open("Select Sum(Transferoutdetail.Quantity * Transferoutdetail.Rate) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And Val(Party.Partydistrict) = '" & SKK & "' And Transferout.Invdate <= #" & stngdate & "#", cn_1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If IsDBNull(Rs_inv.Fields("Amount").Value) = False Then
                                cumtrans = Rs_inv.Fields("Amount").Value
                            Else
                                cumtrans = 0
                            End If
                            If IsNothing(Rs_inv) = False Then
                                If Rs_inv.State = 1 Then
                                    Rs_inv.Close()
                                End If
                                Rs_inv = Nothing
                            End If
                            ' Accumulated sales and transfers are added for P_RTYPE 3, both read
                            ' through Val because the transfer total is held as a string.
                            ssalamnt = Val(cumsale) + Val(cumtrans)
                        End If

                        ssalamnt = Val(ssalamnt) - Val(mDisc)
                        ' strSalesPer holds the accumulated sale minus target, not a percentage.
                        ' accuper follows the same positive-only rule and whole-number rounding as
                        ' the monthly percentage.
                        strSalesPer = Val(ssalamnt) - Val(itecntromd)
                        accuper = 0
                        If Val(itecntromd) > 0 Then
                            If Val(ssalamnt) > 0 Then
                                accuper = Val(ssalamnt) / Val(itecntromd) * 100
                            End If
                        End If
                        ' After the month loop, colno points at the accumulated block's first
                        ' column.
                        .MSHFlexGrid1.set_TextMatrix(totcol, colno, Format(Val(itecntromd), "########0.00"))
                        ' itecntrodisc sums accumulated targets for this area, while grpamt sums
                        ' them across all areas.
                        itecntrodisc = Val(itecntrodisc) + Val(itecntromd)
                        grpamt = Val(grpamt) + Val(itecntromd)

                        .MSHFlexGrid1.set_TextMatrix(totcol, colno + 1, Format(Val(ssalamnt), "########0.00"))
                        ' grptotalamt sums accumulated sales for this area, while grpsale sums
                        ' them across all areas.
                        grptotalamt = Val(grptotalamt) + Val(ssalamnt)
                        grpsale = Val(grpsale) + Val(ssalamnt)

                        .MSHFlexGrid1.set_TextMatrix(totcol, colno + 2, Format(Val(strSalesPer), "########0.00"))

                        .MSHFlexGrid1.set_TextMatrix(totcol, colno + 3, Format(Val(accuper), "########0.00"))

                        ' This count of district rows decides whether the area gets a total row.
                        itecntroamt = itecntroamt + 1
                        rs_frt.MoveNext()
                    Loop
                    ' A blank row is appended after the district rows, so the total row, if any,
                    ' follows a gap.
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    ' The total row is written only when the area has more than one district,
                    ' because a single district row already shows the area's figures.
                    If itecntroamt > 1 Then
                        totcol = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = totcol + 1
                        myform.MSHFlexGrid1.Row = totcol
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(totcol, 0, "AREA TOTAL : ")
                        colno = 1
                        For mthn = LBound(P_GMonth) To UBound(P_GMonth)

                            ' The area's monthly deficit/surplus and percentage come from the
                            ' per-area arrays, using the same sign and positive-only rules as the
                            ' district rows.
                            rowstr = Val(accudmfld(mthn)) - Val(dmfld(mthn))
                            itecntrowdisc = 0
                            If Val(dmfld(mthn)) > 0 Then
                                If Val(accudmfld(mthn)) > 0 Then
                                    itecntrowdisc = Val(accudmfld(mthn)) / Val(dmfld(mthn)) * 100
                                End If
                            End If
                            ' Each total cell is selected before CellBackColor, because the colour
                            ' applies to the selected cell; the whole total row ends up yellow.
                            myform.MSHFlexGrid1.Row = totcol
                            myform.MSHFlexGrid1.Col = colno
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(totcol, colno, Format(Val(dmfld(mthn)), "########0.00"))

                            myform.MSHFlexGrid1.Row = totcol
                            myform.MSHFlexGrid1.Col = colno + 1
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(totcol, colno + 1, Format(Val(accudmfld(mthn)), "########0.00"))

                            myform.MSHFlexGrid1.Row = totcol
                            myform.MSHFlexGrid1.Col = colno + 2
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(totcol, colno + 2, Format(Val(rowstr), "########0.00"))

                            myform.MSHFlexGrid1.Row = totcol
                            myform.MSHFlexGrid1.Col = colno + 3
                            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(totcol, colno + 3, Format(Val(itecntrowdisc), "########0.00"))

                            colno = colno + 4
                        Next

                        ' The area's accumulated totals use the per-area counters. For example, a
                        ' target of 10000 and a sale of 9000 give -1000 and 90.00.
                        areadiff = Val(grptotalamt) - Val(itecntrodisc)
                        itecntrowdisc = 0
                        If Val(itecntrodisc) > 0 Then
                            If Val(grptotalamt) > 0 Then
                                itecntrowdisc = Val(grptotalamt) / Val(itecntrodisc) * 100
                            End If
                        End If
                        myform.MSHFlexGrid1.Row = totcol
                        myform.MSHFlexGrid1.Col = colno
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(totcol, colno, Format(Val(itecntrodisc), "########0.00"))

                        myform.MSHFlexGrid1.Row = totcol
                        myform.MSHFlexGrid1.Col = colno + 1
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(totcol, colno + 1, Format(Val(grptotalamt), "########0.00"))

                        myform.MSHFlexGrid1.Row = totcol
                        myform.MSHFlexGrid1.Col = colno + 2
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(totcol, colno + 2, Format(Val(areadiff), "########0.00"))

                        myform.MSHFlexGrid1.Row = totcol
                        myform.MSHFlexGrid1.Col = colno + 3
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        .MSHFlexGrid1.set_TextMatrix(totcol, colno + 3, Format(Val(itecntrowdisc), "########0.00"))
                    End If
                    totcol = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = totcol
                End If
                ' The district recordset is closed per area so that the next area can open a fresh
                ' one.
                If IsNothing(rs_frt) = False Then
                    If rs_frt.State = 1 Then
                        rs_frt.Close()
                    End If
                    rs_frt = Nothing
                End If
                Rs_dmd.MoveNext()
            Loop
            If IsNothing(Rs_dmd) = False Then
                If Rs_dmd.State = 1 Then
                    Rs_dmd.Close()
                End If
                Rs_dmd = Nothing
            End If
            ' The grand total appears only when more than one area produced a section. Unlike the
            ' area totals, it is not coloured.
            If areacnt > 1 Then
                totcol = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = totcol + 1
                .MSHFlexGrid1.set_TextMatrix(totcol, 0, "GRAND TOTAL : ")
                colno = 1
                For mthn = LBound(P_GMonth) To UBound(P_GMonth)
                    ' Monthly grand figures come from the report-wide arrays, which were never
                    ' cleared between areas.
                    lotqty = Val(accusalefld(mthn)) - Val(salefld(mthn))
                    itecntrowdisc = 0
                    If Val(salefld(mthn)) > 0 Then
                        If Val(accusalefld(mthn)) > 0 Then
                            itecntrowdisc = Val(accusalefld(mthn)) / Val(salefld(mthn)) * 100
                        End If
                    End If
                    .MSHFlexGrid1.set_TextMatrix(totcol, colno, Format(Val(salefld(mthn)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(totcol, colno + 1, Format(Val(accusalefld(mthn)), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(totcol, colno + 2, Format(Val(lotqty), "########0.00"))
                    .MSHFlexGrid1.set_TextMatrix(totcol, colno + 3, Format(Val(itecntrowdisc), "########0.00"))
                    colno = colno + 4
                Next
                ' TmpStr holds the report-wide accumulated sale minus target, and the percentage
                ' again needs both totals to be positive.
                TmpStr = Val(grpsale) - Val(grpamt)
                itecntrowdisc = 0
                If Val(grpamt) > 0 Then
                    If Val(grpsale) > 0 Then
                        itecntrowdisc = Val(grpsale) / Val(grpamt) * 100
                    End If
                End If
                .MSHFlexGrid1.set_TextMatrix(totcol, colno, Format(Val(grpamt), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(totcol, colno + 1, Format(Val(grpsale), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(totcol, colno + 2, Format(Val(TmpStr), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(totcol, colno + 3, Format(Val(itecntrowdisc), "########0.00"))
            End If

            ' A trailing blank row is added. FixedRows keeps the header row in place when
            ' scrolling, and the selection returns to the top-left data cell.
            totcol = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = totcol + 1

            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0

            ' The label is rebuilt in bold with the same family and size, then given the date
            ' range title.
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, System.Drawing.FontStyle.Bold)
            .Label3.Text = "Area Wise Deficit / Surplus From : " + Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            myform.Text = "Area Wise Deficit / Surplus"
        End With
        ' This closes the progress window using the handle returned by pmsSetProcess. The user log
        ' then records the form caption with at most 200 characters of the label text.
        pmsCloseProcess(s)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn_1.Close()
        Rs_dmd = Nothing
        Rs_inv = Nothing
        rs_frt = Nothing

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Rebuilds a comma-separated list for a SQL IN clause. Items made only of digits, and empty
    ''' items, pass through unquoted. Every other item becomes a quoted string literal. For example,
    ''' "3, 7,North" becomes "3,7,'North'".
    ''' </summary>
    Private Function AreaNoInList(ByVal values As String) As String
        Dim parts() As String = Split(values & "", ",")
        For i As Integer = 0 To UBound(parts)
            Dim item As String = Trim(parts(i))
            ' The Like pattern matches when the trimmed item contains at least one character
            ' outside 0-9, so "-5" and "12a" are quoted.
            If item <> "" AndAlso item Like "*[!0-9]*" Then
                ' An item that already has surrounding quotes is unwrapped, and its doubled quotes
                ' are collapsed, so re-quoting does not double them twice. For example, "'N''E'"
                ' becomes N'E and then "'N''E'" again.
                If Len(item) >= 2 AndAlso Left(item, 1) = "'" AndAlso Right(item, 1) = "'" Then
                    item = Replace(Mid(item, 2, Len(item) - 2), "''", "'")
                End If
                item = "'" & Replace(item, "'", "''") & "'"
            End If
            parts(i) = item
        Next
        ' Items are joined back in their original order with plain commas, the spaces around each
        ' one having been trimmed.
        Return Join(parts, ",")
    End Function


End Class

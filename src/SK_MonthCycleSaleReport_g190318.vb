' Builds a month-by-district sales grid on the form passed in as from11. It first settles a date
' range, taken from the arguments, from the company's year, or after Sk_CallDateDialog, and turns
' it into a list of "MMM yy" month labels. Sk_LoadCusparty then shows those months with the
' district names to the user, and the code reads back the ticked months, districts, cycle length
' and source choice from the grids of SK_FrmCusparty. For each month row and each district column
' it sums detail amounts from the database. Along the way it keeps running per-cycle and grand
' totals, writing a subtotal row every CycleMonths months. The connection Fromx and the
' class-level range cdt1/cdt2 are shared by every step.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' from11 must expose MSHFlexGrid1, Label3, Text and Show, because the method reaches them
    ''' late-bound through frm. The date arguments only seed the range; the range actually used is
    ''' whatever cdt1 and cdt2 hold after the date handling below.
    ''' </summary>
    Public Sub SK_MonthCycleSaleReport_g190318(ByVal from11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' Any runtime error from here on is skipped and execution resumes at the next statement,
        ' so a failed query or grid call does not stop the report from being built.
        On Error Resume Next
        Dim Fromx As New ADODB.Connection
        Dim RsLoc As ADODB.Recordset
        Dim RsX As ADODB.Recordset
        Dim DistinctSearchTxt As Object
        Dim xTxtGetDateFrom As Object
        Dim xTxtGetDateTo As Object
        Dim TotalD As Object
        Dim TotalDTo As Object
        Dim DateColx As Object
        Dim TotalDis As Object
        Dim newYY As Object
        Dim oldYY As Object
        Dim TotalDisTarget As Object
        Dim xTotDate As Object
        Dim PartySearchTxt As Object
        Dim c1 As Object
        Dim c2 As Object
        Dim tDist As Object
        Dim tArear As Object
        Dim tSno As Object
        Dim tsub As Object
        Dim tTit As Object
        Dim sqlArea As Object
        Dim tAlign As Object
        Dim sPop As Object
        Dim CycleMonths As Object
        Dim SaleDetailField As Object
        Dim DisCount As Object
        Dim TotRow As Object
        Dim J As Object
        Dim ColCount As Object
        Dim ThCol As Object
        Dim MinCyYY As Object
        Dim CyCol As Object
        Dim BtCol As Object
        Dim MonthCnt As Object
        Dim SumPas As Object
        Dim RowCount As Object
        Dim cnt As Object
        Dim DistrictNo As Object
        Dim SaleDate As Object
        Dim SumDate As Object
        Dim K As Object
        Dim MinCy As Object
        Dim I As Integer

        ' Fromx is opened once and shared by every query below. It is closed on the selection
        ' exits and at the end.
        Fromx.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the company row supplies a fallback range. The passed
        ' dates count as missing if they are not dates or equal the default Date value, which
        ' compares equal to the time-only string "12:00:00 AM".
        If UseReportDateUniv = False Then
            RsLoc = New ADODB.Recordset
            DistinctSearchTxt = "SELECT yearfrom, yearto,prefix From company"
            RsLoc.Open(DistinctSearchTxt, Fromx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = RsLoc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RsLoc.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = RsLoc.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsLoc.Close()
            ' In this branch the date dialog is always called after the company range is set. In
            ' the other branch it is called only when the range is missing.
            Call Sk_CallDateDialog(constring, 0)

        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                Call Sk_CallDateDialog(constring, 0)
            End If

        End If
        ' cdt1 and cdt2 are read here, after Sk_CallDateDialog, so any change that call makes to
        ' the range is what the report uses.
        xTxtGetDateFrom = VB.Format(cdt1, "MM/dd/yyyy")
        xTxtGetDateTo = VB.Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' If either end is still not a date, the report stops before the selection form is shown.
        If IsDate(cdt1) = False Then
            Exit Sub
        End If

        If IsDate(cdt2) = False Then
            Exit Sub
        End If
        Dim frm As Object = from11
        Dim JrCol() As Object
        Dim DatCol() As Object
        RsX = New ADODB.Recordset
        TotalD = cdt1
        TotalDTo = cdt2
        DateColx = 2
        TotalDis = ""
        ' Walks the range one day at a time and records each month label the first time it
        ' appears. For example, 15 Mar 2019 to 10 May 2019 gives TotalDisTarget "'Mar 19','Apr
        ' 19','May 19'" for the SQL IN list and xTotDate "Mar 19,Apr 19,May 19" for the selection
        ' form.
        Do While CDate(TotalD) <= CDate(TotalDTo)
            newYY = VB.Format(TotalD, "MMM yy")
            ' oldYY starts empty, so the first day always opens a new month. The case-insensitive
            ' compare means only a real month change adds a label.
            If UCase(newYY) <> UCase(oldYY) Then
                oldYY = VB.Format(TotalD, "MMM yy")
                If TotalDisTarget = "" Then
                    TotalDisTarget = "'" & VB.Format(TotalD, "MMM yy") & "'"
                Else
                    TotalDisTarget = TotalDisTarget & ",'" & VB.Format(TotalD, "MMM yy") & "'"
                End If
                If xTotDate = "" Then
                    xTotDate = VB.Format(TotalD, "MMM yy")
                Else
                    xTotDate = xTotDate & "," & VB.Format(TotalD, "MMM yy")
                End If

            End If
            TotalD = DateAdd("d", 1, CDate(TotalD))
        Loop
        DistinctSearchTxt = ""
        ' Lists each district name that has a Target row in one of the months found above. These
        ' names become the choices the user can tick on the selection form.
        DistinctSearchTxt = "Select Distinct District.Districtname As Hqr From Target INNER JOIN District On Target.Districtno = District.Districtno Where Format(Target.targetmonth,'MMM YY') In(" & TotalDisTarget & ") order by District.Districtname "
        PartySearchTxt = "Select HQTR"
        c1 = "3000"
        c2 = "1"
        tDist = xTotDate
        tArear = "MONTH CYCLE"
        tSno = "1000"
        tsub = "1"
        tTit = "|SL|DISTRIBUTION, TRANSFEROUT"
        sqlArea = "SELECT"
        tAlign = "2500"
        sPop = "1"

        ' Presets a cycle length of 3 months. Whatever the user leaves in Text1 is read back into
        ' CycleMonths after the form closes.
        SK_FrmCusparty.Text1.Text = "03"

        Sk_LoadCusparty(DistinctSearchTxt, 0, PartySearchTxt, c1, c2, 1, Fromx, 0, "MONTH CYCLE", _
        "", tDist, 1, tArear, tSno, tsub, 1, Fromx, tTit, 1, sqlArea, tAlign, sPop, 1, Fromx, _
        "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' The form's reject checkbox, or a district grid with only its header row, ends the report
        ' without building anything.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then Fromx.Close() : Exit Sub
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then Fromx.Close() : Exit Sub
        ' Only the tick column of the first two data rows of MSHFlexGrid1 is checked here. When
        ' both hold 0 the user is told nothing was selected.
        If CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 0 And CDbl(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 0 Then MsgBox("No Selection") : Fromx.Close() : Exit Sub
        CycleMonths = Val(SK_FrmCusparty.Text1.Text)
        ' Rows 1 and 2 of MSHFlexGrid3 pick the source: 1 means sales only and 2 means
        ' transfer-outs only. Both ticked, or neither ticked, gives 3, which adds the two sums
        ' together.
        If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1)) = 1 Then
            If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then
                SaleDetailField = 3
            Else
                SaleDetailField = 1 'SALE
            End If
        Else
            If Val(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then
                SaleDetailField = 2 'TRANSFEROUT
            Else
                SaleDetailField = 3
            End If
        End If
        ' Counts the ticked months in MSHFlexGrid2. A count of 0 makes the loop below take every
        ' month row.
        For I = 0 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1)) = 1 Then
                DisCount = Val(DisCount) + 1
            End If
        Next I
        TotRow = SK_FrmCusparty.MSHFlexGrid2.Rows - 2
        If TotRow < 0 Then TotRow = 0
        Dim tCy() As Object
        ' When no month is ticked, every row of MSHFlexGrid2 below the header is used, so tCy is
        ' sized to them.
        If DisCount > 0 Then ReDim tCy(DisCount - 1)
        If DisCount = 0 Then ReDim tCy(TotRow)
        TotalDisTarget = ""
        I = 0
        ' Copies the chosen month labels, trimmed and in grid order, into tCy. Their order sets
        ' the row order of the report and where each cycle ends.
        For J = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If DisCount = 0 Or Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(J, 1)) = 1 Then
                tCy(I) = LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(J, 2)))
                If TotalDisTarget = "" Then
                    TotalDisTarget = "'" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(J, 2))) & "'"
                Else
                    TotalDisTarget = TotalDisTarget & " , '" & LTrim(RTrim(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(J, 2))) & "'"
                End If
                I = I + 1
            End If

        Next J

        ' DisCount is reused here to count ticked districts in MSHFlexGrid1. When none are ticked,
        ' every district row becomes a column.
        DisCount = "0"
        For I = 0 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1)) = 1 Then DisCount = DisCount + 1
        Next I
        TotRow = SK_FrmCusparty.MSHFlexGrid1.Rows
        If TotRow <= 0 Then TotRow = 0
        ' The report grid is rebuilt from scratch: column 0 holds month and cycle labels, then one
        ' column per chosen district, then TOTAL.
        frm.MSHFlexGrid1.Clear()
        frm.MSHFlexGrid1.Rows = 1
        frm.MSHFlexGrid1.set_Cols(1)
        frm.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
        frm.MSHFlexGrid1.set_ColWidth(0, 2000)
        frm.MSHFlexGrid1.set_ColAlignment(0, 1)
        frm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ColCount = 0
        ' DatCol collects the current cycle's sums and JrCol the grand sums, both indexed by
        ' report column minus one. Sizing them to Rows gives Rows+1 slots, which is enough for
        ' every possible district column plus TOTAL.
        ReDim DatCol(SK_FrmCusparty.MSHFlexGrid1.Rows)
        ReDim JrCol(SK_FrmCusparty.MSHFlexGrid1.Rows)

        For I = 0 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If DisCount = 0 Or Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1)) = 1 Then
                DatCol(ColCount) = 0 : JrCol(ColCount) = 0 : ColCount = ColCount + 1
                ThCol = frm.MSHFlexGrid1.get_Cols()
                frm.MSHFlexGrid1.set_Cols(ThCol + 1)
                frm.MSHFlexGrid1.set_TextMatrix(0, ThCol, SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2))
                frm.MSHFlexGrid1.set_ColWidth(ThCol, 2000)
                frm.MSHFlexGrid1.set_ColAlignment(ThCol, 7)
                frm.MSHFlexGrid1.set_ColAlignmentFixed(ThCol, 1)
            End If
        Next I
        ThCol = frm.MSHFlexGrid1.get_Cols()
        frm.MSHFlexGrid1.set_Cols(ThCol + 1)
        frm.MSHFlexGrid1.set_TextMatrix(0, ThCol, "TOTAL")
        frm.MSHFlexGrid1.set_ColAlignment(ThCol, 7)
        frm.MSHFlexGrid1.set_ColAlignmentFixed(ThCol, 1)
        ' With a single district column the TOTAL column is narrowed to width 1, since it would
        ' only repeat that district's figures.
        If ThCol = 2 Then
            frm.MSHFlexGrid1.set_ColWidth(ThCol, 1)
        Else
            frm.MSHFlexGrid1.set_ColWidth(ThCol, 2000)
        End If
        ' MinCyYY is the tCy index of the last month in the current cycle. With CycleMonths 3 and
        ' seven months (indices 0 to 6), subtotals follow indices 2 and 5, and month 6 is closed
        ' after the loop. A cycle length of 0 gives -1, which never matches, so all months fall
        ' into one final 1ST CYCLE row.
        MinCyYY = CycleMonths - 1
        CyCol = 1

        For BtCol = LBound(tCy) To UBound(tCy)
            MonthCnt = Val(MonthCnt) + 1
            SumPas = 0
            RowCount = frm.MSHFlexGrid1.Rows
            frm.MSHFlexGrid1.Rows = RowCount + 1
            frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, UCase(tCy(BtCol)))
            ' The loop stops at Cols-2 so that the TOTAL column is skipped. Each column header is
            ' a district name and is looked up to get its Districtno.
            For I = 1 To frm.MSHFlexGrid1.get_Cols() - 2
                Dim SaleAmount, SaleTransAmount As Object
                cnt = frm.MSHFlexGrid1.get_TextMatrix(0, I)
                ' Single quotes in the name are doubled so the name stays a single SQL string
                ' literal.
                RsX.Open("Select * From District Where districtname = '" & Replace(cnt, "'", "''") & "'", Fromx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If IsDBNull(RsX.Fields("Districtno").Value) = False Then DistrictNo = RsX.Fields("Districtno").Value
                RsX.Close()
                If SaleDetailField = 1 Then
                    ' A line's amount is Quantity*Rate minus discount, so 10 at 5 with a discount
                    ' of 2 adds 48. Rows are filtered to parties of this district and invoices
                    ' whose "MMM YY" label equals the row's month.
                    RsX.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate  - Saledetail.discount) As Amount From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno Where Val(Party.Partydistrict) = '" & DistrictNo & "' And Format(Sale.Invdate,'MMM YY') = '" & tCy(BtCol) & "'", Fromx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If IsDBNull(RsX.Fields("Amount").Value) = False Then
                        SaleDate = RsX.Fields("Amount").Value
                    Else : SaleDate = 0
                    End If
                    RsX.Close()
                ElseIf SaleDetailField = 2 Then
                    RsX.Open("Select Sum(TransferOutdetail.Quantity * TransferOutdetail.Rate  - TransferOutdetail.discount) As Amount From TransferOutdetail INNER JOIN (TransferOut INNER JOIN Party On TransferOut.Pcode = Party.Pcode) On TransferOut.Invno = TransferOutdetail.Invno Where Val(Party.Partydistrict) = '" & DistrictNo & "' And Format(TransferOut.Invdate,'MMM YY') = '" & tCy(BtCol) & "'", Fromx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If IsDBNull(RsX.Fields("Amount").Value) = False Then
                        SaleDate = RsX.Fields("Amount").Value
                    Else : SaleDate = 0
                    End If
                    RsX.Close()
                ElseIf SaleDetailField = 3 Then
                    ' Choice 3 runs both the sales and the transfer-out sums for the same district
                    ' and month. Each missing (null) sum is treated as 0 before the two are added.
                    RsX.Open("Select Sum(Saledetail.Quantity * Saledetail.Rate  - Saledetail.discount) As Amount From Saledetail INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno Where Val(Party.Partydistrict) = '" & DistrictNo & "' And Format(Sale.Invdate,'MMM YY') = '" & tCy(BtCol) & "'", Fromx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If IsDBNull(RsX.Fields("Amount").Value) = False Then
                        SaleAmount = RsX.Fields("Amount").Value
                    Else
                        SaleAmount = 0
                    End If
                    RsX.Close()
                    RsX.Open("Select Sum(TransferOutdetail.Quantity * TransferOutdetail.Rate  - TransferOutdetail.discount) As Amount From TransferOutdetail INNER JOIN (TransferOut INNER JOIN Party On TransferOut.Pcode = Party.Pcode) On TransferOut.Invno = TransferOutdetail.Invno Where Val(Party.Partydistrict) = '" & DistrictNo & "' And Format(TransferOut.Invdate,'MMM YY') = '" & tCy(BtCol) & "'", Fromx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If IsDBNull(RsX.Fields("Amount").Value) = False Then
                        SaleTransAmount = RsX.Fields("Amount").Value
                    Else
                        SaleTransAmount = 0
                    End If
                    RsX.Close()
                    SaleDate = Val(SaleAmount) + Val(SaleTransAmount)
                End If

                ' The amount is written rounded to two decimals and then read back with Val. This
                ' means the row total and both accumulators add the displayed figures, for example
                ' 48.456 becomes 48.46.
                frm.MSHFlexGrid1.set_TextMatrix(RowCount, I, VB.Format(Val(SaleDate), "########0.00"))
                SumPas = Val(SumPas) + Val(frm.MSHFlexGrid1.get_TextMatrix(RowCount, I))
                DatCol(I - 1) = Val(DatCol(I - 1)) + Val(frm.MSHFlexGrid1.get_TextMatrix(RowCount, I))
                JrCol(I - 1) = Val(JrCol(I - 1)) + Val(frm.MSHFlexGrid1.get_TextMatrix(RowCount, I))
            Next I

            ' The last column is TOTAL. Its row sum also goes into DatCol and JrCol, so the cycle
            ' and grand rows get a TOTAL figure too.
            SumDate = frm.MSHFlexGrid1.get_Cols() - 1
            frm.MSHFlexGrid1.set_TextMatrix(RowCount, SumDate, VB.Format(Val(SumPas), "########0.00"))
            DatCol(SumDate - 1) = Val(DatCol(SumDate - 1)) + Val(frm.MSHFlexGrid1.get_TextMatrix(RowCount, SumDate))
            JrCol(SumDate - 1) = Val(JrCol(SumDate - 1)) + Val(frm.MSHFlexGrid1.get_TextMatrix(RowCount, SumDate))
            newYY = LCutting(tCy(BtCol))
            ' When this month closes a cycle, a labelled subtotal row is written from DatCol,
            ' followed by a blank spacer row. Labels exist only up to 12TH CYCLE; any later
            ' cycle's label cell stays empty.
            If BtCol = MinCyYY Then
                RowCount = frm.MSHFlexGrid1.Rows
                frm.MSHFlexGrid1.Rows = RowCount + 1
                If CyCol = 1 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "1ST CYCLE") : End If
                If CyCol = 2 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "2ND CYCLE") : End If
                If CyCol = 3 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "3RD CYCLE") : End If
                If CyCol = 4 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "4TH CYCLE") : End If
                If CyCol = 5 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "5TH CYCLE") : End If
                If CyCol = 6 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "6TH CYCLE") : End If
                If CyCol = 7 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "7TH CYCLE") : End If
                If CyCol = 8 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "8TH CYCLE") : End If
                If CyCol = 9 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "9TH CYCLE") : End If
                If CyCol = 10 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "10TH CYCLE") : End If
                If CyCol = 11 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "11TH CYCLE") : End If
                If CyCol = 12 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "12TH CYCLE") : End If
                For I = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                    frm.MSHFlexGrid1.set_TextMatrix(RowCount, I, VB.Format(Val(DatCol(I - 1)), "########0.00"))
                Next I
                RowCount = frm.MSHFlexGrid1.Rows
                frm.MSHFlexGrid1.Rows = RowCount + 1
                ' DatCol is zeroed so the next cycle starts from nothing. JrCol keeps running for
                ' the grand total.
                For K = LBound(DatCol) To UBound(DatCol)
                    DatCol(K) = 0
                Next K
                MinCyYY = MinCyYY + CycleMonths
                CyCol = CyCol + 1
                ' MinCy keeps the index of the spacer row just added. The check after the loop
                ' compares against it to see if months were added since the last subtotal.
                MinCy = RowCount
            End If
        Next BtCol
        RowCount = frm.MSHFlexGrid1.Rows - 1
        ' If the grid's last row lies past that spacer, some months are not yet in any cycle, so a
        ' final subtotal is written for them. When the month count is an exact multiple of
        ' CycleMonths, the last row is the spacer itself and nothing is added.
        If RowCount > MinCy Then
            RowCount = frm.MSHFlexGrid1.Rows
            frm.MSHFlexGrid1.Rows = RowCount + 1
            If CyCol = 1 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "1ST CYCLE") : End If
            If CyCol = 2 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "2ND CYCLE") : End If
            If CyCol = 3 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "3RD CYCLE") : End If
            If CyCol = 4 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "4TH CYCLE") : End If
            If CyCol = 5 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "5TH CYCLE") : End If
            If CyCol = 6 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "6TH CYCLE") : End If
            If CyCol = 7 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "7TH CYCLE") : End If
            If CyCol = 8 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "8TH CYCLE") : End If
            If CyCol = 9 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "9TH CYCLE") : End If
            If CyCol = 10 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "10TH CYCLE") : End If
            If CyCol = 11 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "11TH CYCLE") : End If
            If CyCol = 12 Then : frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "12TH CYCLE") : End If
            For I = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                frm.MSHFlexGrid1.set_TextMatrix(RowCount, I, VB.Format(Val(DatCol(I - 1)), "########0.00"))
            Next I
            RowCount = frm.MSHFlexGrid1.Rows
            frm.MSHFlexGrid1.Rows = RowCount + 1
            For K = LBound(DatCol) To UBound(DatCol)
                DatCol(K) = 0
            Next K
        End If

        ' A grand total, placed after one blank row, is written only when more than one month row
        ' was produced.
        If Val(MonthCnt) > 1 Then
            RowCount = frm.MSHFlexGrid1.Rows
            frm.MSHFlexGrid1.Rows = RowCount + 1
            RowCount = frm.MSHFlexGrid1.Rows
            frm.MSHFlexGrid1.Rows = RowCount + 1
            frm.MSHFlexGrid1.set_TextMatrix(RowCount, 0, "GRAND TOTAL")
            For I = 1 To frm.MSHFlexGrid1.get_Cols() - 1
                frm.MSHFlexGrid1.set_TextMatrix(RowCount, I, VB.Format(Val(JrCol(I - 1)), "########0.00"))
            Next I
        End If
        ' A trailing empty row is added, and the header row is fixed so it stays in place while
        ' the grid scrolls.
        frm.MSHFlexGrid1.Rows = frm.MSHFlexGrid1.Rows + 1
        frm.MSHFlexGrid1.FixedRows = 1
        frm.MSHFlexGrid1.Row = 1
        frm.MSHFlexGrid1.Col = 0

        ' The caption shows the range by month only, from the settled cdt1 and cdt2.
        frm.Label3.Text = "Head Qtr. Wise Budget Planning From " & VB.Format(cdt1, "MMM yy") & " To " & VB.Format(cdt2, "MMM yy")
        frm.Text = "Head Qtr. Wise Budget Planning"
        frm.Show()
        ' Clearing frm drops only this local reference. The form shown to the user stays open, and
        ' the shared connection is closed last.
        frm = Nothing
        Fromx.Close()
    End Sub
End Class

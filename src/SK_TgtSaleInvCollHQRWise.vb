' Fills the form's flex grid with a monthly report per district: for each district in a comma list
' and each month label, aggregate queries total target, primary sales or transfers, credits,
' inventory and collections, and achievement and surplus/deficit columns are derived from them.
' SK_DistrictNoList reduces the list to numbers for the IN clause that drives the outer loop. All
' queries share one ADODB connection, and each month row feeds a per-district total and a grand
' total. A progress dialog opened on the first district can end the run between districts.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds the whole report in one pass. The late-bound myform must expose MSHFlexGrid1, Label3
    ''' and Text. cdt1 and cdt2 only appear in the titles. P_RTYPE chooses the primary figure: 1
    ''' uses Sale, 2 uses Transferout, 3 adds both. P_TPROD1 is the district list, and P_GMonth
    ''' holds labels such as "Mar 24" whose text must match what the database's Format(date,'MMM
    ''' yy') produces. LoginOperator is only passed to the user log.
    ''' </summary>
    Public Sub SK_TgtSaleInvCollHQRWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal stype As Object, ByVal P_Pmnth As String, ByVal P_GMonth As Object(), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A runtime error in any statement does not stop the report; execution moves on to the
        ' next statement. A failed query therefore does not raise, and the amount for that figure
        ' keeps whatever it held at that point, which is usually the zero it was reset to for the
        ' current month.
        On Error Resume Next
        Dim frmlog As New clsPmsErrorLog
        Dim mcn As New Connection
        Dim P_Month1 As Date
        Dim P_Month2 As Date
        Dim P_Month3 As Date
        Dim P_Month4 As Date
        Dim P_Month5 As Date
        Dim pMnth As String
        Dim pDate As String
        Dim G_Month As String
        Dim MesgTitle As String
        Dim mdisno1 As Integer
        Dim mdisno As Integer
        Dim lCnt As Integer
        Dim MainTitle As String
        Dim mprocess As String
        Dim y1 As String
        Dim ym1 As String
        Dim kk As Integer
        Dim kk1 As Integer
        Dim kk2 As Integer
        Dim kk3 As Integer
        Dim jj1 As Integer
        Dim rw1 As Double
        Dim rw As Integer
        Dim proid As Integer
        Dim tcnt As Double
        Dim rr4 As Integer
        Dim trates As Double
        Dim tamount As Double
        Dim tchallan As Double
        Dim twbal As Double
        Dim j As Integer
        Dim Amount1 As Double
        Dim Amount2 As Double
        Dim Amount3 As Double
        Dim tmpAmount1 As Double
        Dim tmpAmount2 As Double
        Dim tmpAmount3 As Double
        Dim tmpAmount5 As Double
        Dim tmpAmount6 As Double
        Dim tmpAmount7 As Double
        Dim tmpAmount8 As Double
        Dim tmpAmount9 As Double
        Dim tmpAmount10 As Double
        Dim tmpAmount11 As Double
        Dim AccuAmount1 As Double
        Dim AccuAmount2 As Double
        Dim AccuAmount3 As Double
        Dim AccuAmount7 As Double
        Dim AccuAmount8 As Double
        Dim TotAmount1 As Double
        Dim TotAmount2 As Double
        Dim TotAmount3 As Double
        Dim TotAmount4 As Double
        Dim TotAmount5 As Double
        Dim TotAmount6 As Double
        Dim TotAmount7 As Double
        Dim TotAmount8 As Double
        Dim TotAmount9 As Double
        Dim TotAmount10 As Double
        Dim GrandAmount1 As Double
        Dim GrandAmount2 As Double
        Dim GrandAmount3 As Double
        Dim GrandAmount4 As Double
        Dim GrandAmount5 As Double
        Dim GrandAmount6 As Double
        Dim GrandAmount7 As Double
        Dim GrandAmount8 As Double
        Dim GrandAmount9 As Double
        Dim GrandAmount10 As Double
        Dim ds As String
        Dim cmonth As String
        Dim cmon1 As String
        Dim cyr As String
        Dim mDate1 As Date
        Dim mDate2 As Date
        Dim mDate3 As Date
        Dim temonth2 As String
        Dim temonth1 As Date
        Dim pstatus As String
        Dim sMonth As String
        Dim SaleQry As String
        Dim TransQry As String
        Dim CreditQry As String
        Dim InvQry As String
        Dim MoneyQry As String
        Dim TargetQry As String
        Dim UnionQry As String
        ' This one connection carries every query in the method. It is closed either at the early
        ' exit on cancellation or at the very end.
        mcn.Open(constring)

        ' The grid is emptied before the title and header are written, so rows from an earlier run
        ' never mix with this one.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)

        Dim Rs As New ADODB.Recordset
        Dim Rs1 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset

        ' The label keeps its current face and size and is only switched to bold; its text is
        ' later cut to 200 characters for the user log.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "HQtr Wise Target / Sale / Inventory / Coll Report From : " & Format((cdt1), "dd/MM/yy") & " To " & Format((cdt2), "dd/MM/yy")
        myform.Text = "HQtr WISE TGT / SALE / INVT / COLL REPORT"

        With myform

            ' Rows is set to 2, so row 0 holds the headers and row 1 stays blank. Every later row
            ' is appended by reading Rows and growing it by one, so data starts at row 2.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(11)

            ' Column 0 holds the district or month name; columns 1 to 10 hold amounts, and the
            ' code below fills them in this same order. When a header is renamed or a column is
            ' moved, the set_TextMatrix calls for the month, TOTAL and GRAND TOTAL rows must be
            ' changed to match.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 1, "TGT")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "PRIMARY")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "NET ACH")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 4, "C INV")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 5, "SEC SALE")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 6, "S RET")
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 7, "COLL")
            .MSHFlexGrid1.set_ColWidth(7, 1500)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 8, "SUR / DEF")
            .MSHFlexGrid1.set_ColWidth(8, 1500)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 9, "ACCU NET ACH")
            .MSHFlexGrid1.set_ColWidth(9, 1700)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 10, "ACCU SUR / DEF")
            .MSHFlexGrid1.set_ColWidth(10, 1800)
            .MSHFlexGrid1.set_ColAlignment(10, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

        End With

        y1 = "0"

        ' Only the numbers produced by SK_DistrictNoList reach the IN clause. An empty or
        ' non-numeric list becomes IN(NULL), which matches no district, so the loop body never
        ' runs and only the header and blank rows remain.
        ds = "Select Districtname,districtno From district WHERE DISTRICTNO IN(" & SK_DistrictNoList(P_TPROD1) & ") order By Districtname"
        Rs = Nothing
        Rs = New ADODB.Recordset
        ' A static cursor is used so that AbsolutePosition gives the district's 1-based position
        ' in the result.
        Rs.Open(ds, mcn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While Rs.EOF = False

            ' The first district, at position 1, opens the progress dialog and keeps its handle in
            ' lCnt. Every later district first asks pmsProcessStatus with that handle whether to
            ' continue.
            mdisno1 = Rs.AbsolutePosition
            mdisno = mdisno1
            MainTitle = "HQtr Wise Target / Sale / Inventory / Coll Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            If Val(mdisno) = 1 Then
                lCnt = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", MainTitle)
            Else
                ' When pmsProcessStatus returns True, the method closes the recordset and the
                ' connection and leaves. Rows already written stay in the grid, and the grand
                ' total, FixedRows setup, user log and pmsCloseProcess are all skipped.
                If SK_ModGlobal.pmsProcessStatus(lCnt, "") Then
                    If Rs.State = 1 Then Rs.Close()
                    mcn.Close()
                    Exit Sub
                End If
            End If
            mprocess = "Gathering Information....."

            ' These values are reset for each district. rw1 = 5 is only a nonzero marker meaning
            ' the yellow district-name row is not yet written. tcnt counts this district's month
            ' rows, and TotAmount1 to TotAmount10 are its column totals. The GrandAmount values
            ' are not reset here and run across all districts.
            rw1 = 5
            tcnt = 0
            TotAmount1 = 0
            TotAmount2 = 0
            TotAmount3 = 0
            TotAmount4 = 0
            TotAmount5 = 0
            TotAmount6 = 0
            TotAmount7 = 0
            TotAmount8 = 0
            TotAmount9 = 0
            TotAmount10 = 0

            Rs1 = Nothing
            Rs1 = New ADODB.Recordset
            ' The district row is looked up again by its number.
            Rs1 = AsmOpenStaticRecordset(mcn, "Select * From District Where Districtno = ?", New List(Of Object) From {Val(Rs.Fields("districtno").Value & "")})

            ' jj1 becomes the district number used in every query below. An empty field gives 0,
            ' which matches no party district in those queries.
            If Rs1.Fields("Districtno").Value.ToString <> "" Then
                jj1 = CInt(Rs1.Fields("Districtno").Value)
            Else
                jj1 = 0
            End If

            If IsNothing(Rs1) = False Then
                If Rs1.State = 1 Then Rs1.Close()
                Rs1 = Nothing
            End If

            kk = 0

            ' Each label in P_GMonth gives at most one grid row for this district, so rows follow
            ' the array's order, not calendar order.
            For kk = LBound(P_GMonth) To UBound(P_GMonth)

                ' The label is taken apart by position: the last two characters give the year and
                ' the first three the month. For example, "Mar 24" gives kk1 = 3 and ym1 = "24".
                ' The month abbreviation is compared in upper case, so "mar" and "MAR" work as
                ' well.
                ym1 = VB.Right(P_GMonth(kk), 2)
                cmon1 = VB.Left(P_GMonth(kk), 3)
                If UCase(cmon1) = "JAN" Then kk1 = 1
                If UCase(cmon1) = "FEB" Then kk1 = 2
                If UCase(cmon1) = "MAR" Then kk1 = 3
                If UCase(cmon1) = "APR" Then kk1 = 4
                If UCase(cmon1) = "MAY" Then kk1 = 5
                If UCase(cmon1) = "JUN" Then kk1 = 6
                If UCase(cmon1) = "JUL" Then kk1 = 7
                If UCase(cmon1) = "AUG" Then kk1 = 8
                If UCase(cmon1) = "SEP" Then kk1 = 9
                If UCase(cmon1) = "OCT" Then kk1 = 10
                If UCase(cmon1) = "NOV" Then kk1 = 11
                If UCase(cmon1) = "DEC" Then kk1 = 12

                ' A two-digit year is always read as 2000 plus that value. For "Mar 24" this is
                ' 2024, so mDate1 is the first day of March in that year.
                ym1 = 2000 + Val(ym1)
                mDate1 = VB.DateSerial(ym1, kk1, 1)

                ' Adding one month and then subtracting one day gives the last day of the month
                ' without needing a month-length table. For March, mDate2 is the 1st of April and
                ' mDate3 is the 31st of March.
                mDate2 = DateAdd("M", 1, mDate1)
                mDate3 = DateAdd("d", -1, mDate2)

                ' temonth2 is the previous month in the same "MMM yy" form, so "Mar 24" gives "Feb
                ' 24". Its inventory is used as the opening stock in the secondary-sale figure.
                temonth1 = DateAdd("M", -1, mDate1)
                temonth2 = Format(temonth1, "MMM yy")
                ' pDate is the month's last day in month/day/yyyy form, for example "03/31/2024".
                ' The invariant culture keeps this order no matter the machine's locale, because
                ' the #...# literals in the running-total queries read dates in that order.
                pDate = mDate3.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                ' Single quotes are doubled because sMonth is placed inside quoted literals in the
                ' SQL below.
                sMonth = Replace(P_GMonth(kk) & "", "'", "''")

                ' Each of these queries lists the names of parties in district jj1 that have a
                ' record of one kind in the month; the target query lists the district itself.
                ' They are only used to decide whether the month has any activity.
                SaleQry = "Select Distinct Party.Pname As Party From Sale,Party Where Sale.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(jj1) & ") And Format(Sale.Invdate,'MMM yy') = '" & sMonth & "'"
                TransQry = "Select Distinct Party.Pname As Party From Transferout,Party Where Transferout.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(jj1) & ") And Format(Transferout.Invdate,'MMM yy') = '" & sMonth & "'"
                CreditQry = "Select Distinct Party.Pname As Party From Credit,Party Where Credit.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(jj1) & ") And Format(Credit.Creditdate,'MMM yy') = '" & sMonth & "'"
                InvQry = "Select Distinct Party.Pname As Party From Inventory,Party Where Inventory.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(jj1) & ") And Format(Inventory.dateofinventory,'MMM yy') = '" & sMonth & "'"
                MoneyQry = "Select Distinct Party.Pname As Party From Moneydetail,Party Where Moneydetail.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(jj1) & ") And Format(Moneydetail.Mdate,'MMM yy') = '" & sMonth & "'"
                TargetQry = "Select Distinct District.Districtname As Party From Target,District Where Target.Districtno = District.Districtno And District.Districtno = (" & Val(jj1) & ") And Format(Target.targetmonth,'MMM yy') = '" & sMonth & "'"
                ' The inventory part of the union looks at the previous month (temonth2). Opening
                ' stock alone is therefore enough to make a month's row appear.
                InvQry = "Select Distinct Party.Pname As Party From Inventory,Party Where Inventory.Pcode = Party.Pcode And Party.Partydistrict = (" & Val(jj1) & ") And Format(Inventory.dateofinventory,'MMM yy') = '" & temonth2 & "'"

                ' The union follows P_RTYPE: sales only, transfers only, or both, plus credits,
                ' inventory, collections and targets in each case. UNION removes duplicate names,
                ' but only whether the count is above zero matters here.
                If P_RTYPE = 1 Then
                    UnionQry = SaleQry & " Union " & CreditQry & " Union " & InvQry & " Union " & MoneyQry & " Union " & TargetQry & " Order By Party"
                ElseIf P_RTYPE = 2 Then
                    UnionQry = TransQry & " Union " & CreditQry & " Union " & InvQry & " Union " & MoneyQry & " Union " & TargetQry & " Order By Party"
                ElseIf P_RTYPE = 3 Then
                    UnionQry = SaleQry & " Union " & TransQry & " Union " & CreditQry & " Union " & InvQry & " Union " & MoneyQry & " Union " & TargetQry & " Order By Party"
                End If

                Rs4 = Nothing
                Rs4 = New ADODB.Recordset
                ' RecordCount is valid because of the static cursor. A month with zero rows gets
                ' no grid row and adds nothing to the totals.
                Rs4.Open(UnionQry, mcn, ADODB.CursorTypeEnum.adOpenStatic)
                rr4 = Rs4.RecordCount

                If rr4 > 0 Then
                    ' The district-name row, coloured yellow in column 0, is written only for the
                    ' first month that has activity, so a district with no activity at all leaves
                    ' no trace in the grid. j counts the districts that got such a row.
                    If rw1 > 0 Then
                        rw = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rw + 1
                        myform.MSHFlexGrid1.set_TextMatrix(rw, 0, Rs.Fields("districtname").Value)
                        myform.MSHFlexGrid1.Row = rw
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        rw1 = 0
                        j = j + 1
                    End If

                    ' Credit lines whose Status is "P" are left out of both the monthly and the
                    ' running credit sums. The amounts are cleared so that a value from the
                    ' previous month cannot carry into this row.
                    pstatus = "P"
                    Amount1 = 0
                    Amount2 = 0
                    Amount3 = 0
                    tmpAmount2 = 0
                    tmpAmount3 = 0
                    tmpAmount5 = 0
                    tmpAmount6 = 0
                    tmpAmount8 = 0
                    AccuAmount1 = 0
                    AccuAmount2 = 0
                    AccuAmount3 = 0
                    AccuAmount7 = 0
                    AccuAmount8 = 0
                    rw = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rw + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rw, 0, UCase(P_GMonth(kk)))

                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' This is the target for the month: quantity times rate, summed over all
                    ' target lines of district jj1 whose TargetMonth formats to the month label.
                    Rs1.Open("Select Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno And Target.Districtno = (" & Val(jj1) & ") And Format(Target.TargetMonth,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                        ' Format rounds to two decimals and the string is converted back to
                        ' Double. When no row matches, Sum returns Null, which is handled as 0.
                        ' Every aggregate below follows this same pattern.
                        Amount1 = Format(Rs1.Fields("Amount").Value, "########0.00")
                    Else
                        Amount1 = "0.00"
                    End If

                    If IsNothing(Rs1) = False Then
                        If Rs1.State = 1 Then Rs1.Close()
                        Rs1 = Nothing
                    End If

                    ' The primary figure is quantity times rate minus discount per detail line,
                    ' summed over invoices to parties of the district in the month. It is taken
                    ' from Sale, Transferout or both, as P_RTYPE chooses.
                    If P_RTYPE = 1 Then
                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Format(Sale.Invdate,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            Amount2 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            Amount2 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If

                    ElseIf P_RTYPE = 2 Then
                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Format(Transferout.Invdate,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            Amount2 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            Amount2 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If

                    ElseIf P_RTYPE = 3 Then
                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Format(Sale.Invdate,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            tmpAmount2 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            tmpAmount2 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If

                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Format(Transferout.Invdate,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            tmpAmount3 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            tmpAmount3 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If
                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        ' With P_RTYPE = 3 the primary figure is sales plus transfers. For
                        ' example, 800 of sales and 200 of transfers give 1000.
                        Amount2 = Val(tmpAmount2) + Val(tmpAmount3)

                    End If
                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' Credits are each line's amount minus discount for the month, with status "P"
                    ' excluded. They are shown in the S RET column and subtracted to get net
                    ' achievement.
                    Rs1.Open("Select Sum(Creditdetail.Amount - Creditdetail.Discount) As Amount From Credit,Creditdetail,Party Where Credit.Creditno = Creditdetail.Creditno And Credit.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Creditdetail.Status <> '" & pstatus & "' And Format(Credit.Creditdate,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                        Amount3 = Format(Rs1.Fields("Amount").Value, "########0.00")
                    Else
                        Amount3 = "0.00"
                    End If
                    If IsNothing(Rs1) = False Then
                        If Rs1.State = 1 Then Rs1.Close()
                        Rs1 = Nothing
                    End If

                    ' Net achievement is primary minus credits. For example, 1000 - 150 = 850.
                    tmpAmount1 = Val(Amount2) - Val(Amount3)

                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' This is the opening stock: quantity times rate from inventory records dated
                    ' in the previous month for parties of the district.
                    Rs1.Open("Select Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN(inventory INNER JOIN Party On inventory.Pcode = Party.Pcode) On inventory.inventoryno = inventorydetail.inventoryno Where Party.Partydistrict = (" & Val(jj1) & ") And Format(inventory.dateofinventory,'MMM yy') = '" & temonth2 & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                        tmpAmount5 = Format(Rs1.Fields("Amount").Value, "########0.00")
                    Else
                        tmpAmount5 = "0.00"
                    End If
                    If IsNothing(Rs1) = False Then
                        If Rs1.State = 1 Then Rs1.Close()
                        Rs1 = Nothing
                    End If

                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' This is the closing stock: the same sum for inventory dated in the report
                    ' month. It goes to column 4 and also feeds the secondary-sale figure.
                    Rs1.Open("Select Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From inventorydetail INNER JOIN(inventory INNER JOIN Party On inventory.Pcode = Party.Pcode) On inventory.inventoryno = inventorydetail.inventoryno Where Party.Partydistrict = (" & Val(jj1) & ") And Format(inventory.dateofinventory,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                        tmpAmount6 = Format(Rs1.Fields("Amount").Value, "########0.00")
                    Else
                        tmpAmount6 = "0.00"
                    End If
                    If IsNothing(Rs1) = False Then
                        If Rs1.State = 1 Then Rs1.Close()
                        Rs1 = Nothing
                    End If

                    ' Secondary sale is opening stock plus net achievement minus closing stock.
                    ' For example, 500 + 850 - 300 = 1050. If either inventory is missing, it
                    ' counts as 0.
                    tmpAmount7 = Val(tmpAmount5) + Val(tmpAmount1) - Val(tmpAmount6)

                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' Collection is the sum of Cramount on money entries in the month for parties
                    ' of the district.
                    Rs1.Open("Select Sum(Moneydetail.Cramount) As Amount From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Party.Partydistrict = (" & Val(jj1) & ") And Format(Moneydetail.Mdate,'MMM yy') = '" & sMonth & "'", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                        tmpAmount8 = Format(Rs1.Fields("Amount").Value, "########0.00")
                    Else
                        tmpAmount8 = "0.00"
                    End If
                    If IsNothing(Rs1) = False Then
                        If Rs1.State = 1 Then Rs1.Close()
                        Rs1 = Nothing
                    End If

                    ' Surplus or deficit for the month is net achievement minus target. For
                    ' example, 850 - 1000 = -150, which shows as a deficit.
                    tmpAmount10 = Val(tmpAmount1) - Val(Amount1)
                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' The running target has no lower date bound. It sums every target of the
                    ' district up to the month's last day, not only those inside the report range.
                    Rs1.Open("Select Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno And Target.Districtno = (" & Val(jj1) & ") And Target.TargetMonth <= #" & pDate & "#", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                        AccuAmount1 = Format(Rs1.Fields("Amount").Value, "########0.00")
                    Else
                        AccuAmount1 = "0.00"
                    End If
                    If IsNothing(Rs1) = False Then
                        If Rs1.State = 1 Then Rs1.Close()
                        Rs1 = Nothing
                    End If

                    ' The running primary figure uses the same table choice as P_RTYPE and the
                    ' same end-of-month cut-off with no start date. With P_RTYPE = 3, the sales
                    ' and transfer sums are added together.
                    If P_RTYPE = 1 Then
                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Sale.Invdate <= #" & pDate & "#", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            AccuAmount2 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            AccuAmount2 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If
                    ElseIf P_RTYPE = 2 Then
                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Transferout.Invdate <= #" & pDate & "#", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            AccuAmount2 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            AccuAmount2 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If
                    ElseIf P_RTYPE = 3 Then
                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Saledetail.quantity * Saledetail.rate - Saledetail.Discount) As Amount From Sale,Saledetail,Party Where Sale.Invno = Saledetail.Invno And Sale.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Sale.Invdate <= #" & pDate & "#", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            AccuAmount7 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            AccuAmount7 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If

                        Rs1 = Nothing
                        Rs1 = New ADODB.Recordset
                        Rs1.Open("Select Sum(Transferoutdetail.quantity * Transferoutdetail.rate - Transferoutdetail.Discount) As Amount From Transferout,Transferoutdetail,Party Where Transferout.Invno = Transferoutdetail.Invno And Transferout.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Transferout.Invdate <= #" & pDate & "#", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                            AccuAmount8 = Format(Rs1.Fields("Amount").Value, "########0.00")
                        Else
                            AccuAmount8 = "0.00"
                        End If
                        If IsNothing(Rs1) = False Then
                            If Rs1.State = 1 Then Rs1.Close()
                            Rs1 = Nothing
                        End If

                        AccuAmount2 = Val(AccuAmount7) + Val(AccuAmount8)
                    End If
                    Rs1 = Nothing
                    Rs1 = New ADODB.Recordset
                    ' Running credits use the same status rule as the monthly credits and the same
                    ' cut-off at pDate.
                    Rs1.Open("Select Sum(Creditdetail.Amount - Creditdetail.Discount) As Amount From Credit,Creditdetail,Party Where Credit.Creditno = Creditdetail.Creditno And Credit.Pcode = Party.Pcode And  Party.Partydistrict = (" & Val(jj1) & ") And Creditdetail.Status <> '" & pstatus & "' And Credit.Creditdate <= #" & pDate & "#", mcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(Rs1.Fields("amount").Value) = True Then
                        AccuAmount3 = Format(Rs1.Fields("Amount").Value, "########0.00")
                    Else
                        AccuAmount3 = "0.00"
                    End If
                    If IsNothing(Rs1) = False Then
                        If Rs1.State = 1 Then Rs1.Close()
                        Rs1 = Nothing
                    End If

                    ' Running net achievement is running primary minus running credits, and
                    ' running surplus or deficit subtracts the running target from that. For
                    ' example, 12000 - 900 = 11100, and 11100 - 10000 = 1100.
                    tmpAmount9 = Val(AccuAmount2) - Val(AccuAmount3)
                    tmpAmount11 = Val(tmpAmount9) - Val(AccuAmount1)

                    ' Each amount is written as two-decimal text and then read back with Val into
                    ' the district and grand totals. Totals are therefore built from the rounded
                    ' figures shown on screen, so a total row always equals the sum of the visible
                    ' rows above it.
                    myform.MSHFlexGrid1.set_TextMatrix(rw, 1, Format(Val(Amount1), "########0.00"))
                    TotAmount1 = Val(TotAmount1) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 1))
                    GrandAmount1 = Val(GrandAmount1) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 1))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 2, Format(Val(Amount2), "########0.00"))
                    TotAmount2 = Val(TotAmount2) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 2))
                    GrandAmount2 = Val(GrandAmount2) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 2))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 3, Format(Val(tmpAmount1), "########0.00"))
                    TotAmount3 = Val(TotAmount3) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 3))
                    GrandAmount3 = Val(GrandAmount3) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 3))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 4, Format(Val(tmpAmount6), "########0.00"))
                    TotAmount4 = Val(TotAmount4) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 4))
                    GrandAmount4 = Val(GrandAmount4) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 4))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 5, Format(Val(tmpAmount7), "########0.00"))
                    TotAmount5 = Val(TotAmount5) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 5))
                    GrandAmount5 = Val(GrandAmount5) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 5))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 6, Format(Val(Amount3), "########0.00"))
                    TotAmount6 = Val(TotAmount6) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 6))
                    GrandAmount6 = Val(GrandAmount6) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 6))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 7, Format(Val(tmpAmount8), "########0.00"))
                    TotAmount7 = Val(TotAmount7) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 7))
                    GrandAmount7 = Val(GrandAmount7) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 7))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 8, Format(Val(tmpAmount10), "########0.00"))
                    TotAmount8 = Val(TotAmount8) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 8))
                    GrandAmount8 = Val(GrandAmount8) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 8))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 9, Format(Val(tmpAmount9), "########0.00"))
                    TotAmount9 = Val(TotAmount9) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 9))
                    GrandAmount9 = Val(GrandAmount9) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 9))

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 10, Format(Val(tmpAmount11), "########0.00"))
                    TotAmount10 = Val(TotAmount10) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 10))
                    GrandAmount10 = Val(GrandAmount10) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, 10))

                    ' tcnt decides after the month loop whether this district gets a TOTAL row and
                    ' a blank separator row.
                    tcnt = tcnt + 1
                End If
                ' The union recordset is closed for every month, whether or not a row was written,
                ' before the next month's query replaces it.
                If IsNothing(Rs4) = False Then
                    If Rs4.State = 1 Then Rs4.Close()
                    Rs4 = Nothing
                End If
            Next
            ' The TOTAL row is added only when the district has two or more month rows; a single
            ' row would just repeat its own values. CellFontBold applies to the current cell, so
            ' Row and Col select each of the eleven cells before it is made bold.
            If Val(tcnt) > 1 Then
                rw = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rw + 1
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 0, "TOTAL : ")
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 1, Format(Val(TotAmount1), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 2, Format(Val(TotAmount2), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 3, Format(Val(TotAmount3), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 4, Format(Val(TotAmount4), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 5, Format(Val(TotAmount5), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 6, Format(Val(TotAmount6), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 7, Format(Val(TotAmount7), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 8, Format(Val(TotAmount8), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 9, Format(Val(TotAmount9), "########0.00"))
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.set_TextMatrix(rw, 10, Format(Val(TotAmount10), "########0.00"))
            End If
            ' A blank row separates each district that produced rows from the next one.
            If Val(tcnt) > 0 Then
                rw = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rw + 1
            End If

            Rs.MoveNext()
        Loop

        If IsNothing(Rs) = False Then
            If Rs.State = 1 Then Rs.Close()
            Rs = Nothing
        End If

        ' The yellow GRAND TOTAL row appears only when more than one district produced rows,
        ' because with one district it would repeat that district's figures. Each cell is selected
        ' through Row and Col before its back colour is set.
        If Val(j) > 1 Then

            rw = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rw + 1
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 0, "GRAND TOTAL : ")
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 1, Format(Val(GrandAmount1), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 2, Format(Val(GrandAmount2), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 3, Format(Val(GrandAmount3), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 4, Format(Val(GrandAmount4), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 5, Format(Val(GrandAmount5), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 6, Format(Val(GrandAmount6), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 7, Format(Val(GrandAmount7), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 8, Format(Val(GrandAmount8), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 9, Format(Val(GrandAmount9), "########0.00"))
            myform.MSHFlexGrid1.Row = rw
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rw, 10, Format(Val(GrandAmount10), "########0.00"))
        End If

        ' A trailing blank row is always added, so the grid has at least one row below row 0.
        rw = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = rw + 1

        ' Row 0 is fixed as the header row. The grid needs more rows than fixed rows, which is why
        ' the other branch adds a row first.
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If

        ' The user log gets the window caption and at most the first 200 characters of the title.
        ' pmsCloseProcess then closes the dialog opened on the first district. If the district
        ' list was empty, lCnt is still 0 at this point.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        SK_ModGlobal.pmsCloseProcess(lCnt)
        mcn.Close()
        Rs = Nothing
        Rs1 = Nothing
        Rs4 = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Turns the district parameter into a comma-joined list of whole numbers that can be placed
    ''' directly in an SQL IN clause. Parts that do not parse as a Long are dropped. For example,
    ''' "3, 7,x,12" becomes "3,7,12".
    ''' </summary>
    Private Shared Function SK_DistrictNoList(ByVal p_List As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim n As Long
        ' A null parameter becomes an empty string, which splits into one empty part. Spaces
        ' around each part are trimmed before parsing.
        For Each s As String In Convert.ToString(p_List).Split(","c)
            If Long.TryParse(s.Trim(), n) Then parts.Add(n.ToString())
        Next
        ' When no part is valid, "NULL" is returned so the IN clause still parses and matches no
        ' district, instead of leaving an empty "IN()".
        If parts.Count = 0 Then Return "NULL"
        Return String.Join(",", parts.ToArray())
    End Function

End Class

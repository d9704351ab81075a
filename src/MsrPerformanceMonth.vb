' Builds a per-product performance grid for one MSR over the cdt1 to cdt2 range and shows it on
' the passed form. For each product row it sums the MSR's target quantity and amount. It then
' walks every matching sale and credit line, looks up the party on the invoice or credit note and
' that party's msrper share for the MSR, and credits the MSR with msrper percent of the quantity,
' valued at the product's msrrate. Net columns subtract credits from sales, and a second block
' repeats targets, sales and credits pass by pass between mdt1 and mdt2. Totals built up across
' all products fill a yellow row below the last product, after which the form is shown, the
' progress dialog closed and a user log written. Every query shares the one ADODB connection
' opened at the start and closed at the end.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports ADODB
Partial Public Class PmsMGTReportNet4

    Public Sub MsrPerformanceMonth(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
    ByVal msrn As Object, ByVal loginoperator As String)
        ' On Error Resume Next covers the whole method: a failing statement, such as reading a
        ' field of a recordset with no rows, is skipped and the next one runs, so a missing row
        ' leaves the running values unchanged instead of stopping the report.
        On Error Resume Next
        Dim pmserror As New clsPmsErrorLog
        Dim pmsconstr As New ADODB.Connection
        ' pmsrs holds the product list and stays on the current product for the whole outer loop,
        ' because its msrrate field values every sale and credit share computed inside it.
        Dim pmsrs As New ADODB.Recordset
        Dim pmsrs1 As New ADODB.Recordset
        Dim pmsrs2 As New ADODB.Recordset
        Dim pmsrs4 As New ADODB.Recordset
        Dim pmsrs5 As New ADODB.Recordset
        Dim pmsrs6 As New ADODB.Recordset
        Dim pmsrs7 As New ADODB.Recordset
        Dim pmsrs8 As New ADODB.Recordset
        Dim pmsrs9 As New ADODB.Recordset
        Dim pmsrs10 As New ADODB.Recordset

        Dim pno As Long
        Dim tqty As Double
        Dim tqtyamt As Double
        ' labelcol is used from index 1 to 22; slot 0 stays empty and slot n becomes the header of
        ' grid column n - 1.
        Dim labelcol(22) As String
        Dim ntqty_r As Double
        Dim ntqty As Double
        Dim nqty_r As Double
        Dim nqty_amt_r As Double
        Dim compqty As String
        Dim compqty_amt As Double
        Dim nqty_r1 As Double
        Dim nqty_amt_r1 As Double
        Dim nsqty As Double
        Dim nsqty_amt As Double
        Dim ncqty As Double
        Dim ncqty_amt As Double
        Dim nnqty As String
        Dim nnqty_amt As Double
        Dim pnqty_r1 As String
        Dim pnqty_amt_r1 As Double
        Dim dt1 As Date
        Dim dt2 As Date
        Dim cnt As Integer
        Dim mdt1 As String
        Dim mdt2 As String
        Dim pstqty_r As Double
        Dim pstqty_amt_r As Double
        Dim tot_pstqty_r1 As Double
        Dim tot_pstqty_amt_r1 As Double
        Dim cqty_r As Double
        Dim cqty_amt_r As Double
        ' pnqty_r_tot, compqty, pnqty_r1 and nnqty are Strings but are combined with + against
        ' numbers; with Option Strict Off a String and a numeric operand are added as Doubles, so
        ' they act as numeric totals held as text.
        Dim pnqty_r_tot As String = 0
        Dim pnqty_amt_r_tot As Double = 0
        Dim p_dt11 As String
        Dim p_dt22 As String
        Dim tot_pnqty_r As Double = 0
        Dim tot_pnqty_amt_r As Double = 0
        Dim tot_ptqty_r As Double = 0
        Dim tot_ptqty_amt_r As Double = 0
        Dim pcode As String
        Dim prg As String
        Dim prg_id As String

        pmsconstr.Open(constring)
        pmsrs8 = Nothing
        pmsrs8 = New ADODB.Recordset
        ' The static cursor makes RecordCount available. The product table is opened here only to
        ' leave early, closing the connection, when it has no rows.
        pmsrs8.Open("select * from product", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)
        If pmsrs8.RecordCount > 0 Then
            pmsrs8.MoveFirst()
        Else
            If pmsrs8.State = 1 Then pmsrs8.Close()
            pmsconstr.Close()
            Exit Sub
        End If
        If IsNothing(pmsrs8) = False Then
            If pmsrs8.State = 1 Then pmsrs8.Close()
            pmsrs8 = Nothing
        End If

        ' Grand totals for the totals row; they build up across all products and are not reset
        ' inside the product loop.
        ntqty_r = 0
        ntqty = 0
        nsqty = 0
        nsqty_amt = 0
        ncqty = 0
        ncqty_amt = 0
        compqty = 0
        compqty_amt = 0
        tot_pstqty_r1 = 0
        tot_pstqty_amt_r1 = 0

        labelcol(1) = "NO"
        labelcol(2) = "PRODUCT NAME"
        labelcol(3) = "PACKING"
        labelcol(4) = "MSR RATE"
        labelcol(5) = "TARGET QTY"
        labelcol(6) = "TARGET AMT"

        labelcol(7) = "SALE QTY"
        labelcol(8) = "SALE AMT"
        labelcol(9) = "CREDIT QTY"
        labelcol(10) = "CREDIT AMT"
        labelcol(11) = "NET QTY"
        labelcol(12) = "NET AMT"

        labelcol(13) = "P T QTY"
        labelcol(14) = "P T AMT"

        labelcol(15) = "P SALE QTY"
        labelcol(16) = "P SALE AMT"
        labelcol(17) = "P CREDIT QTY"
        labelcol(18) = "P CREDIT AMT"
        labelcol(19) = "P NET QTY"
        labelcol(20) = "P NET AMT"

        labelcol(21) = "F NET QTY"
        labelcol(22) = "F NET AMT"


        ' Row 0 is the header. Each product later adds one row, so after each product Rows equals
        ' cnt + 2 and the next row to fill always exists.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(22)
        ' Header text for grid column cnt - 1 comes from labelcol(cnt), giving 22 columns numbered
        ' 0 to 21.
        For cnt = 1 To 22
            myform.MSHFlexGrid1.set_TextMatrix(0, cnt - 1, labelcol(cnt))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)

        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)

        myform.MSHFlexGrid1.set_ColWidth(9, 1200)
        myform.MSHFlexGrid1.set_ColWidth(10, 1200)
        myform.MSHFlexGrid1.set_ColWidth(11, 1200)
        myform.MSHFlexGrid1.set_ColWidth(12, 1200)
        myform.MSHFlexGrid1.set_ColWidth(13, 1200)

        myform.MSHFlexGrid1.set_ColWidth(14, 1500)
        myform.MSHFlexGrid1.set_ColWidth(15, 1500)
        myform.MSHFlexGrid1.set_ColWidth(16, 1800)
        myform.MSHFlexGrid1.set_ColWidth(17, 1800)
        myform.MSHFlexGrid1.set_ColWidth(18, 1500)
        myform.MSHFlexGrid1.set_ColWidth(19, 1500)
        myform.MSHFlexGrid1.set_ColWidth(20, 1500)
        myform.MSHFlexGrid1.set_ColWidth(21, 1500)

        ' Alignment 1 (left, vertically centred) is used for number, name and packing; 7 (right,
        ' vertically centred) for every column from MSR RATE on, in both the fixed header cells
        ' and the body.
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(13, 7)
        myform.MSHFlexGrid1.set_ColAlignment(13, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(14, 7)
        myform.MSHFlexGrid1.set_ColAlignment(14, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(15, 7)
        myform.MSHFlexGrid1.set_ColAlignment(15, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(16, 7)
        myform.MSHFlexGrid1.set_ColAlignment(16, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(17, 7)
        myform.MSHFlexGrid1.set_ColAlignment(17, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(18, 7)
        myform.MSHFlexGrid1.set_ColAlignment(18, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(19, 7)
        myform.MSHFlexGrid1.set_ColAlignment(19, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(20, 7)
        myform.MSHFlexGrid1.set_ColAlignment(20, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(21, 7)
        myform.MSHFlexGrid1.set_ColAlignment(21, 7)

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Product Wise Overall Performance Of MSR"
        myform.Label3.Text = "Product Wise Overall Performance  From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' cnt is the grid row being filled; products start at row 1 under the header.
        cnt = 1

        pmsrs = Nothing
        pmsrs = New ADODB.Recordset

        ' Products are listed in pno1 order, and each one gets exactly one grid row even with no
        ' targets, sales or credits.
        pmsrs.Open("select product.*from product order by pno1", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

        If pmsrs.RecordCount > 0 Then pmsrs.MoveFirst()

        Do While pmsrs.EOF = False
            ' On the first product row a progress dialog is opened and its id kept in prg_id. On
            ' later rows, a True result from pmsProcessStatus closes the product list and the
            ' connection and leaves without showing the form.
            If prg = 0 Then
                If pmsrs.AbsolutePosition = 1 Then
                    prg_id = pmsSetProcess("Please Wait !!! Preparing Report.....", "Product Wise Overall Performance of RSM From :" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy"))
                Else
                    If pmsProcessStatus(prg_id) = True Then
                        If pmsrs.State = 1 Then pmsrs.Close()
                        pmsconstr.Close()
                        Exit Sub
                    End If
                End If
            End If

            myform.MSHFlexGrid1.set_TextMatrix(cnt, 0, pmsrs.Fields("pno1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, pmsrs.Fields("pname").Value)
            ' Packing is shown as pack1 + pack2, so 10 and 2 give "10 + 2"; Str puts a leading
            ' space before positive numbers, which the trims remove.
            myform.MSHFlexGrid1.set_TextMatrix(cnt, 2, LTrim(RTrim(Str(pmsrs.Fields("pack1").Value))) + " + " + LTrim(RTrim(Str(pmsrs.Fields("pack2").Value))))
            If IsDBNull(pmsrs.Fields("msrrate").Value) = False Then
                ' The MSR rate cell stays blank when msrrate is null.
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 3, DecimalUpto24Num(pmsrs.Fields("msrrate").Value))
            End If
            ' pno keys every target, sale and credit query for this row.
            pno = pmsrs.Fields("pno1").Value

            pmsrs1 = Nothing
            pmsrs1 = New ADODB.Recordset

            ' The date literals are cdt1 and cdt2 formatted as #MM-dd-yyyy#.
            ' Grouping by pno returns one row for this product, or none when it has no target.
            pmsrs1.Open("select sum(quantity) as tqty,sum(amount) as tqtyamt from targetdetail where targetno in (select target.targetno from target where (targetmonth between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "# and msrno =" & LTrim(RTrim(Str(msrn))) & ")) and pno=" & LTrim(RTrim(Str(pno))) & " group by pno", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

            tqty = 0
            tqtyamt = 0
            tqty = pmsrs1.Fields("tqty").Value
            ' ntqty collects the target amount and ntqty_r the target quantity; they fill columns
            ' 5 and 4 of the totals row.
            ntqty = ntqty + pmsrs1.Fields("tqtyamt").Value
            ntqty_r = ntqty_r + tqty

            ' A zero or missing target shows as 0 and 0.00 instead of a blank cell.
            If tqty > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, pmsrs1.Fields("tqty").Value)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(pmsrs1.Fields("tqtyamt").Value, "########0.00"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, 0)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, "0.00")
            End If

            If IsNothing(pmsrs1) = False Then
                If pmsrs1.State = 1 Then pmsrs1.Close()
                pmsrs1 = Nothing
            End If


            ' Per-product sales share, reset for each product before the sale lines are summed.
            nqty_r = 0
            nqty_amt_r = 0


            pmsrs4 = Nothing
            pmsrs4 = New ADODB.Recordset

            ' Sale lines are selected by invoice date in the range, by party codes shared to this
            ' MSR in a partyshare dated in the range, and by pno1.
            pmsrs4.Open("select saledetail.* from saledetail where invno in (select sale.invno from sale where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) order by [partycode]) and pno1=" & LTrim(RTrim(Str(pno))) & " order by [invdate])", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

            If pmsrs4.RecordCount > 0 Then pmsrs4.MoveFirst()

            Do While pmsrs4.EOF = False
                If IsNothing(pmsrs9) = False AndAlso pmsrs9.State = 1 Then pmsrs9.Close()
                pmsrs9 = Nothing
                pmsrs9 = New ADODB.Recordset

                ' Reads the invoice header to get its party code; the previous pmsrs9 is closed
                ' first so only one header recordset is open at a time.
                pmsrs9.Open("select * from sale where invno=" & pmsrs4.Fields("invno").Value, pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                pcode = pmsrs9.Fields("pcode").Value

                If IsNothing(pmsrs2) = False AndAlso pmsrs2.State = 1 Then pmsrs2.Close()
                pmsrs2 = Nothing
                pmsrs2 = New ADODB.Recordset

                ' Finds this party's share row for the MSR in a partyshare dated in the range.
                ' Only the current first row is read, so when several rows match, only the first
                ' one's msrper is used.
                pmsrs2.Open("select partysharedetail.* from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and partycode = " & LTrim(RTrim(Str(pcode))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#)", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                ' The MSR is credited with msrper percent of the line: msrper 40 on 25 units at
                ' msrrate 12.5 adds 10 to the quantity and 125 to the amount. If no share row
                ' matches, reading msrper fails and the line adds nothing.
                nqty_r = nqty_r + (pmsrs2.Fields("msrper").Value / 100) * pmsrs4.Fields("quantity").Value
                nqty_amt_r = nqty_amt_r + (pmsrs2.Fields("msrper").Value / 100) * (pmsrs4.Fields("quantity").Value * pmsrs.Fields("msrrate").Value)
                pmsrs4.MoveNext()
            Loop

            ' The product's sales share is added to the grand sale totals before it is shown.
            nsqty = nsqty + nqty_r
            nsqty_amt = nsqty_amt + nqty_amt_r

            If nqty_r > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 6, nqty_r)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 7, Format(nqty_amt_r, "########0.00"))

            Else
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 6, 0)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 7, "0.00")

            End If


            ' Per-product credit share, filled by the credit loop below the same way sales were.
            cqty_r = 0
            cqty_amt_r = 0

            If IsNothing(pmsrs4) = False AndAlso pmsrs4.State = 1 Then pmsrs4.Close()
            pmsrs4 = Nothing
            pmsrs4 = New ADODB.Recordset

            ' Same selection as the sale query, but over credit notes by creditdate; pmsrs4 is
            ' reused after being closed.
            pmsrs4.Open("select creditdetail.* from creditdetail where creditno in (select credit.creditno from credit where (creditdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) order by [partycode]) and pno1=" & LTrim(RTrim(Str(pno))) & " order by [creditdate])", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

            If pmsrs4.RecordCount > 0 Then pmsrs4.MoveFirst()

            Do While pmsrs4.EOF = False
                If IsNothing(pmsrs5) = False AndAlso pmsrs5.State = 1 Then pmsrs5.Close()
                pmsrs5 = Nothing
                pmsrs5 = New ADODB.Recordset

                pmsrs5.Open("select * from credit where creditno=" & pmsrs4.Fields("creditno").Value, pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                pcode = pmsrs5.Fields("pcode").Value

                If IsNothing(pmsrs2) = False AndAlso pmsrs2.State = 1 Then pmsrs2.Close()
                pmsrs2 = Nothing
                pmsrs2 = New ADODB.Recordset

                pmsrs2.Open("select partysharedetail.* from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and partycode = " & LTrim(RTrim(Str(pcode))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#)", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)


                ' The same share rule as sales applies: msrper 40 on 5 credited units takes 2
                ' units, valued at msrrate, off the MSR.
                cqty_r = cqty_r + (pmsrs2.Fields("msrper").Value / 100) * pmsrs4.Fields("quantity").Value

                cqty_amt_r = cqty_amt_r + (pmsrs2.Fields("msrper").Value / 100) * (pmsrs4.Fields("quantity").Value * pmsrs.Fields("msrrate").Value)

                pmsrs4.MoveNext()

            Loop

            If IsNothing(pmsrs4) = False Then
                If pmsrs4.State = 1 Then pmsrs4.Close()
                pmsrs4 = Nothing
            End If

            ' The credit share is added to the grand credit totals.
            ncqty = ncqty + cqty_r
            ncqty_amt = ncqty_amt + cqty_amt_r

            If cqty_r > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 8, cqty_r)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 9, Format(cqty_amt_r, "########0.00"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 8, 0)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 9, "0.00")

            End If


            nqty_r1 = 0
            nqty_amt_r1 = 0
            ' Net is sales share minus credit share, e.g. 10 sold and 4 credited give 6.
            nqty_r1 = nqty_r - cqty_r
            nqty_amt_r1 = nqty_amt_r - cqty_amt_r

            ' A negative net shows as 0, but compqty below still adds the negative value, so the
            ' totals row can differ from the sum of the visible net cells.
            If nqty_r1 > 0 Then

                myform.MSHFlexGrid1.set_TextMatrix(cnt, 10, nqty_r1)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 11, Format(nqty_amt_r1, "########0.00"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 10, 0)
                myform.MSHFlexGrid1.set_TextMatrix(cnt, 11, "0.00")

            End If

            compqty = compqty + nqty_r1
            compqty_amt = compqty_amt + nqty_amt_r1

            ' monthly table

            pnqty_r1 = "0"
            pnqty_amt_r1 = 0
            nnqty = "0"
            nnqty_amt = 0
            ' Per-product period totals: targets, sales and credits, filled only by the
            ' pass-by-pass loop below.
            pstqty_r = 0
            pstqty_amt_r = 0


            ' The period block, and with it columns 12 to 21, runs only when mdt1 compares less
            ' than mdt2 as text; otherwise those cells stay blank for the product.
            If mdt1 < mdt2 Then


                Dim sdt As Date
                Dim edt As String
                ' sdt takes mdt1 converted to a Date, while edt stays text and is converted each
                ' time the loop condition compares it with sdt.
                sdt = mdt1
                edt = mdt2

                Do Until sdt > edt

                    ' ReturnDate is given sdt, and the bounds for this pass are then read from
                    ' p_dt11 and p_dt22 into dt1 and dt2.
                    Call ReturnDate(sdt, Nothing, Nothing)

                    dt1 = p_dt11
                    dt2 = p_dt22

                    pmsrs10 = Nothing
                    pmsrs10 = New ADODB.Recordset

                    ' The same target sum as for the full range, restricted to dt1 to dt2. With no
                    ' row the two additions below fail and are skipped.
                    pmsrs10.Open("select sum(quantity) as tqty,sum(amount) as tqtyamt from targetdetail where targetno in (select target.targetno from target where (targetmonth between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "# and msrno =" & LTrim(RTrim(Str(msrn))) & ")) and pno=" & LTrim(RTrim(Str(pno))) & " group by pno", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                    ' Period targets build up over all passes for this product.
                    pstqty_r = pstqty_r + pmsrs10.Fields("tqty").Value
                    pstqty_amt_r = pstqty_amt_r + pmsrs10.Fields("tqtyamt").Value

                    pmsrs6 = Nothing
                    pmsrs6 = New ADODB.Recordset

                    ' Same sale selection as above, restricted to dt1 to dt2 for both invoice date
                    ' and share date.
                    pmsrs6.Open("select saledetail.* from saledetail where invno in (select sale.invno from sale where (invdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) order by [partycode]) and pno1=" & LTrim(RTrim(Str(pno))) & " order by [invdate])", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                    If pmsrs6.RecordCount > 0 Then pmsrs6.MoveFirst()

                    Do While pmsrs6.EOF = False
                        If IsNothing(pmsrs9) = False AndAlso pmsrs9.State = 1 Then pmsrs9.Close()
                        pmsrs9 = Nothing
                        pmsrs9 = New ADODB.Recordset

                        pmsrs9.Open("select * from sale where invno=" & pmsrs6.Fields("invno").Value, pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                        pcode = pmsrs9.Fields("pcode").Value

                        If IsNothing(pmsrs2) = False AndAlso pmsrs2.State = 1 Then pmsrs2.Close()
                        pmsrs2 = Nothing
                        pmsrs2 = New ADODB.Recordset


                        pmsrs2.Open("select partysharedetail.* from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and partycode = " & LTrim(RTrim(Str(pcode))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#)", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                        ' The same msrper share rule as the range sales, building up over every
                        ' pass.
                        pnqty_r1 = pnqty_r1 + ((pmsrs2.Fields("msrper").Value / 100) * pmsrs6.Fields("quantity").Value)
                        pnqty_amt_r1 = pnqty_amt_r1 + ((pmsrs2.Fields("msrper").Value / 100) * (pmsrs6.Fields("quantity").Value * pmsrs.Fields("msrrate").Value))

                        pmsrs6.MoveNext()

                    Loop

                    If IsNothing(pmsrs9) = False Then
                        If pmsrs9.State = 1 Then pmsrs9.Close()
                        pmsrs9 = Nothing
                    End If

                    If IsNothing(pmsrs6) = False Then
                        If pmsrs6.State = 1 Then pmsrs6.Close()
                        pmsrs6 = Nothing
                    End If

                    pmsrs7 = Nothing
                    pmsrs7 = New ADODB.Recordset

                    ' Same credit selection as above, restricted to dt1 to dt2.
                    pmsrs7.Open("select creditdetail.* from creditdetail where creditno in (select credit.creditno from credit where (creditdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#) order by [partycode]) and pno1=" & LTrim(RTrim(Str(pno))) & " order by [creditdate])", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                    If pmsrs7.RecordCount > 0 Then pmsrs7.MoveFirst()

                    Do While pmsrs7.EOF = False
                        If IsNothing(pmsrs5) = False AndAlso pmsrs5.State = 1 Then pmsrs5.Close()
                        pmsrs5 = Nothing
                        pmsrs5 = New ADODB.Recordset


                        pmsrs5.Open("select * from credit where creditno=" & pmsrs7.Fields("creditno").Value, pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                        pcode = pmsrs5.Fields("pcode").Value

                        If IsNothing(pmsrs2) = False AndAlso pmsrs2.State = 1 Then pmsrs2.Close()
                        pmsrs2 = Nothing
                        pmsrs2 = New ADODB.Recordset

                        pmsrs2.Open("select partysharedetail.* from partysharedetail where msrno = " & LTrim(RTrim(Str(msrn))) & " and partycode = " & LTrim(RTrim(Str(pcode))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & Format(dt1, "MM-dd-yyyy") & "# and #" & Format(dt2, "MM-dd-yyyy") & "#)", pmsconstr, ADODB.CursorTypeEnum.adOpenStatic)

                        ' The credit share for the pass builds up in nnqty and nnqty_amt.
                        nnqty = nnqty + (pmsrs2.Fields("msrper").Value / 100) * pmsrs7.Fields("quantity").Value
                        nnqty_amt = nnqty_amt + ((pmsrs2.Fields("msrper").Value / 100) * (pmsrs7.Fields("quantity").Value * pmsrs.Fields("msrrate").Value))
                        pmsrs7.MoveNext()

                    Loop
                    If IsNothing(pmsrs5) = False Then
                        If pmsrs5.State = 1 Then pmsrs5.Close()
                        pmsrs5 = Nothing
                    End If

                    If IsNothing(pmsrs2) = False Then
                        If pmsrs2.State = 1 Then pmsrs2.Close()
                        pmsrs2 = Nothing
                    End If

                    If IsNothing(pmsrs7) = False Then
                        If pmsrs7.State = 1 Then pmsrs7.Close()
                        pmsrs7 = Nothing
                    End If

                    Call ReturnDate(sdt, Nothing, Nothing)

                    ' Moves sdt forward by the length of the pass, counting both ends: with p_dt11
                    ' and p_dt22 thirty days apart, DateDiff gives 30 and sdt moves 31 days. The
                    ' loop ends once sdt passes edt.
                    sdt = sdt.AddDays(DateDiff("d", p_dt11, p_dt22) + 1)
                    If IsNothing(pmsrs10) = False Then
                        If pmsrs10.State = 1 Then pmsrs10.Close()
                        pmsrs10 = Nothing
                    End If
                Loop

                ' Period target cells, zero shown as 0 and 0.00.
                If pstqty_r > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 12, pstqty_r)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 13, Format(pstqty_amt_r, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 12, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 13, "0.00")

                End If

                ' Per-product period values are added to the grand totals only when the period
                ' block ran.
                tot_ptqty_r = tot_ptqty_r + pstqty_r
                tot_ptqty_amt_r = tot_ptqty_amt_r + pstqty_amt_r
                pnqty_r_tot = pnqty_r_tot + pnqty_r1
                pnqty_amt_r_tot = pnqty_amt_r_tot + pnqty_amt_r1

                If pnqty_r1 > 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 14, pnqty_r1)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 15, Format(pnqty_amt_r1, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 14, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 15, "0.00")

                End If

                tot_pstqty_r1 = tot_pstqty_r1 + nnqty
                tot_pstqty_amt_r1 = tot_pstqty_amt_r1 + nnqty_amt

                If nnqty > 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 16, nnqty)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 17, Format(nnqty_amt, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 16, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 17, "0.00")

                End If

                ' Unlike the range columns, the period net tests <> 0, so a negative value is
                ' shown as is; period sales 20 and period credits 5 give 15.
                If pnqty_r1 - nnqty <> 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 18, pnqty_r1 - nnqty)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 19, Format(pnqty_amt_r1 - nnqty_amt, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 18, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 19, "0.00")

                End If

                ' The final net adds the range net to the period net: a range net of 6 with the
                ' period net of 15 gives 21 in column 20.
                If nqty_r1 + pnqty_r1 - nnqty <> 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 20, nqty_r1 + pnqty_r1 - nnqty)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 21, Format(nqty_amt_r1 + pnqty_amt_r1 - nnqty_amt, "########0.00"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 20, 0)
                    myform.MSHFlexGrid1.set_TextMatrix(cnt, 21, "0.00")

                End If

            End If
            ' Moves to the next grid row and grows the grid by one to keep Rows two ahead of cnt.
            cnt = cnt + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            pmsrs.MoveNext()

        Loop

        If IsNothing(pmsrs) = False Then
            If pmsrs.State = 1 Then pmsrs.Close()
            pmsrs = Nothing
        End If

        ' Leaves two blank rows and writes totals on the third. With 5 products cnt ends at 6,
        ' becomes 8, the grid grows to 10 rows, and the label reads Total:5, since cnt - 3 is
        ' computed before the &.
        cnt = cnt + 2
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 1
        ' CellBackColor colours only the current cell, which is why Row and Col are set before
        ' every total cell below.
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 1, "Total:" & cnt - 3)

        'tot qty

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Target quantity total in column 4; ntqty, despite its name, holds the target amount for
        ' column 5.
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 4, ntqty_r)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 5, Format(ntqty, "########0.00"))

        'Sale

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 6, nsqty)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 7, Format(nsqty_amt, "########0.00"))

        'credit

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 8, ncqty)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 9, Format(ncqty_amt, "########0.00"))

        'net qty amt

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' compqty includes negative per-product nets that were shown as 0 in their own rows.
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 10, compqty)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 11
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 11, Format(compqty_amt, "########0.00"))


        'pt qty  amt


        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 12
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Period totals stay 0 for products whose period block did not run.
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 12, tot_ptqty_r)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 13
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 13, Format(tot_ptqty_amt_r, "########0.00"))

        ' pnqty amt

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 14
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 14, pnqty_r_tot)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 15
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 15, Format(pnqty_amt_r_tot, "########0.00"))

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 16
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 16, tot_pstqty_r1)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 17
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 17, Format(tot_pstqty_amt_r1, "########0.00"))

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 18
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Period net total, credits subtracted from period sales over all products.
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 18, pnqty_r_tot - tot_pstqty_r1)
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 19
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 19, Format(pnqty_amt_r_tot - tot_pstqty_amt_r1, "########0.00"))

        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 20
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Final net total: the range net plus the period net, matching the per-row rule in column
        ' 20.
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 20, compqty + (pnqty_r_tot - tot_pstqty_r1))
        myform.MSHFlexGrid1.Row = cnt
        myform.MSHFlexGrid1.Col = 21
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(cnt, 21, Format(compqty_amt + (pnqty_amt_r_tot - tot_pstqty_amt_r1), "########0.00"))


        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        ' The form is shown only after every cell and total is filled.
        myform.Show()
        ' Closes the progress dialog opened on the first product row.
        Call pmsCloseProcess(prg_id)
        ' Logs the report caption and the first 200 characters of its date label for the operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)

        ' Closing the shared connection ends every query; the recordset variables are then
        ' released.
        pmsconstr.Close()
        pmsrs = Nothing
        pmsrs1 = Nothing
        pmsrs10 = Nothing
        pmsrs6 = Nothing
        pmsrs7 = Nothing
        pmsrs2 = Nothing
        pmsrs4 = Nothing
        pmsrs8 = Nothing
        pmsrs9 = Nothing
        pmsrs5 = Nothing
        GC.Collect()

    End Sub


End Class

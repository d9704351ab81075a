Option Strict Off
Option Explicit On

Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Fills the form's MSHFlexGrid1 with a net-sales report for the managers listed in slman. It
    ''' makes one block per manager name and one row per product. msrtype picks the level (1 asm, 2
    ''' rsm, 3 dsm) and qtype picks the source (1 sales, 2 transfers out, 3 both through UNION ALL).
    ''' A single pass over the main query, sorted by manager name then product, starts a yellow
    ''' header row when the name changes and a product row when the product changes. Each new
    ''' product row also runs a credit query for that name and product, whose figures are subtracted
    ''' to give net quantity and net amount. Block and grand totals are kept in running variables
    ''' beside the grid cells and written as TOTAL and G TOTAL rows, after which the report heading
    ''' is logged and the connection closed.
    ''' </summary>
    Sub SK_SaleReportAreaProductWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal slman As String, ByVal msrtype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any statement that raises an error, such as a failed query or a Null assigned to a
        ' String, is skipped and the next line runs, so problems never reach the caller and
        ' variables keep their earlier values.
        On Error Resume Next
        Dim logerr As New clsPmsErrorLog
        'Referencing connection object
        Dim con1 As New ADODB.Connection
        ' One connection serves the main query and every per-product credit query; it is closed
        ' both on the progress-cancel exit and at the end.
        con1.Open(constring)

        'Referencing recordset object
        Dim rsHead As New ADODB.Recordset
        ' Holds the one-row credit sums for the product row being filled; it is closed and
        ' reopened each time a new product row starts.
        Dim rsSale As New ADODB.Recordset
        ' Handle returned by pmsSetProcess and passed back to pmsProcessStatus and
        ' pmsCloseProcess.
        Dim pcnt2 As Integer
        Dim pcnt As Integer
        ' Counts manager header rows; the grand total row is written only when this exceeds 1.
        Dim tcnt As Integer
        Dim processper As Long
        Dim processrow As Long
        Dim strsql As String = ""
        Dim strsql1 As String
        Dim salesql As String
        Dim transql As String
        Dim strValue As String
        Dim cnt1sal As Integer

        Dim oldmsrno As String
        Dim msrmgtno As String
        ' Used only as the progress dialog title; the Date parameters are formatted day-first
        ' here, while the string dates go into the SQL.
        Dim StrHeading As String = "ASM/RSM/DSM Wise Net Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Index of the grid row being written; after a product row is added it stays on that row
        ' so later records for the same product add into it.
        Dim tgrows As Integer
        ' Number of product rows in the current manager block; reset to 0 at each new manager, and
        ' a block subtotal is printed only when it is above 1.
        Dim tsrow As Integer
        ' The ts* variables are grand totals across all blocks and are never reset inside the
        ' loop.
        Dim tsqty As Double
        Dim tsrepqty As Double
        Dim tsfreeqty As Double
        Dim tsamt As Double
        Dim tsdisc As Double
        Dim tscdrqty As Double
        Dim tscddisc As Double
        Dim prdname As String
        Dim oldprdname As String
        ' tqty and the other t* totals below are per-block totals, zeroed whenever the manager
        ' name changes.
        Dim tqty As Double
        Dim trepqty As Double
        Dim tfreeqty As Double
        ' Values of the current main-query record, each set to 0 when the field is Null.
        Dim taqty As Double
        Dim tafqty As Double
        Dim trprqty As Double
        Dim amount As Double
        Dim tadisc As Double
        ' Credit quantity, amount and discount for the current record, taken from rsSale.
        Dim tcrqty As Double
        Dim tamt As Double
        Dim tcamt As Double
        Dim tdisc As Double
        Dim tcdisc As Double
        ' Block totals of credit quantity and of credit amount less credit discount, which feed
        ' the subtotal's CDT QTY and CDT AMT cells.
        Dim tcdrqty As Double
        Dim tcddisc As Double

        Dim tmanno As String
        ' True only between opening the credit query for a new product row and the first record
        ' that uses it, so credit figures are added once per product row.
        Dim crdnew As Boolean

        ' Each branch chains Party to msr to asm (and on to rsm and dsm for the higher levels) and
        ' filters on that level's number with IN (slman), inserting slman as raw SQL text. The
        ' #...# date literals take p_Dt1 and p_Dt2 as text.
        If msrtype = 1 Then
            ' Amount is the sum of quantity times rate per group; free and replacement quantities
            ' are summed separately and carry no value.
            salesql = "Select asm.asmname,Product.Pname As Product,Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.freequantity) As Free,Sum(Saledetail.RepQty) As Rpl,Sum(Saledetail.Quantity * Saledetail.rate) As Amount,Sum(Saledetail.discount) As discount From ((((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And asm.asmno In (" & slman & ") Group By Product.Pname,asm.asmno,asm.asmname"
            transql = "Select asm.asmname,Product.Pname As Product,Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.freequantity) As Free,Sum(Transferoutdetail.RepQty) As Rpl,Sum(Transferoutdetail.Quantity * Transferoutdetail.rate) As Amount,Sum(Transferoutdetail.discount) As discount From ((((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And asm.asmno In (" & slman & ") Group By Product.Pname,asm.asmno,asm.asmname"
            strsql1 = "Select asm.asmname,Product.Pname As Product,Sum(Creditdetail.Quantity) As Qty,Sum(Creditdetail.quantityfree) As Free,'0' As Rpl,Sum(Creditdetail.AMOUNT) As Amount,Sum(Creditdetail.discount) As discount From ((((((Credit LEFT JOIN Creditdetail On Credit.Creditno = Creditdetail.Creditno) LEFT JOIN Product On Creditdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Credit.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And asm.asmno In (" & slman & ") and creditdetail.status<>'P' Group By Product.Pname,asm.asmno,asm.asmname"
            ' qtype 1 reports sales only, 2 transfers out only, and 3 both combined.
            If qtype = 1 Then
                strsql = salesql & " Order By asm.asmname,Product.Pname"
            ElseIf qtype = 2 Then
                strsql = transql & " Order By asm.asmname,Product.Pname"
            ElseIf qtype = 3 Then
                ' With UNION ALL, a sale row and a transfer row for the same name and product come
                ' out adjacent, and the loop's product-change test merges them into one grid row.
                strsql = salesql & " UNION ALL " & transql & " Order By asm.asmname,Product"
            End If
        ElseIf msrtype = 2 Then
            ' Grouping also by asm.asmno means one rsm and product can produce several rows, one
            ' per asm. Because sorting is by rsmname then product, these rows are adjacent and
            ' merge into a single grid row.
            salesql = "Select rsm.rsmname,Product.Pname As Product,Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.freequantity) As Free,Sum(Saledetail.RepQty) As Rpl,Sum(Saledetail.Quantity * Saledetail.rate) As Amount,Sum(Saledetail.discount) As discount From (((((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And rsm.rsmno In (" & slman & ") Group By Product.Pname,asm.asmno,rsm.rsmname"
            transql = "Select rsm.rsmname,Product.Pname As Product,Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.freequantity) As Free,Sum(Transferoutdetail.RepQty) As Rpl,Sum(Transferoutdetail.Quantity * Transferoutdetail.rate) As Amount,Sum(Transferoutdetail.discount) As discount From (((((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And rsm.rsmno In (" & slman & ") Group By Product.Pname,asm.asmno,rsm.rsmname"
            strsql1 = "Select rsm.rsmname,Product.Pname As Product,Sum(Creditdetail.Quantity) As Qty,Sum(Creditdetail.quantityfree) As Free,'0' As Rpl,Sum(Creditdetail.AMOUNT) As Amount,Sum(Creditdetail.discount) As discount From (((((((Credit LEFT JOIN Creditdetail On Credit.Creditno = Creditdetail.Creditno) LEFT JOIN Product On Creditdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Credit.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And rsm.rsmno In (" & slman & ") and creditdetail.status<>'P' Group By Product.Pname,asm.asmno,rsm.rsmname"
            If qtype = 1 Then
                strsql = salesql & " Order By rsm.rsmname,Product.Pname"
            ElseIf qtype = 2 Then
                strsql = transql & " Order By rsm.rsmname,Product.Pname"
            ElseIf qtype = 3 Then
                strsql = salesql & " UNION ALL " & transql & " Order By rsm.rsmname,Product"
            End If
        ElseIf msrtype = 3 Then
            ' Same as the rsm branch with one more join up to dsm, so one dsm and product can
            ' likewise span several asm rows that merge in the grid.
            salesql = "Select dsm.dsmname,Product.Pname As Product,Sum(Saledetail.Quantity) As Qty,Sum(Saledetail.freequantity) As Free,Sum(Saledetail.RepQty) As Rpl,Sum(Saledetail.Quantity * Saledetail.rate) As Amount,Sum(Saledetail.discount) As discount From ((((((((Sale LEFT JOIN Saledetail On Sale.Invno = Saledetail.Invno) LEFT JOIN Product On Saledetail.Pno1 = Product.Pno1) LEFT JOIN Party On Sale.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno)left join dsm on rsm.dsmno=dsm.dsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And dsm.dsmno In (" & slman & ") Group By Product.Pname,asm.asmno,dsm.dsmname"
            transql = "Select dsm.dsmname,Product.Pname As Product,Sum(Transferoutdetail.Quantity) As Qty,Sum(Transferoutdetail.freequantity) As Free,Sum(Transferoutdetail.RepQty) As Rpl,Sum(Transferoutdetail.Quantity * Transferoutdetail.rate) As Amount,Sum(Transferoutdetail.discount) As discount From ((((((((Transferout LEFT JOIN Transferoutdetail On Transferout.Invno = Transferoutdetail.Invno) LEFT JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Transferout.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno)left join dsm on rsm.dsmno=dsm.dsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And dsm.dsmno In (" & slman & ") Group By Product.Pname,asm.asmno,dsm.dsmname"
            strsql1 = "Select dsm.dsmname,Product.Pname As Product,Sum(Creditdetail.Quantity) As Qty,Sum(Creditdetail.quantityfree) As Free,'0' As Rpl,Sum(Creditdetail.AMOUNT) As Amount,Sum(Creditdetail.discount) As discount From ((((((((Credit LEFT JOIN Creditdetail On Credit.Creditno = Creditdetail.Creditno) LEFT JOIN Product On Creditdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Credit.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno)left join dsm on rsm.dsmno=dsm.dsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And dsm.dsmno In (" & slman & ") and creditdetail.status<>'P' Group By Product.Pname,asm.asmno,dsm.dsmname"
            If qtype = 1 Then
                strsql = salesql & " Order By dsm.dsmname,Product.Pname"
            ElseIf qtype = 2 Then
                strsql = transql & " Order By dsm.dsmname,Product.Pname"
            ElseIf qtype = 3 Then
                strsql = salesql & " UNION ALL " & transql & " Order By dsm.dsmname,Product"
            End If
        End If

        ' letterformat 0 shows the form and turns on the progress dialog; any other value hides
        ' the form and skips the progress handling, but the grid is still filled.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Resets the grid to a header row plus one blank row and 11 columns. Column 6 is 4 minus
        ' 5, column 8 is credit amount less credit discount, column 9 is 1+2+3 minus 7, and column
        ' 10 is 6 minus 8.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(11)

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "ASM/RSM/DSM/PRODUCT NAME")
        ' Column widths are in twips; alignment 1 is left-centre and 7 is right-centre in the
        ' MSHFlexGrid alignment constants.
        myform.MSHFlexGrid1.set_ColWidth(0, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "QTY")
        myform.MSHFlexGrid1.set_ColWidth(1, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 2, "FREE")
        myform.MSHFlexGrid1.set_ColWidth(2, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 3, "RPL")
        myform.MSHFlexGrid1.set_ColWidth(3, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 4, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 5, "DISC")
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 6, "NET AMT")
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)


        myform.MSHFlexGrid1.set_TextMatrix(0, 7, "CDT QTY")
        myform.MSHFlexGrid1.set_ColWidth(7, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 8, "CDT AMT")
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 9, "NET QTY")
        myform.MSHFlexGrid1.set_ColWidth(9, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)

        myform.MSHFlexGrid1.set_TextMatrix(0, 10, "NET AMT")
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)

        rsHead = Nothing
        rsHead = New ADODB.Recordset
        ' A static cursor gives a real RecordCount and an AbsolutePosition, which the guard and
        ' the progress step below depend on.
        rsHead.Open(strsql, con1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        pcnt = rsHead.RecordCount
        ' With no rows, the grid gets no data or totals, but it is still finalised and the heading
        ' is still logged below.
        If pcnt > 0 Then
            Do While rsHead.EOF = False
                ' The block key is the manager's name at the chosen level, so records for
                ' different numbers that share a name fall into one block.
                If msrtype = 1 Then
                    tmanno = rsHead.Fields("asmname").Value
                ElseIf msrtype = 2 Then
                    tmanno = rsHead.Fields("rsmname").Value
                ElseIf msrtype = 3 Then
                    tmanno = rsHead.Fields("dsmname").Value
                End If
                msrmgtno = tmanno
                If letterformat = 0 Then
                    processper = rsHead.RecordCount
                    cnt1sal = cnt1sal + 1
                    ' AbsolutePosition is 1-based, so processrow is 1 on the first record, which
                    ' opens the progress dialog; later records poll it instead.
                    cnt1sal = rsHead.AbsolutePosition
                    processrow = cnt1sal

                    If Val(processrow) = 1 Then
                        pcnt2 = pmsSetProcess("Please Wait !!! Preparing Report.....", StrHeading)
                    Else
                        ' When pmsProcessStatus returns True, the recordsets and connection are
                        ' closed and the sub exits, leaving the grid as filled so far.
                        If pmsProcessStatus(pcnt2, "") = True Then
                            If rsSale.State = ADODB.ObjectStateEnum.adStateOpen Then rsSale.Close()
                            If rsHead.State = ADODB.ObjectStateEnum.adStateOpen Then rsHead.Close()
                            con1.Close()
                            Exit Sub
                        End If

                    End If
                    strValue = "Gathering Information....."
                End If


                ' A name change closes the previous block with its subtotal, then adds a header
                ' row for the new name and resets the block totals.
                If msrmgtno <> oldmsrno Then
                    '---------------Printing Sub Total---------------------
                    If tsrow > 1 Then
                        ' The subtotal row is appended at the end. Each cell is made bold by
                        ' selecting it through row and col before setting cellfontbold, which
                        ' affects only the selected cell.
                        tgrows = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = tgrows + 1
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 0
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 0, "TOTAL : ")
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 1
                        myform.MSHFlexGrid1.cellfontbold = True
                        ' Subtotal cells come from the block's running variables, not from summing
                        ' grid cells, so these variables must stay in step with the per-record
                        ' additions.
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 1, Format(Val(tqty), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 2
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 2, Format(Val(tfreeqty), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 3
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 3, Format(Val(trepqty), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 4
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 4, Format(Val(tamt), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 5
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 5, Format(Val(tdisc), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 6
                        myform.MSHFlexGrid1.cellfontbold = True
                        ' NET AMT is worked out from the already formatted AMT and DISC cells,
                        ' then reformatted to two decimals.
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 4)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 5)))
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 7
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 7, Format(Val(tcdrqty), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 8
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 8, Format(Val(tcddisc), "########0.00"))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 9
                        myform.MSHFlexGrid1.cellfontbold = True
                        ' For example, QTY 10, FREE 2, RPL 1 and CDT QTY 3 give NET QTY 10 + 2 + 1
                        ' - 3 = 10.
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 9, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 2)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 3)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 7)))
                        ' The final net amount is NET AMT minus CDT AMT; it is written first and
                        ' formatted after column 10 is selected and bolded.
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 8)))
                        myform.MSHFlexGrid1.row = tgrows
                        myform.MSHFlexGrid1.col = 10
                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 10)), "########0.00"))

                    End If

                    ' For the first block tsrow is 0 and tgrows is still 0. Rows is set to 1,
                    ' dropping the blank row, then back to 2, so the header lands in row 1. For
                    ' later blocks tgrows is the current row count, which leaves one empty spacer
                    ' row before the header.
                    If tsrow > 0 Then
                        tgrows = myform.MSHFlexGrid1.Rows
                    End If
                    myform.MSHFlexGrid1.Rows = tgrows + 1
                    tgrows = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = tgrows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 0, tmanno)
                    tcnt = tcnt + 1
                    myform.MSHFlexGrid1.Row = tgrows
                    myform.MSHFlexGrid1.Col = 0
                    ' Only the name cell of the header row is coloured yellow.
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                    ' Clearing oldprdname forces the next record to open a new product row, which
                    ' moves tgrows off the header row before any figures are added.
                    prdname = ""
                    oldprdname = ""
                    tamt = 0
                    tdisc = 0
                    tcddisc = 0
                    tsrow = 0
                    tqty = 0
                    tfreeqty = 0
                    trepqty = 0
                    tcdrqty = 0

                End If

                ' Recorded for every record, so the name test above fires only on the first record
                ' of each block.
                oldmsrno = tmanno
                prdname = rsHead.Fields("Product").Value
                ' A new product opens a new row. Consecutive records with the same product, such
                ' as several asm rows under one rsm or a sale and a transfer row, add into the
                ' existing row.
                If prdname <> oldprdname Then
                    tgrows = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = tgrows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 0, rsHead.Fields("Product").Value)
                    tsrow = tsrow + 1
                    ' Cells are seeded with zeros so the Val-based read-add-write steps below
                    ' start from 0.
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 1, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 2, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 3, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 4, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 5, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 8, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 9, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 7, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 8, "0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 9, "0")
                    myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, "0.00")

                    ' +++++++SELECT SUM OF VALUES ---------------------
                    If msrtype = 1 Then
                        ' Sums credits for exactly this name and product over the period,
                        ' excluding status 'P'. Appending an empty string turns a Null field into
                        ' text, and doubling single quotes keeps names with apostrophes valid in
                        ' the SQL literal. With no matching credits the sums come back Null.
                        strsql1 = "Select Sum(Creditdetail.Quantity) As Qty,Sum(Creditdetail.quantityfree) As Free,'0' As Rpl,Sum(Creditdetail.AMOUNT) As Amount,Sum(Creditdetail.discount) As discount From ((((((Credit LEFT JOIN Creditdetail On Credit.Creditno = Creditdetail.Creditno) LEFT JOIN Product On Creditdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Credit.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And asm.asmname = '" & CStr(rsHead.Fields("asmname").Value & "").Replace("'", "''") & "' and product.pname='" & CStr(rsHead.Fields("product").Value & "").Replace("'", "''") & "' and creditdetail.status<>'P'"
                    ElseIf msrtype = 2 Then
                        strsql1 = "Select Sum(Creditdetail.Quantity) As Qty,Sum(Creditdetail.quantityfree) As Free,'0' As Rpl,Sum(Creditdetail.AMOUNT) As Amount,Sum(Creditdetail.discount) As discount From (((((((Credit LEFT JOIN Creditdetail On Credit.Creditno = Creditdetail.Creditno) LEFT JOIN Product On Creditdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Credit.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And rsm.rsmname = '" & CStr(rsHead.Fields("rsmname").Value & "").Replace("'", "''") & "' and product.pname='" & CStr(rsHead.Fields("product").Value & "").Replace("'", "''") & "' and creditdetail.status<>'P'"
                    ElseIf msrtype = 3 Then
                        strsql1 = "Select Sum(Creditdetail.Quantity) As Qty,Sum(Creditdetail.quantityfree) As Free,'0' As Rpl,Sum(Creditdetail.AMOUNT) As Amount,Sum(Creditdetail.discount) As discount From ((((((((Credit LEFT JOIN Creditdetail On Credit.Creditno = Creditdetail.Creditno) LEFT JOIN Product On Creditdetail.Pno1 = Product.Pno1) LEFT JOIN Party On Credit.Pcode = Party.Pcode)left join msr on party.msrno=msr.msrno )left join asm on msr.asmno=asm.asmno)left join rsm on asm.rsmno=rsm.rsmno)left join dsm on rsm.dsmno=dsm.dsmno) LEFT JOIN district On Party.Partydistrict = district.districtno) LEFT JOIN Area On district.Areano = Area.Areano Where Credit.Creditdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And dsm.dsmname = '" & CStr(rsHead.Fields("dsmname").Value & "").Replace("'", "''") & "' and product.pname='" & CStr(rsHead.Fields("product").Value & "").Replace("'", "''") & "' and creditdetail.status<>'P'"
                    End If

                    ' The previous product's credit recordset is closed before the variable is
                    ' replaced.
                    If rsSale.State = ADODB.ObjectStateEnum.adStateOpen Then rsSale.Close()
                    rsSale = Nothing
                    rsSale = New ADODB.Recordset
                    rsSale.Open(strsql1, con1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    ' Marks the freshly opened credit sums as unused, so the current record
                    ' applies them once.
                    crdnew = True
                End If
                ' Updated on every record, so the product test above compares against the
                ' immediately preceding record.
                oldprdname = rsHead.Fields("Product").Value
                ' Normal All Total -----------------

                If Not IsDBNull(rsHead.Fields("Qty").Value) Then
                    taqty = rsHead.Fields("Qty").Value
                Else
                    taqty = 0
                End If
                If Not IsDBNull(rsHead.Fields("Free").Value) Then
                    tafqty = rsHead.Fields("Free").Value
                Else
                    tafqty = 0
                End If
                If Not IsDBNull(rsHead.Fields("Rpl").Value) Then
                    trprqty = rsHead.Fields("Rpl").Value
                Else
                    trprqty = 0
                End If
                If Not IsDBNull(rsHead.Fields("Amount").Value) Then
                    amount = rsHead.Fields("Amount").Value
                Else
                    amount = 0
                End If
                If Not IsDBNull(rsHead.Fields("Discount").Value) Then
                    tadisc = rsHead.Fields("Discount").Value
                Else
                    tadisc = 0
                End If
                ' Each figure is added in three places: the product row cell, the block total and
                ' the grand total.
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 1, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 1)) + Val(taqty))
                tqty = Val(tqty) + Val(taqty)
                tsqty = Val(tsqty) + Val(taqty)
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 2, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 2)) + Val(tafqty))
                tfreeqty = Val(tfreeqty) + Val(tafqty)
                tsfreeqty = Val(tsfreeqty) + Val(tafqty)
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 3, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 3)) + Val(trprqty))
                trepqty = Val(trepqty) + Val(trprqty)
                tsrepqty = Val(tsrepqty) + Val(trprqty)
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 4, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 4)) + Val(amount))
                ' Re-formatted after each addition; Val parses the two-decimal text back on the
                ' next record.
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 4, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 4)), "########0.00"))
                tamt = Val(tamt) + Val(amount)
                tsamt = Val(tsamt) + Val(amount)
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 5, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 5)) + Val(tadisc))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 5, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 5)), "########0.00"))
                tdisc = Val(tdisc) + Val(tadisc)
                tsdisc = Val(tsdisc) + Val(tadisc)

                ' Derived columns are recalculated after every record, so the row is correct
                ' whichever record for the product comes last.
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 4)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 5)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 9, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 2)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 3)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 7)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 8)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 10)), "########0.00"))

                ' The credit recordset is read on every record, but only the first record of a
                ' product row keeps these values.
                If Not IsDBNull(rsSale.Fields("Qty").Value) Then
                    tcrqty = rsSale.Fields("Qty").Value
                Else
                    tcrqty = 0
                End If
                If Not IsDBNull(rsSale.Fields("Amount").Value) Then
                    tcamt = rsSale.Fields("Amount").Value
                Else
                    tcamt = 0
                End If
                If Not IsDBNull(rsSale.Fields("Discount").Value) Then
                    tcdisc = rsSale.Fields("Discount").Value
                Else
                    tcdisc = 0
                End If
                ' For the second and later records of the same product, credits are zeroed so they
                ' are not subtracted twice. For example, an rsm with product X under two asms
                ' yields two records, and the rsm-wide credit for X is applied only on the first.
                If Not crdnew Then
                    tcrqty = 0
                    tcamt = 0
                    tcdisc = 0
                End If
                crdnew = False
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 7, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 7)) + Val(tcrqty))
                tcdrqty = Val(tcdrqty) + Val(tcrqty)
                tscdrqty = Val(tscdrqty) + Val(tcrqty)
                ' CDT AMT holds credit amount less credit discount; an amount of 200 with a
                ' discount of 20 adds 180.
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 8, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 8)) + (Val(tcamt) - Val(tcdisc)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 8, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 8)), "########0.00"))
                tcddisc = Val(tcddisc) + (Val(tcamt) - Val(tcdisc))
                tscddisc = Val(tscddisc) + (Val(tcamt) - Val(tcdisc))
                ' Continuing the example: AMT 1000 less DISC 50 gives NET AMT 950, and 950 less
                ' CDT AMT 180 gives a final net of 770.
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 9, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 2)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 3)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 7)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 8)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 10)), "########0.00"))

                ' Records stay in name-then-product order, which the two change tests rely on.
                rsHead.MoveNext()

            Loop


            ' The last block has no name change after it, so its subtotal is written here under
            ' the same more-than-one-product rule.
            If tsrow > 1 Then
                tgrows = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = tgrows + 1
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 0, "TOTAL : ")
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 1, Format(Val(tqty), "########0.00"))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 2, Format(Val(tfreeqty), "########0.00"))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 3, Format(Val(trepqty), "########0.00"))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 4, Format(Val(tamt), "########0.00"))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 5, Format(Val(tdisc), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 4)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 5)))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)), "########0.00"))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 7, Format(Val(tcdrqty), "########0.00"))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 8, Format(Val(tcddisc), "########0.00"))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 9, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 2)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 3)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 7)))
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 10
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 8)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 10)), "########0.00"))
            End If

            ' The grand total is written only when there is more than one block: an empty spacer
            ' row, then a yellow row built from the ts* totals with the same derived-column
            ' formulas.
            If tcnt > 1 Then
                tgrows = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = tgrows + 1
                tgrows = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = tgrows + 1
                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 0, "G TOTAL : ")

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 1, Format(Val(tsqty), "########0.00"))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 2, Format(Val(tsfreeqty), "########0.00"))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 3, Format(Val(tsrepqty), "########0.00"))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 4, Format(Val(tsamt), "########0.00"))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 5, Format(Val(tsdisc), "########0.00"))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                ' Grand NET AMT is derived from the grand AMT and DISC cells just written, not
                ' from a separate running total.
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 4)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 5)))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 6, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)), "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 7, Format(Val(tscdrqty), "########0.00"))


                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 8, Format(Val(tscddisc), "########0.00"))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 9, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 2)) + Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 3)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 7)))
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 6)) - Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 8)))

                myform.MSHFlexGrid1.row = tgrows
                myform.MSHFlexGrid1.col = 10
                myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(tgrows, 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(tgrows, 10)), "########0.00"))
            End If

        End If


        ' Both recordsets are closed when open and released before the grid is finalised.
        If Not IsNothing(rsSale) Then
            If rsSale.State = ADODB.ObjectStateEnum.adStateOpen Then rsSale.Close()
            rsSale = Nothing
        End If
        If Not IsNothing(rsHead) Then
            If rsHead.State = ADODB.ObjectStateEnum.adStateOpen Then rsHead.Close()
            rsHead = Nothing
        End If
        ' Selects the first data cell, appends one trailing empty row and fixes row 0 so the
        ' column headings stay in place while scrolling.
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        ' The label shows the period using the Date parameters formatted day-first.
        myform.Label3.Text = "ASM / RSM / DSM Wise Net Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "ASM/RSM/DSM Wise Net Sale Report"

        ' Logs the form title and at most the first 200 characters of the heading, together with
        ' the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Closes the progress dialog identified by pcnt2.
        SK_ModGlobal.pmsCloseProcess(pcnt2)

        ' Clears only this sub's copy of the reference; the caller's form is unaffected.
        myform = Nothing

        con1.Close()
        rsHead = Nothing
        rsSale = Nothing
        ' Forces a full garbage collection after the local references have been dropped.
        GC.Collect()
    End Sub

End Class

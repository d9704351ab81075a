Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a company-wise stock movement grid for the products of the companies listed in
    ''' P_TPROD1. Each product row shows opening inventory, purchases, credits, closing inventory,
    ''' transit and a derived balance. A subtotal row follows each company and a grand total row
    ''' ends the report, and the work runs under a progress bar that the user can cancel.
    ''' </summary>
    Public Sub nk_CompSecondarySaleReport(ByVal myform As Object, ByVal constring As String, ByVal P_Dt1 As String, ByVal P_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal i_dt1 As Object, ByVal h_cdt1 As Date, ByVal Loginoperator As String)
        'query saling reporting
        On Error Resume Next
        Dim cmbrepdisp As Object
        Dim errlog As New clsPmsErrorLog
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        Dim i As Integer
        Dim y As Double, y1 As Double
        Dim qry As String
        Dim pc1 As Integer
        Dim cmpnm, cmpnm1 As String

        ' Grand totals across all companies; each company's subtotals are added in only when that
        ' company's block is finished.
        Dim gopamt, gsaleamt, gcramt, ginvamt, gtramt As Double
        Dim totev As Integer
        ' Per-company amount subtotals; they are reset every time a new company starts.
        Dim topamt, tsaleamt, tcramt, tinvamt, ttramt As Double
        ' Per-product purchase and credit figures; they are reset after each product row is
        ' written.
        Dim tpsale, tpsale1, tcrthqty, tcrthamt As Double
        Dim tplinv As Integer
        Dim rspro As New ADODB.Recordset, rssale As New ADODB.Recordset
        Dim rst1 As New ADODB.Recordset 'For transfer
        Dim rscr As New ADODB.Recordset, rsinv As New ADODB.Recordset

        ' The form is shown or hidden before filling starts, so the grid fills on screen when
        ' shown.
        If cmbrepdisp = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Company Wise Secondary sale Report"
        myform.Label3.Text = "Company Wise Secondary sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The grid starts with 4 rows and one fixed header row, and every written row adds one
        ' more, so there is always a spare row below the current one.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(16)
        myform.MSHFlexGrid1.fixedrows = 1

        ' i is the running column index; each header block writes its title and then advances i,
        ' so the order of these blocks fixes the column positions used for the data below.
        i = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "P NO")
        myform.MSHFlexGrid1.set_ColWidth(i, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "COMPANY / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(i, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "OPINV QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "OPINV AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "P SALE QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "P SALE AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "C QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "C AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "INV QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "INV AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "TR QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "TR AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "EC QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "EC AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "SEC QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "SEC QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)

        ' The product data fills columns 0 to 13, and the subtotal and grand total rows write
        ' amounts only to the odd columns 3, 5, 7, 9, 11 and 13.
        i = 0
        Dim OPQTY As Double
        Dim OPAMT As Double
        Dim OPQTYii As Double
        Dim OPAMTii As Double
        Dim TINVQTY As Double
        Dim TTRNAMT As Double
        OPQTY = 0
        OPAMT = 0
        tpsale = 0
        tpsale1 = 0
        tcrthqty = 0
        tcrthamt = 0
        OPQTYii = 0
        OPAMTii = 0
        y = 0
        y1 = 0

        ' P_TPROD1 is spliced into an IN list of company codes. Sorting by company name and then
        ' product name keeps each company's products together, which the company-change check in
        ' the loop relies on to emit one header and one subtotal per company.
        qry = "select product.*,party.pname as company,party.pcode from product left join party on party.pcode=product.company where product.company in(" & P_TPROD1 & ") order by party.pname,PRODUCT.PNAME"
        rspro = Nothing
        rspro = New ADODB.Recordset
        rspro.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The progress window opened here is polled all through the loop; if any poll returns
        ' True, the connection is closed and the sub exits, which leaves the grid partly filled
        ' and skips the closing of the progress bar and the user log.
        Call JK_ShowProgressbar("Company Wise Secondary sale Report", "Preparing...", myform, 0, 0, "")
        If rspro.RecordCount > 0 Then
            rspro.MoveFirst()
            ' Row 0 is the header and row 1 stays blank, so data starts at row 2.
            pc1 = 2
            Do While rspro.EOF = False
                If JK_ReSetProgressbar("Company Wise Secondary sale Report", "Preparing...", 0, 0, "", -1) = True Then Cn.Close() : Exit Sub
                cmpnm = rspro.Fields("COMPANY").Value
                ' A change of company name closes the previous company's block and opens a new
                ' one, and comparing with cmpnm1 detects the change.
                If cmpnm <> cmpnm1 Then
                    ' A subtotal is written only if the previous company contributed at least one
                    ' product, and its label carries that product count. For example, "TOTAL3"
                    ' means three products.
                    If tplinv > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(pc1, 1, "TOTAL" & VB.Val(tplinv))
                        myform.MSHFlexGrid1.set_TextMatrix(pc1, 3, Format(topamt, "####0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(pc1, 5, Format(tsaleamt, "####0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(pc1, 7, Format(tcramt, "####0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(pc1, 9, Format(tinvamt, "####0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(pc1, 11, Format(ttramt, "####0.00"))
                        ' The balance amount is (opening + purchases) minus (credits + inventory +
                        ' transit). For example, 1000 + 500 - (100 + 800 + 200) gives 400.00.
                        myform.MSHFlexGrid1.set_TextMatrix(pc1, 13, Format(((topamt + tsaleamt) - (tcramt + tinvamt + ttramt)), "####0.00"))

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        pc1 = pc1 + 1
                    End If

                    If JK_ReSetProgressbar("Company Wise Secondary sale Report", "Preparing...", 0, 0, "", -1) = True Then Cn.Close() : Exit Sub
                    ' The finished company's subtotals are added into the grand totals and then
                    ' cleared, ready for the new company.
                    totev = totev + tplinv
                    gopamt = gopamt + topamt
                    gsaleamt = gsaleamt + tsaleamt
                    gcramt = gcramt + tcramt
                    ginvamt = ginvamt + tinvamt
                    gtramt = gtramt + ttramt
                    tplinv = 0
                    topamt = 0
                    tsaleamt = 0
                    tcramt = 0
                    tinvamt = 0
                    ttramt = 0

                    ' The company name gets its own yellow-backed row above its products.
                    myform.MSHFlexGrid1.Row = pc1
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(pc1, 1, rspro.Fields("COMPANY").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    pc1 = pc1 + 1
                End If
                ' The current company is remembered so that the next product can be compared with
                ' it.
                cmpnm1 = rspro.Fields("COMPANY").Value

                If JK_ReSetProgressbar("Company Wise Secondary sale Report", "Preparing...", 0, 0, "", -1) = True Then Cn.Close() : Exit Sub

                '***********************Opning Inventory Rs.********************
                qry = "select sum(inventorydetail.quantity) as qty,sum(inventorydetail.rate*inventorydetail.quantity) as amt from (inventorydetail left join inventory on inventory.inventoryno=inventorydetail.inventoryno) where format(inventory.dateofinventory,'MMM-yy') =  '" & i_dt1 & "'  and inventorydetail.pno=" & rspro.Fields("pno1").Value
                rsinv = Nothing
                rsinv = New ADODB.Recordset
                rsinv.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)

                ' Values are assigned only when the SUM is not null. A product with no matching
                ' rows keeps 0 because of the reset at the end of each product row.
                If rsinv.RecordCount > 0 Then
                    If Not IsDBNull(rsinv.Fields("QTY").Value) Then OPQTY = rsinv.Fields("QTY").Value
                    If Not IsDBNull(rsinv.Fields("AMT").Value) Then OPAMT = rsinv.Fields("AMT").Value
                End If
                If Not IsNothing(rsinv) Then
                    If rsinv.State = 1 Then rsinv.Close()
                    rsinv = Nothing
                End If

                ' qtype picks the purchase source: 1 uses sales, 2 uses transfers out, and 3 uses
                ' both. With any other value, the purchase columns stay 0.
                If qtype = 1 Or qtype = 3 Then
                    '****************SALE*************
                    qry = "SELECT SUM(saledetail.quantity) AS QTY,SUM(saledetail.quantity*saledetail.rate) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)WHERE SALE.invDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# AND saledetail.pno1 =" & rspro.Fields("PNO1").Value
                    rssale = Nothing
                    rssale = New ADODB.Recordset
                    rssale.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rssale.RecordCount > 0 Then
                        ' The purchase figures use += so that with qtype 3 the sale and
                        ' transfer-out totals add together into one purchase quantity and amount.
                        If Not IsDBNull(rssale.Fields("QTY").Value) Then tpsale = tpsale + rssale.Fields("QTY").Value
                        If Not IsDBNull(rssale.Fields("AMT").Value) Then tpsale1 = tpsale1 + rssale.Fields("AMT").Value
                    End If
                    If Not IsNothing(rssale) Then
                        If rssale.State = 1 Then rssale.Close()
                        rssale = Nothing
                    End If
                End If

                If qtype = 2 Or qtype = 3 Then
                    '*************************TransferOut**********************
                    qry = "SELECT SUM(TRANSFEROUTdetail.quantity) AS QTY,SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)WHERE TRANSFEROUT.invDATE between # " & P_Dt1 & "# and # " & P_Dt2 & "# AND TRANSFEROUTdetail.pno1 =" & rspro.Fields("PNO1").Value
                    rst1 = Nothing
                    rst1 = New ADODB.Recordset
                    rst1.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rst1.RecordCount > 0 Then
                        If Not IsDBNull(rst1.Fields("QTY").Value) Then tpsale = tpsale + rst1.Fields("QTY").Value
                        If Not IsDBNull(rst1.Fields("AMT").Value) Then tpsale1 = tpsale1 + rst1.Fields("AMT").Value
                    End If
                    If Not IsNothing(rst1) Then
                        If rst1.State = 1 Then rst1.Close()
                        rst1 = Nothing
                    End If
                End If

                '****************CREDIT**************
                qry = "select sum(creditdetail.quantity)as qty ,sum(creditdetail.amount) as amt from (creditdetail left join credit on credit.creditno=creditdetail.creditno)where credit.creditdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# and creditdetail.pno1 =" & rspro.Fields("pno1").Value
                rscr = Nothing
                rscr = New ADODB.Recordset
                rscr.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)

                If rscr.RecordCount > 0 Then
                    If Not IsDBNull(rscr.Fields("QTY").Value) Then tcrthqty = rscr.Fields("QTY").Value
                    If Not IsDBNull(rscr.Fields("AMT").Value) Then tcrthamt = rscr.Fields("AMT").Value
                End If
                If Not IsNothing(rscr) Then
                    If rscr.State = 1 Then rscr.Close()
                    rscr = Nothing
                End If

                '...INVENTORY
                qry = "select sum(inventorydetail.quantity) as qty,sum(inventorydetail.rate*inventorydetail.quantity) as amt from (inventorydetail left join inventory on inventory.inventoryno=inventorydetail.inventoryno) where inventory.dateofinventory between # " & P_Dt1 & "# and # " & P_Dt2 & "# and inventorydetail.pno=" & rspro.Fields("pno1").Value
                rsinv = Nothing
                rsinv = New ADODB.Recordset
                rsinv.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)

                If rsinv.RecordCount > 0 Then
                    If Not IsDBNull(rsinv.Fields("QTY").Value) Then OPQTYii = rsinv.Fields("QTY").Value
                    If Not IsDBNull(rsinv.Fields("AMT").Value) Then OPAMTii = rsinv.Fields("AMT").Value
                End If

                If Not IsNothing(rsinv) Then
                    If rsinv.State = 1 Then rsinv.Close()
                    rsinv = Nothing
                End If
                If JK_ReSetProgressbar("Company Wise Secondary sale Report", "Preparing...", 0, 0, "", -1) = True Then Cn.Close() : Exit Sub

                '...TRANSIT
                qry = "select sum(inventorydetail.transitquantity) as qty,sum(inventorydetail.rate*inventorydetail.transitquantity) as amt from (inventorydetail left join inventory on inventory.inventoryno=inventorydetail.inventoryno) where inventory.dateofinventory between # " & P_Dt1 & "# and # " & P_Dt2 & "# and inventorydetail.pno=" & rspro.Fields("pno1").Value
                rsinv = Nothing
                rsinv = New ADODB.Recordset
                rsinv.Open(qry, Cn, ADODB.CursorTypeEnum.adOpenStatic)
                If rsinv.RecordCount > 0 Then
                    If Not IsDBNull(rsinv.Fields("QTY").Value) Then TINVQTY = rsinv.Fields("QTY").Value
                    If Not IsDBNull(rsinv.Fields("AMT").Value) Then TTRNAMT = rsinv.Fields("AMT").Value
                End If
                If Not IsNothing(rsinv) Then
                    If rsinv.State = 1 Then rsinv.Close()
                    rsinv = Nothing
                End If
                If JK_ReSetProgressbar("Company Wise Secondary sale Report", "Preparing...", 0, 0, "", -1) = True Then Cn.Close() : Exit Sub
                i = 0
                ' The product row is written left to right with i, matching the header order from
                ' column 0 to column 13.
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, rspro.Fields("pno1").Value) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, rspro.Fields("pname").Value) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(OPQTY, "#####0.0")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(OPAMT, "#####0.00")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(tpsale, "#####0.0")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(tpsale1, "#####0.00")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(tcrthqty, "#####0.0")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(tcrthamt, "#####0.00")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(OPQTYii, "#####0.0")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(OPAMTii, "#####0.00")) : i = i + 1

                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(TINVQTY, "#####0.0")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(TTRNAMT, "#####0.00")) : i = i + 1

                ' The closing balance is opening + purchases - (credits + inventory + transit).
                ' For example, 10 + 4 - (1 + 5 + 2) gives 6.0, and the amount follows the same
                ' formula.
                y = OPQTY + tpsale - (tcrthqty + OPQTYii + TINVQTY)
                y1 = OPAMT + tpsale1 - (tcrthamt + OPAMTii + TTRNAMT)

                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(y, "#####0.0")) : i = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(pc1, i, Format(y1, "#####0.00")) : i = i + 1

                ' The row count grows before pc1 moves on, so the next write always has a row to
                ' land on.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                pc1 = pc1 + 1
                ' Only amounts go into the company subtotals; the quantity columns have no totals.
                topamt = topamt + OPAMT
                tsaleamt = tsaleamt + tpsale1
                tcramt = tcramt + tcrthamt
                tinvamt = tinvamt + OPAMTii
                ttramt = ttramt + TTRNAMT
                tplinv = tplinv + 1

                ' Every per-product figure is cleared here because the queries above assign values
                ' only on non-null results, and without this reset a product with no data would
                ' show the previous product's numbers.
                TINVQTY = 0
                TTRNAMT = 0
                OPQTY = 0
                OPAMT = 0
                tpsale = 0
                tpsale1 = 0
                tcrthqty = 0
                tcrthamt = 0
                OPQTYii = 0
                OPAMTii = 0
                y = 0
                y1 = 0
                rspro.MoveNext()
            Loop
            If JK_ReSetProgressbar("Company Wise Secondary sale Report", "Preparing...", 0, 0, "", -1) = True Then Cn.Close() : Exit Sub
            If Not IsNothing(rspro) Then
                If rspro.State = 1 Then rspro.Close()
                rspro = Nothing
            End If

            ' The loop emits a subtotal only when the company changes, so the last company's
            ' subtotal has to be written here after the loop, and these cells are set in bold.
            If tplinv > 0 Then
                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 1, "TOTAL: " & VB.Val(tplinv))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 3, Format(topamt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 5, Format(tsaleamt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 7, Format(tcramt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 9, Format(tinvamt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 11, Format(ttramt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 13
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 13, Format(((topamt + tsaleamt) - (tcramt + tinvamt + ttramt)), "####0.00"))
                pc1 = pc1 + 1
            End If

            If JK_ReSetProgressbar("Company Wise Secondary sale Report", "Preparing...", 0, 0, "", -1) = True Then Cn.Close() : Exit Sub

            ' The last company's subtotals are added into the grand totals here, because no later
            ' company change happens to do it.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            totev = totev + tplinv
            gopamt = gopamt + topamt
            gsaleamt = gsaleamt + tsaleamt
            gcramt = gcramt + tcramt
            ginvamt = ginvamt + tinvamt
            gtramt = gtramt + ttramt

            ' totev counts the products across all companies, so the grand total row appears only
            ' when more than one product was listed. pc1 is moved down one extra row first so that
            ' a blank row separates the grand total from the last subtotal.
            If totev > 1 Then
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                pc1 = pc1 + 1
                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 1, " G TOTAL: " & VB.Val(totev))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 3, Format(gopamt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 5, Format(gsaleamt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 7, Format(gcramt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 9, Format(ginvamt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 11, Format(gtramt, "####0.00"))

                myform.MSHFlexGrid1.Row = pc1
                myform.MSHFlexGrid1.Col = 13
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                ' The grand balance uses the same formula as each company balance, applied to the
                ' summed amounts.
                myform.MSHFlexGrid1.set_TextMatrix(pc1, 13, Format(((gopamt + gsaleamt) - (gcramt + ginvamt + gtramt)), "####0.00"))
            End If
        End If

        ' On a normal finish the progress bar is closed, and then the action is logged with the
        ' heading text cut to 200 characters.
        Call JK_CloseProgressbar()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, Loginoperator)
        Cn.Close()
        rspro = Nothing
        rssale = Nothing
        rst1 = Nothing
        rscr = Nothing
        rsinv = Nothing
        GC.Collect()

    End Sub

End Class

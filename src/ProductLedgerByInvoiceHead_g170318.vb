Imports MSHierarchicalFlexGridLib.AlignmentSettings
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.SqlClient
Imports ADODB.CursorTypeEnum

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a sales ledger grid on myform with one row per sale invoice dated in the range,
    ''' limited to parties whose district number is in P_TPROD1, a comma-separated list. There are
    ''' four fixed columns and then one column per product sold. The product query runs first,
    ''' because it fixes the columns and the prodno map. Each invoice then gets its own grouped
    ''' detail query, which fills the product cells and the amount, while running totals build up
    ''' for a totals row. When BTYPE is 1, a per-product, per-batch quantity list follows. The
    ''' connection is opened and closed here, and a progress window can cancel the run part way
    ''' through.
    ''' </summary>
    Public Sub ProductLedgerByInvoiceHead_g170318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal BTYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error moves on to the next statement, so a failed query or a null field
        ' leaves cells blank instead of stopping the report.
        On Error Resume Next
        Dim cdt3, cdt4, idx, colNo, invTotal, recPos, curPos, titleText, statusText, lineCount, colCount, invAmount, colIndex, lineAmount, lineQty, connORSet As Object
        Dim adoConn As New ADODB.Connection
        ADOStrcnn = constring
        adoConn.Open(constring)
        Dim ProcessHandle As Integer
        Dim ORSet, ORSet1, ORSet2, ORSet3, ORSet4, ORSet5 As New Recordset
        Dim MaxPageNo As Integer
        connORSet = ""
        ' The WHERE tests on SALE and DISTRICT drop unmatched rows, so only products sold in the
        ' range to the chosen districts get a column. p_Dt1 and p_Dt2 are placed inside # date
        ' literals, so they must be month-first text.
        connORSet = "SELECT DISTINCT PRODUCT.pno1 FROM (((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.pno1=product.pno1) LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT " & _
         "WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND DISTRICT.DISTRICTNO IN (" & P_TPROD1 & ") ORDER BY product.pno1"
        ORSet.Open(connORSet, adoConn, adOpenStatic)
        If ORSet.RecordCount > 0 Then
            ORSet.MoveFirst()
        End If

        connORSet = "select sale.*,PARTY.PNAME from (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PARTY.PARTYDISTRICT IN (" & P_TPROD1 & ") order by invno"
        ORSet1.Open(connORSet, adoConn, adOpenStatic)
        ' The invoice count is later shown in the totals row.
        cdt3 = ORSet1.RecordCount

        ' Gets the highest product number sold in the range, used below to size the
        ' product-to-column map.
        connORSet = "SELECT MAX(PRODUCT.PNO1) AS PQ FROM (((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.pno1=product.pno1) LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND DISTRICT.DISTRICTNO IN (" & P_TPROD1 & ") "
        ORSet3.Open(connORSet, adoConn, adOpenStatic)

        ' Four fixed columns plus one per product, plus one extra because the arrays start at 1.
        ' For example, 3 products give colCount 8 and 7 grid columns. Grid column = array index -
        ' 1.
        colCount = ORSet.RecordCount + 5
        Dim rowNo As Integer
        Dim cols(colCount + 1) As String
        ' Sized so that every pno1 found can index it. A null PQ becomes 0 through Val, and then
        ' colCount + 1 sets the size.
        Dim prodno(Math.Max(CInt(colCount) + 1, CInt(Val(ORSet3.Fields("PQ").Value & "")))) As Integer
        Dim Qty(colCount + 1) As Double
        For idx = 1 To colCount + 1
            Qty(idx) = 0
        Next idx

        myform.Show()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(colCount - 1)
        myform.MSHFlexGrid1.FixedCols = 0
        colNo = 1
        cols(colNo) = "No"
        myform.MSHFlexGrid1.set_ColWidth(colNo - 1, 800)
        myform.MSHFlexGrid1.set_ColAlignment(colNo - 1, flexAlignLeftCenter)

        colNo = colNo + 1
        cols(colNo) = "Inv Date"
        myform.MSHFlexGrid1.set_ColWidth(colNo - 1, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(colNo - 1, flexAlignLeftCenter)

        colNo = colNo + 1
        cols(colNo) = "Party Name"
        myform.MSHFlexGrid1.set_ColWidth(colNo - 1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(colNo - 1, flexAlignLeftCenter)

        colNo = colNo + 1
        cols(colNo) = "Amount"
        myform.MSHFlexGrid1.set_ColWidth(colNo - 1, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(colNo - 1, 7)

        colNo = colNo + 1
        ' Product numbers come in ascending order, so the first product takes index 5, which is
        ' grid column 4. For example, products 12 and 15 map to prodno(12)=5 and prodno(15)=6.
        Do While ORSet.EOF = False
            cols(colNo) = LTrim(RTrim(Str(ORSet.Fields("pno1").Value)))
            prodno(ORSet.Fields("pno1").Value) = colNo
            myform.MSHFlexGrid1.set_ColWidth(colNo - 1, 500)
            myform.MSHFlexGrid1.set_ColAlignment(colNo - 1, 7)
            colNo = colNo + 1
            ORSet.MoveNext()
        Loop

        ' Writes header texts from indices 1 to colCount-1 into grid columns 0 to colCount-2.
        For rowNo = 1 To colCount - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, rowNo - 1, cols(rowNo))
        Next rowNo
        myform.Text = "Product Wise Ledger By Invoice For Head Qtr."
        myform.Label3.Text = "Product Wise Ledger By Invoice From " & VB.Format(cdt1, "dd/MM/yyyy") & " To " & VB.Format(cdt2, "dd/MM/yyyy")
        Dim tt, TT2 As Double
        tt = 0 : TT2 = 0 : invTotal = 0
        rowNo = 1
        If ORSet1.RecordCount > 0 Then
            ORSet1.MoveFirst()
        End If
        Do While ORSet1.EOF = False

            If letterformat = 0 Then
                recPos = ORSet1.AbsolutePosition
                curPos = recPos
                titleText = "Product Wise Ledger By Invoice For Head Qtr. From " & cdt1 & " To " & cdt2

                ' The progress window opens on the first invoice. On later rows, a True from
                ' pmsProcessStatus closes the connection and returns at once, which skips the
                ' totals row and the log.
                If Val(curPos) = 1 Then
                    ProcessHandle = pmsSetProcess("Please Wait !!! Preparing Report.....", titleText)
                Else
                    If pmsProcessStatus(ProcessHandle, "") Then
                        adoConn.Close()
                        Exit Sub
                    End If
                End If
                statusText = "Gathering Information....."
            End If
            cdt4 = ORSet1.Fields("invno").Value
            lineCount = 0
            myform.MSHFlexGrid1.set_TextMatrix(rowNo, 0, LTrim(RTrim(ORSet1.Fields("invno").Value)))
            myform.MSHFlexGrid1.set_TextMatrix(rowNo, 1, VB.Format(ORSet1.Fields("invdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(rowNo, 2, ORSet1.Fields("pname").Value)
            If ORSet.RecordCount > 0 Then ORSet.MoveFirst()

            ' Per-invoice sums grouped by product. Doubling any quote keeps the invoice number a
            ' valid string literal.
            connORSet = "select pno1,sum(quantity+freequantity+repqty) as zz1,sum(quantity) as zz2,sum(quantity*rate) as zz3 from saledetail where invno='" & Replace(LTrim(RTrim(cdt4)), "'", "''") & "' group by pno1"
            ORSet5.Open(connORSet, adoConn, adOpenStatic)


            If ORSet5.RecordCount > 0 Then
                ORSet5.MoveFirst()
            End If


            invAmount = 0 : colIndex = 0 : lineAmount = 0
            Do While ORSet5.EOF = False
                ' Maps the product number to its array index. The cell written is that index minus
                ' one.
                colIndex = prodno(ORSet5.Fields("pno1").Value)
                lineQty = 0 : lineAmount = 0
                If IsDBNull(ORSet5.Fields("zz1").Value) = False Then

                    lineQty = ORSet5.Fields("zz1").Value
                End If
                If IsDBNull(ORSet5.Fields("zz3").Value) = False Then
                    lineAmount = ORSet5.Fields("zz3").Value
                End If

                ' Fractional quantities show one decimal, for example 2.5. Whole numbers are
                ' written as they are.
                If lineQty <> Int(lineQty) Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, colIndex - 1, VB.Format(lineQty, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, colIndex - 1, lineQty)
                End If

                ' Quantity includes free and replacement units, but the amount is quantity * rate
                ' only. For example, 10 + 2 free at 45.50 gives a quantity of 12 and an amount of
                ' 455.00.
                Qty(colIndex) = Qty(colIndex) + lineQty
                invAmount = invAmount + lineAmount

                ORSet5.MoveNext()
            Loop
            ORSet5.Close()

            myform.MSHFlexGrid1.set_TextMatrix(rowNo, 3, VB.Format(invAmount, "########0.00"))
            invTotal = invTotal + invAmount : invAmount = 0
            ' The grid stays one row ahead, so row rowNo always exists before it is written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowNo = rowNo + 1
            ORSet1.MoveNext()
        Loop

        ORSet1.Close()

        'Sum Of all Fields
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' Leaves one blank row before the totals. With 3 invoices, rows 1 to 3 hold data, row 4 is
        ' blank and row 5 holds the totals.
        rowNo = rowNo + 1
        ' Starts at index 5, the first product column, so only product quantity totals are
        ' written.
        idx = 5 : TT2 = 0
        Do While idx < colCount
            If Int(Qty(idx)) <> Qty(idx) Then
                myform.MSHFlexGrid1.set_TextMatrix(rowNo, idx - 1, VB.Format(Qty(idx), "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(rowNo, idx - 1, Qty(idx))
            End If
            idx = idx + 1
        Loop
        ' The totals row puts "Total" under the date, the invoice count under the party name and
        ' the summed amount under Amount.
        myform.MSHFlexGrid1.set_TextMatrix(rowNo, 1, "Total")
        myform.MSHFlexGrid1.set_TextMatrix(rowNo, 2, cdt3)
        myform.MSHFlexGrid1.set_TextMatrix(rowNo, 3, VB.Format(invTotal, "########0.00"))


        ' BTYPE 1 adds a section listing the total quantity per product and batch over the same
        ' invoices, free and replacement units included.
        If BTYPE = 1 Then
            connORSet = "select sum(saledetail.quantity+saledetail.freequantity+saledetail.repqty) as qa1,saledetail.batchno,saledetail.pno1,product.pname as pname from (saledetail left join product on product.pno1=saledetail.pno1) where invno in(select sale.invno from (sale left join party on party.pcode=sale.pcode) where  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.partydistrict in (" & P_TPROD1 & ")) group by saledetail.pno1,batchno,product.pname"

            ORSet1.Open(connORSet, adoConn, adOpenStatic)
            If ORSet1.RecordCount > 0 Then
                ORSet1.MoveFirst()
                ' Adds two rows, leaving one blank row between the totals and the batch header.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                rowNo = rowNo + 2
                myform.MSHFlexGrid1.set_TextMatrix(rowNo, 0, "Pno1") : myform.MSHFlexGrid1.set_TextMatrix(rowNo, 1, "Product Name") : myform.MSHFlexGrid1.set_TextMatrix(rowNo, 2, "Batch No") : myform.MSHFlexGrid1.set_TextMatrix(rowNo, 3, "Qty")
                Do While ORSet1.EOF = False
                    ' Each batch line first adds a row, keeping the row count at rowNo + 1.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rowNo = rowNo + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, 0, ORSet1.Fields("pno1").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, 1, ORSet1.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, 2, ORSet1.Fields("batchno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rowNo, 3, ORSet1.Fields("qa1").Value)
                    ORSet1.MoveNext()
                Loop

            End If

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowNo = rowNo + 1
            ' Sets the row count so that one empty row ends the grid under the last written row.
            myform.MSHFlexGrid1.Rows = rowNo + 1
            myform.MSHFlexGrid1.set_Cols(colCount - 1)
        End If
        ORSet.Close() : ORSet3.Close()
        If ORSet1.State = ObjectStateEnum.adStateOpen Then ORSet1.Close()
        adoConn.Close()
        Call pmsCloseProcess(ProcessHandle)
        ' The report label is cut to 200 characters for the user log.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Exit Sub
Err1:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub


End Class

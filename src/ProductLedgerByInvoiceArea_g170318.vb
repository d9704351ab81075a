Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with one row per sale invoice dated between p_Dt1 and p_Dt2 whose
    ''' party's district lies in one of the areas listed in P_TPROD1. Each product sold on those
    ''' invoices gets its own column. The invoice rows are followed by a blank row and a totals row.
    ''' When BTYPE is 1, a batch-wise quantity list follows. P_TPROD1 is placed inside IN ( ), so it
    ''' must be a comma-separated list.
    ''' </summary>
    Public Sub ProductLedgerByInvoiceArea_g170318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal BTYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed query or lookup
        ' leaves that part of the grid blank instead of stopping the report.
        On Error Resume Next
        Dim mycn As New ADODB.Connection
        Dim Rs As New ADODB.Recordset
        Dim Rs1 As New ADODB.Recordset
        Dim Rs2 As New ADODB.Recordset
        Dim Rs3 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset
        Dim Rs5 As New ADODB.Recordset
        Dim Rs6 As New ADODB.Recordset
        Dim sqlstr As Object
        Dim tot As Object
        Dim Mtot As Object
        Dim Stot As Object
        Dim Gtot As Object
        Dim CcnvF As Object
        Dim I As Object
        Dim J As Object
        Dim K As Object
        Dim L As Object

        Dim tb1 As Object
        Dim tb2 As Object
        Dim row1 As Object
        Dim Av As Object
        Dim S1 As Object
        Dim S2 As Object

        Dim H As Integer
        Dim W As Integer
        Dim G As Integer

        Dim p As Object
        Dim c As Integer
        Dim j1 As Integer
        Dim r As Integer
        Dim rs7 As ADODB.Recordset
        Dim A1 As Integer
        Dim F As Integer
        Dim pagecnt As Integer
        Dim pg As Integer
        Dim pagecnt1 As Integer
        Dim pg1 As Integer
        Dim curval As Object
        Dim SVAL As String
        Dim tblcom As Object
        Dim GTFRE As Double

        Dim GTPQ As Object
        Dim GTAMT As Object

        Dim Gtty As Object
        Dim Gttv As Object
        Dim readrat As Object
        Dim readamt As Object
        Dim GTrat As Object
        Dim GTamt1 As Object
        Dim qty As Object
        Dim rat As Object
        Dim amt As Object
        Dim pno1 As Object
        Dim Gtotty As Double
        Dim dr As Integer
        Dim Gtotal As Double
        Dim tt As Integer
        Dim r1 As Integer
        Dim Av1 As Object
        Dim Gtqty As Double
        Dim total As Double
        Dim Av11 As Object
        Dim Av12 As Object
        mycn.Open(constring)
        ADOStrcnn = constring

        myform.Show()

        ' Rs lists every product sold on a qualifying invoice, ordered by pno1, so the product
        ' columns appear left to right in ascending product number.
        sqlstr = "select product.* from product where pno1 in (select saledetail.pno1 from saledetail where invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & ")))))) order by pno1"
        Rs.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rs.RecordCount > 0 Then Rs.MoveFirst()
        ' Rs1 holds the qualifying invoices in invno order, and each one becomes a grid row.
        sqlstr = "select sale.* from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & ")))) order by invno"
        Rs1.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)

        sqlstr = "select count(pno1) as pq from product where pno1 in (select saledetail.pno1 from saledetail where invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & "))))))"
        Rs2.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)

        GTPQ = Rs2.Fields("pq").Value
        Rs2.Close()

        ' The highest product number sizes the arrays, because sCol is indexed directly by pno1.
        sqlstr = "select max(pno1) as pq from product where pno1 in (select saledetail.pno1 from saledetail where invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & "))))))"
        Rs2.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)

        ' The arrays span 0 to max pno1 + 6. For example, a max pno1 of 40 gives rCount 45 and
        ' bounds 0..46.
        Dim rCount As Integer : rCount = Rs2.Fields("pq").Value + 5

        Dim Str(rCount + 1) As String

        Dim sCol(rCount + 1) As Integer
        Dim Pqty(rCount + 1) As Double


        ' Slot 0 is never used, because columns are counted from 1 here.
        For I = 1 To rCount + 1

            Pqty(I) = 0

        Next

        ' Row 0 is the header and row 1 takes the first invoice. The column count is four fixed
        ' columns (No, Inv Date, Party Name, Amount) plus one per product.
        With myform.MSHFlexGrid1
            .Rows = 2
            .set_Cols(Rs.RecordCount + 4)
            .FixedCols = 0


        End With


        ' G is a 1-based column counter and the grid column is G - 1. Alignment 1 left-aligns text
        ' and 7 right-aligns numbers.
        G = 1
        Dim wcnt As Integer
        Dim Rcnt As Integer

        Str(G) = "No"

        myform.MSHFlexGrid1.set_ColWidth(G - 1, 800)
        myform.MSHFlexGrid1.set_ColAlignment(G - 1, 1)

        G = G + 1
        Str(G) = "Inv Date"

        myform.MSHFlexGrid1.set_ColWidth(G - 1, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(G - 1, 1)

        G = G + 1
        Str(G) = "Party Name"

        myform.MSHFlexGrid1.set_ColWidth(G - 1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(G - 1, 1)

        G = G + 1
        Str(G) = "Amount"
        myform.MSHFlexGrid1.set_ColWidth(G - 1, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(G - 1, 7)
        G = G + 1

        ' Product columns start at G = 5. sCol maps each pno1 to its G. For example, products 3
        ' and 7 give sCol(3) = 5 (grid column 4) and sCol(7) = 6 (grid column 5).
        While Not Rs.EOF

            Str(G) = LTrim(RTrim(Conversion.Str(Rs.Fields("pno1").Value)))
            sCol(Rs.Fields("pno1").Value) = G
            myform.MSHFlexGrid1.set_ColWidth(G - 1, 500)
            myform.MSHFlexGrid1.set_ColAlignment(G - 1, 7)
            G = G + 1
            Rs.MoveNext()
        End While
        ' wcnt is the last G used, so the header loop and the totals loop both stop at the last
        ' product column.
        wcnt = G - 1
        For I = 1 To wcnt
            myform.MSHFlexGrid1.set_TextMatrix(0, I - 1, Str(I).ToString())
        Next I
        myform.Text = "Product Wise Ledger By Invoice For Head Qtr."
        myform.Label3.Text = "Product Wise Ledger By Invoice From " & Format$(cdt1, "dd/MM/yyyy") & " To " & Format$(cdt2, "dd/MM/yyyy")

        Dim Gtty1 As Double : Gtty1 = 0
        Dim Gttv1 As Double : Gttv1 = 0
        Gtot = 0
        r1 = 1

        If Rs1.RecordCount > 0 Then Rs1.MoveFirst()
        ' The invoice count is shown in the totals row under Party Name.
        Gttv = Rs1.RecordCount

        ' r1 is the grid row for the current invoice, and tot keeps its invoice number for the
        ' detail query.
        While Not Rs1.EOF
            tot = Rs1.Fields("invno").Value
            Mtot = 0

            myform.MSHFlexGrid1.set_TextMatrix(r1, 0, LTrim(RTrim(Rs1.Fields("invno").Value)))
            myform.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Rs1.Fields("invdate").Value, "dd/MM/yy"))

            ' The party name is looked up for each invoice. When the party code has no match, the
            ' cell is left blank.
            sqlstr = "SELECT PARTY.PNAME FROM PARTY WHERE PARTY.PCODE IN (" & Rs1.Fields("pcode").Value & ")"
            Rs3.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)
            If Rs3.RecordCount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(r1, 2, Rs3.Fields("pname").Value)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(r1, 2, "")
            End If
            Rs3.Close()
            ' Rs is rewound so it can be read again on the next pass.
            If Rs.RecordCount > 0 Then Rs.MoveFirst()

            ' This sums one invoice per product. zz1 is quantity plus free quantity and is shown
            ' in the product cell. zz2 is quantity × rate, which leaves out free goods, and it
            ' feeds the Amount column. Single quotes in the invoice number are doubled to keep the
            ' string literal intact.
            sqlstr = "select pno1,sum(quantity+freequantity) as zz1,sum(quantity*rate) as zz2 from saledetail where invno='" & Replace(LTrim(RTrim(tot)), "'", "''") & "' group by pno1"
            Rs6.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)
            If Rs6.RecordCount > 0 Then Rs2.MoveFirst()
            Av = 0
            J = 0
            While Not Rs6.EOF

                ' J is the product's column counter from sCol, and the grid column is J - 1.
                J = sCol(Rs6.Fields("pno1").Value)
                If Not IsDBNull(Rs6.Fields("zz1").Value) Then curval = Rs6.Fields("zz1").Value
                If Not IsDBNull(Rs6.Fields("zz2").Value) Then S1 = Rs6.Fields("zz2").Value
                ' Fractional quantities show one decimal and whole ones show as they are. For
                ' example, 2.5 prints "2.5" and 3 prints "3".
                If curval <> Int(curval) Then
                    myform.MSHFlexGrid1.set_TextMatrix(r1, J - 1, Format(curval, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(r1, J - 1, curval)
                End If

                ' Pqty is indexed by column counter, not by pno1, so it lines up with the totals
                ' loop below.
                Pqty(J) = Pqty(J) + curval

                Av = Av + S1
                Rs6.MoveNext()
            End While
            Rs6.Close()

            ' The invoice amount is added to Gtot for the grand total.
            myform.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Av, "########0.00"))
            Gtot = Gtot + Av
            ' A new row is added before moving on, so after n invoices row n + 1 is already
            ' present and empty.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r1 = r1 + 1
            Rs1.MoveNext()
        End While

        Rs1.Close()
        ' One more row is added, leaving a blank separator. For example, with 3 invoices, rows 1–3
        ' hold invoices, row 4 is blank and totals go on row 5.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        r1 = r1 + 1
        J = 5
        Gttv1 = 0

        ' Only product columns are summed: counters 5 through wcnt, which are grid columns 4
        ' onward.
        While J <= wcnt
            If Int(Pqty(J)) <> Pqty(J) Then
                myform.MSHFlexGrid1.set_TextMatrix(r1, J - 1, Format(Pqty(J), "########0.0"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(r1, J - 1, Pqty(J))
            End If

            J = J + 1
        End While


        myform.MSHFlexGrid1.set_TextMatrix(r1, 1, "Total")
        myform.MSHFlexGrid1.set_TextMatrix(r1, 2, Gttv)
        myform.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Gtot, "########0.00"))

        ' The batch section sums quantity, free quantity and repqty per product and batch over the
        ' same invoices as the grid.
        If BTYPE = 1 Then
            sqlstr = "select sum(quantity+freequantity+repqty) as qa1,batchno,pno1 from saledetail where invno in(select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode in (select party.pcode from party where partydistrict in(select district.districtno from district where areano IN (" & P_TPROD1 & "))))) group by pno1,batchno"
            Rs1.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)

            If Rs1.RecordCount > 0 Then
                Rs1.MoveFirst()

                ' Two rows are added so that one blank row separates the totals from the batch
                ' header.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                r1 = r1 + 2

                myform.MSHFlexGrid1.set_TextMatrix(r1, 0, "Pno1")
                myform.MSHFlexGrid1.set_TextMatrix(r1, 1, "Product Name")
                myform.MSHFlexGrid1.set_TextMatrix(r1, 2, "Batch No")
                myform.MSHFlexGrid1.set_TextMatrix(r1, 3, "Qty")

                While Not Rs1.EOF

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    r1 = r1 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(r1, 0, Rs1.Fields("pno1").Value)

                    ' Each batch row looks up its product name separately.
                    sqlstr = "SELECT PNAME FROM PRODUCT WHERE PNO1 IN(" & Rs1.Fields("pno1").Value & ") "
                    Rs3.Open(sqlstr, mycn, ADODB.CursorTypeEnum.adOpenStatic)
                    myform.MSHFlexGrid1.set_TextMatrix(r1, 1, Rs3.Fields("pname").Value)
                    Rs3.Close()

                    myform.MSHFlexGrid1.set_TextMatrix(r1, 2, Rs1.Fields("batchno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(r1, 3, Rs1.Fields("qa1").Value)
                    Rs1.MoveNext()
                End While

            End If

            Rs1.Close()
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r1 = r1 + 1
            ' Setting the row count to r1 + 1 makes the grid end at row r1.
            myform.MSHFlexGrid1.Rows = r1 + 1
        End If


        mycn.Close()
        Exit Sub

errorhandler:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
        Exit Sub

    End Sub

End Class

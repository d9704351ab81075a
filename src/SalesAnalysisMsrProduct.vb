Partial Public Class PmsMGTReportNet4

  ''' <summary>
  ''' Builds a product-by-product grid of target, MSR-credited sales, credit notes and stock for one
  ''' or more MSRs over a date range, then appends a grand-total row. P_RTYPE picks the outward
  ''' source: 1 reads sale rows, 2 reads transferout rows, and 3 reads both through a UNION ALL. Any
  ''' other value leaves the sale columns at zero. letterformat 0 shows the form and runs the
  ''' cancellable progress box; any other value fills a hidden form with no progress or cancel
  ''' checks.
  ''' </summary>
  Public Sub SalesAnalysisMsrProduct(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
    ' Every runtime error is skipped, so a failed statement simply has no effect. For example,
    ' reading a field from a query that returned no rows skips that assignment or addition, and
    ' the previous value (usually the zero just reset) stays.
    On Error Resume Next
    Dim checklist As New clsPmsErrorLog
    Dim conn As New ADODB.Connection
    conn.Open(constring)
    Dim mrecord As New ADODB.Recordset
    Dim mrecord0 As New ADODB.Recordset
    Dim mrecord1 As New ADODB.Recordset
    Dim mrecord2 As New ADODB.Recordset
    Dim mrecord3 As New ADODB.Recordset
    ' Slots 1 to 10 hold the header captions, and the loop below writes slot k1 into grid column
    ' k1-1.
    Dim mc(10) As String
    Dim total1, total2 As Double
    Dim k1 As Integer
    Dim mysql As String
    Dim mpos As String
    Dim m11 As String
    Dim pid As String
    Dim Tqty As String
    Dim oldpansno As Long
    Dim keyno As Integer
    Dim rowcount As Integer
    Dim cd1 As String
    Dim cd2 As String
    Dim disc1, disc2, qty As Double
    ' These running totals are never reset inside the product loop, so they add up across all
    ' products and feed only the final G TOTAL row.
    Dim hdgtotal As Double = 0
    Dim hdgtotalamt As Double = 0
    Dim saletotal As Double = 0
    Dim saletotalamt As Double = 0
    Dim credittotal As Double = 0
    Dim credittotalamt As Double = 0
    Dim stockLtotal As Double = 0
    Dim stockLtotalamt As Double = 0
    mc(1) = "NO"
    mc(2) = "PRODUCT NAME"
    mc(3) = "TARGET"
    mc(4) = "AMT"
    mc(5) = "SALE"
    mc(6) = "AMT"
    mc(7) = "CREDIT"
    mc(8) = "AMT"
    mc(9) = "STOCK H"
    mc(10) = "AMT"
    ' Row 0 is the fixed header row. Each product adds one row at the end of the loop, so the grid
    ' always keeps spare rows beyond the last written one.
    myform.MSHFlexGrid1.Rows = 3
    myform.MSHFlexGrid1.set_Cols(10)
    myform.MSHFlexGrid1.fixedrows = 1
    k1 = 1
    Do
      myform.MSHFlexGrid1.set_TextMatrix(0, k1 - 1, mc(k1))
      k1 = k1 + 1
    Loop While k1 <= 10
    myform.MSHFlexGrid1.set_ColWidth(0, 600)
    myform.MSHFlexGrid1.set_ColWidth(1, 3000)
    myform.MSHFlexGrid1.set_ColWidth(2, 1500)
    myform.MSHFlexGrid1.set_ColWidth(3, 1500)
    myform.MSHFlexGrid1.set_ColWidth(4, 1500)
    myform.MSHFlexGrid1.set_ColWidth(5, 1500)
    myform.MSHFlexGrid1.set_ColWidth(6, 1500)
    myform.MSHFlexGrid1.set_ColWidth(7, 1500)
    myform.MSHFlexGrid1.set_ColWidth(8, 1500)
    myform.MSHFlexGrid1.set_ColWidth(9, 1500)
    ' In the flex grid alignment codes, 1 is left-centre (number and name) and 7 is right-centre
    ' (all quantity and amount columns, header cells included).
    myform.MSHFlexGrid1.set_ColAlignment(0, 1)
    myform.MSHFlexGrid1.set_ColAlignment(1, 1)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
    myform.MSHFlexGrid1.set_ColAlignment(2, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
    myform.MSHFlexGrid1.set_ColAlignment(3, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
    myform.MSHFlexGrid1.set_ColAlignment(4, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
    myform.MSHFlexGrid1.set_ColAlignment(5, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
    myform.MSHFlexGrid1.set_ColAlignment(6, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
    myform.MSHFlexGrid1.set_ColAlignment(7, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
    myform.MSHFlexGrid1.set_ColAlignment(8, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
    myform.MSHFlexGrid1.set_ColAlignment(9, 7)
    myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
    ' Rebuilds the caption font with the same face and size but bold, because a Font's style
    ' cannot be changed in place.
    myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
    myform.Text = "Product Wise Overall Performance"
    myform.Label3.Text = "Product Wise Overall Performance Of MSR From: " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
    ' Shows the form only in screen mode. With any other letterformat the grid is filled on a
    ' hidden form, and the progress steps below are skipped.
    If letterformat = 0 Then
      myform.Show()
    Else
      myform.Hide()
    End If

    k1 = 1
    ' Every product becomes one grid row, ordered by pno1. Cursor type 3 (static) is what makes
    ' RecordCount and AbsolutePosition usable here.
    mysql = "select product.*from product order by pno1"
    mrecord = Nothing
    mrecord = New ADODB.Recordset
    mrecord.Open(mysql, conn, 3)

    If mrecord.RecordCount > 0 Then mrecord.MoveFirst()
    Dim cntr21 As Long
    Dim mrset As Long
    Dim m1msg1 As String
    cntr21 = mrecord.RecordCount
    Do While Not mrecord.EOF
      If letterformat = 0 Then
        mpos = CStr(mrecord.AbsolutePosition)
        mrset = CLng(mpos)
        m11 = "Product Wise Overall Performance" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' The first product opens the progress box and keeps its id in pid. Each later product
        ' asks whether the user cancelled; if so, the product recordset and connection are closed
        ' and the method returns. The grid is then left partial, with no total row and no user-log
        ' entry.
        If Val(mrset) = 1 Then
          pid = pmsSetProcess("Please Wait !!! Preparing Report.....", m11)
        Else
          If pmsProcessStatus(pid, "") Then
            If mrecord.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord.Close()
            conn.Close()
            Exit Sub
          End If
        End If
        m1msg1 = "Gathering Information....."
      End If

      ' Holds the current product number. It is pasted into every query below as the single value
      ' of an IN list.
      oldpansno = mrecord.Fields("pno1").Value

      ' Dates are spliced between # delimiters, so p_Dt1 and p_Dt2 must already be in a form the
      ' database parses as a date literal. msrn is spliced into IN (...), so it may be one MSR
      ' number or a comma-separated list. The query sums this product's target quantity and amount
      ' over target months in the range for those MSRs.
      mysql = "select sum(quantity) as tqty,sum(amount) as tqtyamt from targetdetail where targetno in (select target.targetno from target where (targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and msrno in (" & msrn & "))) and pno in (" & oldpansno & ") group by pno"
      mrecord0 = Nothing
      mrecord0 = New ADODB.Recordset
      mrecord0.Open(mysql, conn, 3)

      If mrecord0.RecordCount > 0 Then mrecord0.MoveFirst()
      ' k1 is the grid row for this product. It starts at 1 because row 0 is the header.
      myform.MSHFlexGrid1.set_TextMatrix(k1, 0, mrecord.Fields("pno1").Value)
      myform.MSHFlexGrid1.set_TextMatrix(k1, 1, mrecord.Fields("pname").Value)

      ' Counts products. It is shown appended to the total label at the end.
      rowcount = rowcount + 1
      Tqty = 0
      qty = 0

      ' Tqty is a String, so it is converted to a number when added and compared. With no target
      ' rows this line fails, and Tqty keeps the "0" set just above.
      Tqty = mrecord0.Fields("tqty").Value
      hdgtotalamt = hdgtotalamt + mrecord0.Fields("tqtyamt").Value
      hdgtotal = hdgtotal + Tqty
      ' A product with no positive target shows 0 and 0.00 rather than a blank.
      If Tqty > 0 Then
        myform.MSHFlexGrid1.set_TextMatrix(k1, 2, mrecord0.Fields("tqty").Value)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 3, Format(mrecord0.Fields("tqtyamt").Value, "########0.00"))
      Else
        myform.MSHFlexGrid1.set_TextMatrix(k1, 2, 0)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 3, "0.00")
      End If
      ' Closes the target query before the sale queries reuse the connection, so the next product
      ' starts with a fresh recordset.
      If IsNothing(mrecord0) = False Then
        If mrecord0.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord0.Close()
        mrecord0 = Nothing
      End If

      ' total1 and total2 hold this product's MSR-credited quantity and value. They must start
      ' from zero for each product.
      total1 = 0
      total2 = 0
      If P_RTYPE = 1 Then
        ' Picks sale detail rows for this product whose invoice date is in range and whose party
        ' has a share row for the given MSRs within the same dates. The join brings in the party
        ' code needed for the per-row share lookup.
        mysql = "select saledetail.*,sale.pcode from (saledetail left join sale on sale.invno = saledetail.invno) where saledetail.invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and sale.pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrn & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) order by [partycode]) and pno1 in (" & oldpansno & ") order by [invdate])"
        mrecord1 = Nothing
        mrecord1 = New ADODB.Recordset
        mrecord1.Open(mysql, conn, 3)
        If mrecord1.RecordCount > 0 Then mrecord1.MoveFirst()
        Do While Not mrecord1.EOF
          keyno = mrecord1.Fields("pcode").Value
          ' Finds the MSR share row for this row's party. Only the current (first) row's msrper is
          ' read, so if several share rows match, only one percentage counts. If none match, the
          ' additions below fail and this row contributes nothing.
          mysql = "select partysharedetail.* from partysharedetail where msrno in (" & msrn & ") and partycode in (" & keyno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
          mrecord2 = Nothing
          mrecord2 = New ADODB.Recordset
          mrecord2.Open(mysql, conn, 3)
          ' Credits the MSR with its percentage of the row. For example, msrper 25, quantity 40
          ' and rate 12.5 add 10 to total1 and 0.25 × 500 = 125 to total2.
          total1 = total1 + ((mrecord2.Fields("msrper").Value / 100) * mrecord1.Fields("quantity").Value)
          total2 = total2 + ((mrecord2.Fields("msrper").Value / 100) * (mrecord1.Fields("quantity").Value * mrecord1.Fields("rate").Value))
          If IsNothing(mrecord2) = False Then
            If mrecord2.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord2.Close()
            mrecord2 = Nothing
          End If
          mrecord1.MoveNext()
        Loop
        If IsNothing(mrecord1) = False Then
          If mrecord1.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord1.Close()
          mrecord1 = Nothing
        End If
      ElseIf P_RTYPE = 2 Then
        ' Same attribution as type 1, but over transferout documents. Here mrecord2 is the outer
        ' loop and mrecord3 is the share lookup.
        mysql = "select transferoutdetail.*,transferout.pcode from (transferoutdetail left join transferout on transferout.invno= transferoutdetail.invno) where transferoutdetail.invno in (select transferout.invno from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrn & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) and pno1 in (" & oldpansno & ") order by [invdate])"
        mrecord2 = Nothing
        mrecord2 = New ADODB.Recordset
        mrecord2.Open(mysql, conn, 3)
        If mrecord2.RecordCount > 0 Then mrecord2.MoveFirst()
        Do While Not mrecord2.EOF
          keyno = mrecord2.Fields("pcode").Value
          mysql = "select partysharedetail.* from partysharedetail where msrno in (" & msrn & ") and partycode in (" & keyno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
          mrecord3 = Nothing
          mrecord3 = New ADODB.Recordset
          mrecord3.Open(mysql, conn, 3)
          total1 = total1 + ((mrecord3.Fields("msrper").Value / 100) * mrecord2.Fields("quantity").Value)
          total2 = total2 + ((mrecord3.Fields("msrper").Value / 100) * (mrecord2.Fields("quantity").Value * mrecord2.Fields("rate").Value))
          If IsNothing(mrecord3) = False Then
            If mrecord3.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord3.Close()
            mrecord3 = Nothing
          End If
          mrecord2.MoveNext()
        Loop
        If IsNothing(mrecord2) = False Then
          If mrecord2.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord2.Close()
          mrecord2 = Nothing
        End If
      ElseIf P_RTYPE = 3 Then
        ' Type 3 selects only quantity, rate and pcode from each side so the two SELECTs have
        ' matching columns for UNION ALL. UNION ALL keeps duplicate rows, so a sale and a transfer
        ' with equal values are both counted.
        cd1 = "select saledetail.quantity,saledetail.rate, sale.pcode from (saledetail left join sale on sale.invno = saledetail.invno) where saledetail.invno in (select sale.invno from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and sale.pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrn & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ) order by [partycode]) and pno1 in (" & oldpansno & ") order by [invdate])"
        cd2 = "select transferoutdetail.quantity,transferoutdetail.rate, transferout.pcode from (transferoutdetail left join transferout on transferout.invno= transferoutdetail.invno) where transferoutdetail.invno in (select transferout.invno from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrn & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) and pno1 in (" & oldpansno & ") order by [invdate])"
        mysql = cd1 & " union all " & cd2
        mrecord1 = Nothing
        mrecord1 = New ADODB.Recordset
        mrecord1.Open(mysql, conn, 3)
        If mrecord1.RecordCount > 0 Then mrecord1.MoveFirst()
        Do While Not mrecord1.EOF
          keyno = mrecord1.Fields("pcode").Value
          mysql = "select partysharedetail.* from partysharedetail where msrno in (" & msrn & ") and partycode in (" & keyno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
          mrecord2 = Nothing
          mrecord2 = New ADODB.Recordset
          mrecord2.Open(mysql, conn, 3)
          total1 = total1 + ((mrecord2.Fields("msrper").Value / 100) * mrecord1.Fields("quantity").Value)
          total2 = total2 + ((mrecord2.Fields("msrper").Value / 100) * (mrecord1.Fields("quantity").Value * mrecord1.Fields("rate").Value))
          ' Closes the share lookup after each row so the next Open starts from a fresh recordset.
          mrecord2.Close()
          mrecord1.MoveNext()
        Loop
        If IsNothing(mrecord1) = False Then
          If mrecord1.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord1.Close()
          mrecord1 = Nothing
        End If
      End If
      saletotal = saletotal + total1
      saletotalamt = saletotalamt + total2
      ' Only a positive credited quantity is shown as computed; zero or negative quantities are
      ' shown as 0 and 0.00. The grand totals still add the raw values.
      If total1 > 0 Then
        myform.MSHFlexGrid1.set_TextMatrix(k1, 4, total1)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 5, Format(total2, "########0.00"))
      Else
        myform.MSHFlexGrid1.set_TextMatrix(k1, 4, 0)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 5, "0.00")
      End If
      ' Reset before the credit section. disc1 and disc2 are then reused, first for credit notes
      ' and then for stock.
      total1 = 0
      total2 = 0
      disc1 = 0
      disc2 = 0
      ' Credit notes use the same party-share filter, but they are dated by creditdate and keyed
      ' by creditno.
      mysql = "select creditdetail.*,credit.pcode from (creditdetail left join credit on credit.creditno =creditdetail.creditno) where creditdetail.creditno in (select credit.creditno from credit where (creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrn & ") and sno in (select partyshare.sno from " & _
          " partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) and pno1 in (" & oldpansno & ") order by [creditdate])"
      mrecord1 = Nothing
      mrecord1 = New ADODB.Recordset
      mrecord1.Open(mysql, conn, 3)
      If mrecord1.RecordCount > 0 Then mrecord1.MoveFirst()
      Do While Not mrecord1.EOF
        keyno = mrecord1.Fields("pcode").Value
        mysql = "select partysharedetail.* from partysharedetail where msrno in (" & msrn & ") and partycode in (" & keyno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
        mrecord2 = Nothing
        mrecord2 = New ADODB.Recordset
        mrecord2.Open(mysql, conn, 3)
        disc1 = disc1 + ((mrecord2.Fields("msrper").Value / 100) * mrecord1.Fields("quantity").Value)
        ' Credit value is taken from the stored amount column, not from quantity × rate as in the
        ' sale and stock sections.
        disc2 = disc2 + ((mrecord2.Fields("msrper").Value / 100) * mrecord1.Fields("amount").Value)
        If IsNothing(mrecord2) = False Then
          If mrecord2.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord2.Close()
          mrecord2 = Nothing
        End If
        mrecord1.MoveNext()
      Loop
      If IsNothing(mrecord1) = False Then
        If mrecord1.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord1.Close()
        mrecord1 = Nothing
      End If
      credittotal = credittotal + disc1
      credittotalamt = credittotalamt + disc2
      If disc1 > 0 Then
        myform.MSHFlexGrid1.set_TextMatrix(k1, 6, disc1)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 7, Format(disc2, "########0.00"))
      Else
        myform.MSHFlexGrid1.set_TextMatrix(k1, 6, 0)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 7, "0.00")
      End If
      ' Clears the credit figures so the stock section below starts from zero for this product.
      disc1 = 0
      disc2 = 0
      ' Stock rows come from inventory entries dated in the range. The product filter here uses
      ' the pno column rather than pno1.
      mysql = "select inventorydetail.*,inventory.pcode from (inventorydetail left join inventory on inventory.inventoryno= inventorydetail.inventoryno) where inventorydetail.inventoryno in (select inventory.inventoryno from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrn & ") and sno in (select partyshare.sno from " & _
  "partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) and pno in (" & oldpansno & ") order by [dateofinventory])"
      mrecord1 = Nothing
      mrecord1 = New ADODB.Recordset
      mrecord1.Open(mysql, conn, 3)
      If mrecord1.RecordCount > 0 Then mrecord1.MoveFirst()
      Do While Not mrecord1.EOF
        keyno = mrecord1.Fields("pcode").Value
        mysql = "select partysharedetail.* from partysharedetail where msrno in (" & msrn & ") and partycode in (" & keyno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
        mrecord2 = Nothing
        mrecord2 = New ADODB.Recordset
        mrecord2.Open(mysql, conn, 3)
        disc1 = disc1 + ((mrecord2.Fields("msrper").Value / 100) * mrecord1.Fields("quantity").Value)
        ' Stock value is the share percentage of quantity × rate, the same formula as sales.
        disc2 = disc2 + ((mrecord2.Fields("msrper").Value / 100) * (mrecord1.Fields("quantity").Value * mrecord1.Fields("rate").Value))
        If IsNothing(mrecord2) = False Then
          If mrecord2.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord2.Close()
          mrecord2 = Nothing
        End If
        mrecord1.MoveNext()
      Loop
      If IsNothing(mrecord1) = False Then
        If mrecord1.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord1.Close()
        mrecord1 = Nothing
      End If
      stockLtotal = stockLtotal + disc1
      stockLtotalamt = stockLtotalamt + disc2
      If disc1 > 0 Then
        myform.MSHFlexGrid1.set_TextMatrix(k1, 8, disc1)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 9, Format(disc2, "########0.00"))
      Else
        myform.MSHFlexGrid1.set_TextMatrix(k1, 8, 0)
        myform.MSHFlexGrid1.set_TextMatrix(k1, 9, "0.00")
      End If
      ' Moves to the next grid row and adds one row, so the grid always stays at least one row
      ' ahead of k1.
      k1 = k1 + 1
      myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
      mrecord.MoveNext()

    Loop
    If IsNothing(mrecord) = False Then
      If mrecord.State = ADODB.ObjectStateEnum.adStateOpen Then mrecord.Close()
      mrecord = Nothing
    End If

    ' Skips one more row before the totals, leaving a blank row between the last product and G
    ' TOTAL. With 12 products, k1 reaches 13 after the loop, the totals go in row 14, and the
    ' label reads "G TOTAL12".
    k1 = k1 + 1
    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
    myform.MSHFlexGrid1.set_TextMatrix(k1, 1, "G TOTAL" & rowcount)

    myform.MSHFlexGrid1.set_TextMatrix(k1, 2, hdgtotal)
    myform.MSHFlexGrid1.set_TextMatrix(k1, 3, Format(hdgtotalamt, "########0.00"))

    myform.MSHFlexGrid1.set_TextMatrix(k1, 4, saletotal)
    myform.MSHFlexGrid1.set_TextMatrix(k1, 5, Format(saletotalamt, "########0.00"))
    myform.MSHFlexGrid1.set_TextMatrix(k1, 6, credittotal)
    myform.MSHFlexGrid1.set_TextMatrix(k1, 7, Format(credittotalamt, "########0.00"))
    myform.MSHFlexGrid1.set_TextMatrix(k1, 8, stockLtotal)
    myform.MSHFlexGrid1.set_TextMatrix(k1, 9, Format(stockLtotalamt, "########0.00"))
    ' The flex grid colours only the current cell, so Row and Col are set before each
    ' CellBackColor. Columns 1 to 9 of the total row turn yellow; column 0 does not.
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 1
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 2
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 3
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 4
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 5
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 6
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 7
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 8
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    myform.MSHFlexGrid1.Row = k1
    myform.MSHFlexGrid1.Col = 9
    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
    ' Closes the progress box opened for the first product. The user log then gets the form
    ' caption and at most the first 200 characters of the heading.
    Call pmsCloseProcess(CInt(pid))
    Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

    ' Closes the connection, releases the recordset references, and forces a garbage collection so
    ' the released ADO wrappers can be finalized.
    conn.Close()
    mrecord = Nothing
    mrecord0 = Nothing
    mrecord1 = Nothing
    mrecord2 = Nothing
    mrecord3 = Nothing
    GC.Collect()
  End Sub


End Class

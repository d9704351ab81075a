Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
   ''' <summary>
   ''' Builds a party-wise monthly comparison on myform.MSHFlexGrid1 from constring's database. Rows
   ''' come from district (HQR) headings, party rows, optional subtotals and a grand total; columns
   ''' are three per month (quantity, amount, gross) from cdt1's month through cdt2, then three
   ''' totals. P_Rt1..P_Rt5 pick the sources, P_AllP lists parties without movements, P_Rt6 turns on
   ''' per-HQR subtotals, and P_Rt7, P_Rt8 and P_Rt9 keep amount, quantity and gross columns. P_THQR
   ''' is placed as-is inside SQL IN (...), so it must already be a quoted, comma-separated list of
   ''' district names.
   ''' </summary>
   Public Sub Sk_MonthlyComparisonPartyWise_240310(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Rt1 As Integer, ByVal P_Rt2 As Integer, ByVal P_Rt3 As Integer, ByVal P_Rt4 As Integer, ByVal P_Rt5 As Integer, ByVal P_Rt6 As Integer, ByVal P_Rt7 As Integer, ByVal P_Rt8 As Integer, ByVal P_Rt9 As Integer, ByVal P_AllP As Integer, ByVal P_THQR As Object, ByVal LoginOperator As String)
      ' A runtime error, such as a failed connection or query, raises nothing here: the statement
      ' is skipped and the method carries on, so a failure shows up as missing rows or columns
      ' rather than an exception.
      On Error Resume Next
      Dim k As Object
      Dim bConn As New clsPmsErrorLog
      Dim cn As New ADODB.Connection
      cn.Open(constring)
      myform.Label3.Text = ""
      myform.Text = ""
      Dim rs As New ADODB.Recordset
      Dim strProcess As String
      Dim i, j As Date
      Dim ss, b1 As String
      Dim Opvar, col2, col6 As Double
      Dim abc As Integer
      Dim rowtot As Integer
      Dim pamt, entryno As Double
      ' M gathers the quoted month labels, e.g. 'Jan 24','Feb 24', for the SQL IN filters.
      Dim prty, ph, mstr2, mstr3, mstr4, M, str As String
      Dim hqr, strhqr As Object
      Dim pname, pname1, nmonth, ptot, invno, invno1 As String
      ' Both arrays are indexed by grid column: tot_amt holds the current HQR's subtotals and is
      ' cleared at each new HQR, while coltot runs across the whole report for the grand total.
      Dim coltot(), tot_amt() As Object
      Dim SQtn, Amount As Double
      Dim p As String
      If p = 0 Then
         myform.Show()
      Else
         myform.Hide()
      End If

      ' The bold font is built from Label3's own font name and size, so only the style changes.
      myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
      myform.Label3.Text = "Party Wise Monthly Comparision From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
      myform.Text = "||Party Wise Monthly Comparision||"

      Dim strText As String
      Dim PrgIncr As Integer
      With myform
         .MSHFlexGrid1.Clear()
         .MSHFlexGrid1.Rows = 2
         .MSHFlexGrid1.set_Cols(1)
         .MSHFlexGrid1.set_TextMatrix(0, 0, " HQtr / PARTY")
         .MSHFlexGrid1.set_ColWidth(0, 3000)
         .MSHFlexGrid1.set_ColAlignment(0, 1)
         .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
         ' The walk starts on the 1st of cdt1's month and runs while that date is still <= cdt2.
         ' Example: cdt1 15 Jan 24 and cdt2 10 Mar 24 give Jan, Feb and Mar, so the grid ends with
         ' 1 + 3*3 + 3 = 13 columns. Because both the grid and the SQL match on the month label,
         ' whole calendar months are included, not just the exact dates.
         i = DateSerial(Year(cdt1), Month(cdt1), 1)
         j = cdt2
         While i <= j
            ' The same label feeds both the SQL filter and the header. The header is upper-cased,
            ' so the later lookup compares both sides with UCase.
            ss = VB.Format(i, "MMM yy")
            If M = "" Then
               M = "'" & ss & "'"
            Else
               M = M & ",'" & ss & "'"
            End If

            ' Each month adds three adjacent columns: quantity under the month label, then AMT,
            ' then GROSS. The accumulation relies on these fixed offsets (col2, col2+1, col2+2).
            abc = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(abc + 3)
            .MSHFlexGrid1.set_TextMatrix(0, abc, UCase(ss))
            .MSHFlexGrid1.set_ColWidth(abc, 1500)
            .MSHFlexGrid1.set_ColAlignment(abc, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(abc, 7)
            .MSHFlexGrid1.set_TextMatrix(0, abc + 1, "AMT")
            .MSHFlexGrid1.set_ColWidth(abc + 1, 1500)
            .MSHFlexGrid1.set_ColAlignment(abc + 1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(abc + 1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, abc + 2, "GROSS")
            .MSHFlexGrid1.set_ColWidth(abc + 2, 1500)
            .MSHFlexGrid1.set_ColAlignment(abc + 2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(abc + 2, 7)
            i = DateAdd("m", 1, i)
         End While

         ' The three total columns must stay last, because col6 is taken as Cols - 3 for TOTAL
         ' QTY.
         abc = .MSHFlexGrid1.get_Cols()
         .MSHFlexGrid1.set_Cols(abc + 3)
         .MSHFlexGrid1.set_TextMatrix(0, abc, "TOTAL QTY")
         .MSHFlexGrid1.set_ColWidth(abc, 1500)
         .MSHFlexGrid1.set_ColAlignment(abc, 7)
         .MSHFlexGrid1.set_ColAlignmentFixed(abc, 7)
         .MSHFlexGrid1.set_TextMatrix(0, abc + 1, "TOTAL AMT")
         .MSHFlexGrid1.set_ColWidth(abc + 1, 1500)
         .MSHFlexGrid1.set_ColAlignment(abc + 1, 7)
         .MSHFlexGrid1.set_ColAlignmentFixed(abc + 1, 7)
         .MSHFlexGrid1.set_TextMatrix(0, abc + 2, "TOTAL GROSS")
         .MSHFlexGrid1.set_ColWidth(abc + 2, 1500)
         .MSHFlexGrid1.set_ColAlignment(abc + 2, 7)
         .MSHFlexGrid1.set_ColAlignmentFixed(abc + 2, 7)

         ' entryno is the last column index, so both total arrays run from 0 to that index and
         ' every grid column has a slot.
         entryno = (.MSHFlexGrid1.get_Cols() - 1)
         ReDim coltot((entryno))
         ReDim tot_amt((entryno))
         ' The first SELECT of the UNION depends on P_AllP; every later SELECT must keep the same
         ' nine columns in the same order.
         If P_AllP = 0 Then
            ' With P_AllP = 0 this base query takes only sales whose district number and party
            ' code are both 0, so it mostly just gives the UNION its first SELECT.
            b1 = "SELECT '0' As Type4,district.districtname As HQR,Party.Pname As Party ,sale.invdate As Invdate,Format(sale.invdate, 'MMM yy') As Smonth,'SALE-'+Sale.Invno As Invno,Sale.Gross As Gross,Sum(saledetail.quantity) AS Qty,Sum(saledetail.quantity*Saledetail.rate-saledetail.discount) AS Amount " & _
            "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
            "LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  Where Format(Sale.Invdate, 'MMM yy') In (" & M & ") And District.districtno = (0)" & _
            " And Sale.Pcode = (0) GROUP BY district.districtname,Party.Pname, sale.invdate,Sale.Gross,Sale.Invno"
         Else
            ' Every party in the chosen districts comes back with a blank month and zero figures.
            ' Such a row only creates the party's line, so parties with no movements still appear
            ' with zeros.
            b1 = "SELECT '0' As Type4,district.districtname As HQR,Party.Pname As Party ,'' As Invdate,'' As Smonth,'' As Invno,'0' As Gross,'0' AS Qty,'0' AS Amount " & _
            "FROM party LEFT JOIN district ON party.partydistrict = district.districtno  Where District.districtname In (" & P_THQR & ")"
         End If

         ' Type4 tags each source: 1 sales, 2 transfers out, and 3, 4 and 5 credits with detail
         ' status F, B and E. The loop negates types 3 to 5.
         prty = "SELECT '1' As Type4,district.districtname As HQR,Party.Pname As Party,sale.invdate As Invdate,Format(sale.invdate, 'MMM yy') As Smonth,'SALE-'+Sale.Invno As Invno,Sale.Gross As Gross,Sum(saledetail.quantity) AS Qty," & _
              "Sum(saledetail.quantity*Saledetail.rate-saledetail.discount) AS Amount " & _
            "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
            "LEFT JOIN party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  Where Format(Sale.Invdate, 'MMM yy') In (" & M & ") And District.districtname In (" & P_THQR & ")" & _
             " GROUP BY district.districtname,Party.Pname, sale.invdate,Sale.Gross,Sale.Invno"


         ' Transfer-out rows carry a TOUT- prefix on Invno, and sales carry SALE-, so invoice
         ' numbers from different sources stay distinct in the gross check.
         ph = "SELECT '2' As Type4,district.districtname As HQR,Party.Pname As Party,Transferout.invdate As Invdate,Format(Transferout.invdate, 'MMM yy') As Smonth,'TOUT-'+Transferout.Invno As Invno,Transferout.Gross As Gross,Sum(Transferoutdetail.quantity) AS Qty," & _
         "Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
       "FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) " & _
       "LEFT JOIN party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  Where Format(Transferout.Invdate, 'MMM yy') In (" & M & ") And District.districtname In (" & P_THQR & ")" & _
        " GROUP BY district.districtname,Party.Pname, Transferout.invdate,Transferout.Gross,Transferout.Invno"


         ' The three credit queries differ only in the Creditdetail.status value and the Type4
         ' tag; amount here is the detail Amount less discount, not quantity times rate.
         mstr2 = "SELECT '3' As Type4,district.districtname As HQR,Party.Pname As Party,Credit.Creditdate As Invdate,Format(Credit.Creditdate, 'MMM yy') As Smonth,'CDT-'+Credit.Creditno As Invno,Credit.Gross As Gross,Sum(Creditdetail.quantity) AS Qty," & _
       "Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
     "FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) " & _
     "LEFT JOIN party ON Credit.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  Where Format(Credit.Creditdate, 'MMM yy') In (" & M & ") And District.districtname In (" & P_THQR & ")" & _
      " And Creditdetail.status = 'F' GROUP BY district.districtname,Party.Pname, Credit.Creditdate,Credit.Gross,Credit.Creditno"

         mstr3 = "SELECT '4' As Type4,district.districtname As HQR,Party.Pname As Party,Credit.Creditdate As Invdate,Format(Credit.Creditdate, 'MMM yy') As Smonth,'CDT-'+Credit.Creditno As Invno,Credit.Gross As Gross,Sum(Creditdetail.quantity) AS Qty," & _
            "Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
          "FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) " & _
          "LEFT JOIN party ON Credit.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  Where Format(Credit.Creditdate, 'MMM yy') In (" & M & ") And District.districtname In (" & P_THQR & ")" & _
           " And Creditdetail.status = 'B' GROUP BY district.districtname,Party.Pname, Credit.Creditdate,Credit.Gross,Credit.Creditno"

         mstr4 = "SELECT '5' As Type4,district.districtname As HQR,Party.Pname As Party,Credit.Creditdate As Invdate,Format(Credit.Creditdate, 'MMM yy') As Smonth,'CDT-'+Credit.Creditno As Invno,Credit.Gross As Gross,Sum(Creditdetail.quantity) AS Qty," & _
        "Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
      "FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) " & _
      "LEFT JOIN party ON Credit.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = district.districtno  Where Format(Credit.Creditdate, 'MMM yy') In (" & M & ") And District.districtname In (" & P_THQR & ")" & _
       " And Creditdetail.status = 'E' GROUP BY district.districtname,Party.Pname, Credit.Creditdate,Credit.Gross,Credit.Creditno"


         ' Each P_RtN flag of 1 appends one source. UNION also drops rows that are exact
         ' duplicates across the selects.
         If P_Rt1 = 1 Then
            b1 = b1 & " UNION " & prty & ""
         End If
         If P_Rt2 = 1 Then
            b1 = b1 & " UNION " & ph & ""
         End If
         If P_Rt3 = 1 Then
            b1 = b1 & " UNION " & mstr2 & ""
         End If
         If P_Rt4 = 1 Then
            b1 = b1 & " UNION " & mstr3 & ""
         End If
         If P_Rt5 = 1 Then
            b1 = b1 & " UNION " & mstr4 & ""
         End If
         rs = Nothing

         rs = New ADODB.Recordset
         ' The ordering is what the control-break loop depends on: rows arrive grouped by HQR,
         ' then party, with an invoice's rows adjacent. Cursor type 3 is ADO's adOpenStatic, which
         ' lets RecordCount return a real count.
         rs.Open(b1 & " " & "Order By HQR,Party,Invdate,Invno", cn, 3)
         strText = rs.RecordCount
         ' The progress display is opened only on this branch; PrgIncr is passed back to
         ' pmsCloseProcess at the end either way.
         If p = 0 Then
            strProcess = "Party Wise Monthly Comparision From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            PrgIncr = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", strProcess)
         End If
         If strText > 0 Then
            ' Control break on HQR, then party. rowtot always points at the current party's row,
            ' and every figure from the record is added into that row.
            While Not rs.EOF
               hqr = rs.Fields("HQR").Value
               If hqr <> strhqr Then
                  ' A subtotal is written only when the HQR just finished had more than one party
                  ' and P_Rt6 > 0. For the first HQR pamt is still 0, so nothing is written.
                  If pamt > 1 And Val(P_Rt6) > 0 Then
                     rowtot = .MSHFlexGrid1.Rows
                     .MSHFlexGrid1.Rows = rowtot + 1
                     .MSHFlexGrid1.Row = rowtot
                     .MSHFlexGrid1.Col = 0
                     .MSHFlexGrid1.CellFontBold = True
                     .MSHFlexGrid1.set_TextMatrix(rowtot, 0, "TOTAL : ")
                     For k = 1 To (.MSHFlexGrid1.get_Cols() - 1)
                        ' Money columns show 2 decimals; quantity columns show at least one and up
                        ' to four.
                        If .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Then
                           .MSHFlexGrid1.Row = rowtot
                           .MSHFlexGrid1.Col = k
                           .MSHFlexGrid1.CellFontBold = True
                           .MSHFlexGrid1.set_TextMatrix(rowtot, k, Format(Val(tot_amt(k)), "########0.00"))
                        Else
                           .MSHFlexGrid1.Row = rowtot
                           .MSHFlexGrid1.Col = k
                           .MSHFlexGrid1.CellFontBold = True
                           .MSHFlexGrid1.set_TextMatrix(rowtot, k, Format(Val(tot_amt(k)), "########0.0###"))
                        End If
                     Next
                  End If

                  ' Row arithmetic example: for the first HQR, pamt is 0 and rowtot is still 0, so
                  ' Rows drops to 1 (removing the blank row set earlier), the heading goes in row
                  ' 1 and Rows becomes 2. For a later HQR with Rows = 7, row 7 is left blank, the
                  ' heading goes in row 8 and Rows becomes 9.
                  If pamt > 0 Then
                     rowtot = .MSHFlexGrid1.Rows
                  End If
                  .MSHFlexGrid1.Rows = rowtot + 1
                  rowtot = .MSHFlexGrid1.Rows
                  .MSHFlexGrid1.Rows = rowtot + 1
                  .MSHFlexGrid1.set_TextMatrix(rowtot, 0, hqr)
                  .MSHFlexGrid1.Row = rowtot
                  .MSHFlexGrid1.Col = 0
                  .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                  pname = ""
                  pname1 = ""
                  pamt = 0
                  ' ptot counts HQR groups; the grand total row is written only when there are at
                  ' least two.
                  ptot = ptot + 1
                  For k = LBound(tot_amt) To UBound(tot_amt)
                     tot_amt(k) = 0
                  Next

               End If
               strhqr = rs.Fields("HQR").Value
               pname = rs.Fields("Party").Value
               ' A new party is detected only by a name change, which works because of the ORDER
               ' BY. pname1 is cleared at each HQR so the first party of a group always opens a
               ' row.
               If pname <> pname1 Then
                  rowtot = .MSHFlexGrid1.Rows
                  .MSHFlexGrid1.Rows = rowtot + 1
                  .MSHFlexGrid1.set_TextMatrix(rowtot, 0, rs.Fields("Party").Value)
                  ' Every data cell starts at zero text, so the Val-based additions below always
                  ' have a number to add to.
                  For k = 1 To (.MSHFlexGrid1.get_Cols() - 1)
                     If .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Then
                        .MSHFlexGrid1.set_TextMatrix(rowtot, k, "0.00")
                     Else
                        .MSHFlexGrid1.set_TextMatrix(rowtot, k, "0.0")
                     End If
                  Next
                  ' pamt counts the parties in the current HQR and decides whether its subtotal is
                  ' written.
                  pamt = pamt + 1
               End If
               pname1 = rs.Fields("Party").Value
               ' Null month, quantity or amount becomes blank or 0, so a record with missing
               ' values still adds cleanly.
               If IsDBNull(rs.Fields("SMonth").Value) = False Then
                  nmonth = rs.Fields("SMonth").Value
               Else
                  nmonth = ""
               End If
               If IsDBNull(rs.Fields("Qty").Value) = False Then
                  SQtn = rs.Fields("Qty").Value
               Else
                  SQtn = 0
               End If
               If IsDBNull(rs.Fields("Amount").Value) = False Then
                  Amount = rs.Fields("Amount").Value
               Else
                  Amount = 0
               End If
               ' Credit rows (types 3, 4 and 5) are made negative, so they reduce the month and
               ' total figures.
               If rs.Fields("Type4").Value = "3" Or rs.Fields("Type4").Value = "4" Or rs.Fields("Type4").Value = "5" Then
                  SQtn = 0 - Val(SQtn)
                  Amount = 0 - Val(Amount)
               End If
               ' Rows with a blank month, such as the zero rows from the P_AllP query, stop here
               ' after creating their party line.
               If LTrim(RTrim(nmonth)) <> "" Then
                  col2 = 0
                  ' This searches the header row for the month label, e.g. "FEB 24" at column 4 in
                  ' the Jan–Mar example. If nothing matches, col2 stays 0 and the record adds
                  ' nothing.
                  For k = 1 To (.MSHFlexGrid1.get_Cols() - 1)
                     str = .MSHFlexGrid1.get_TextMatrix(0, k)
                     If UCase(nmonth) = UCase(str) Then
                        col2 = k
                        Exit For
                     End If
                  Next
                  If col2 > 0 Then
                     ' Each cell is updated in two steps: its text is read with Val, the value
                     ' added, and the result written back formatted. Example: "12.5" + 3 becomes
                     ' 15.5; "100.00" + -40 becomes "60.00".
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col2, Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col2)) + Val(SQtn))
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col2, Format(Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col2)), "########0.0###"))
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col2 + 1, Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col2 + 1)) + Val(Amount))
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col2 + 1, Format(Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col2 + 1)), "########0.00"))
                     tot_amt(col2) = Val(tot_amt(col2)) + Val(SQtn)
                     tot_amt(col2 + 1) = Val(tot_amt(col2 + 1)) + Val(Amount)
                     coltot(col2) = Val(coltot(col2)) + Val(SQtn)
                     coltot(col2 + 1) = Val(coltot(col2 + 1)) + Val(Amount)
                     ' col6 is the TOTAL QTY column, e.g. 10 of 13; col6+1 and col6+2 are the
                     ' amount and gross totals.
                     col6 = .MSHFlexGrid1.get_Cols() - 3
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col6, Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col6)) + Val(SQtn))
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col6, Format(Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col6)), "########0.0###"))
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col6 + 1, Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col6 + 1)) + Val(Amount))
                     .MSHFlexGrid1.set_TextMatrix(rowtot, col6 + 1, Format(Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col6 + 1)), "########0.00"))
                     tot_amt(col6) = Val(tot_amt(col6)) + Val(SQtn)
                     tot_amt(col6 + 1) = Val(tot_amt(col6 + 1)) + Val(Amount)
                     coltot(col6) = Val(coltot(col6)) + Val(SQtn)
                     coltot(col6 + 1) = Val(coltot(col6 + 1)) + Val(Amount)
                     If IsDBNull(rs.Fields("Invno").Value) = False Then
                        invno = rs.Fields("Invno").Value
                     Else
                        invno = ""
                     End If
                     ' Gross belongs to the invoice header, so it is added only when Invno differs
                     ' from the previous record's. An invoice spread over several adjacent records
                     ' is counted once.
                     If invno <> invno1 Then
                        If IsDBNull(rs.Fields("Gross").Value) = False Then
                           Opvar = rs.Fields("Gross").Value
                        Else
                           Opvar = 0
                        End If
                        ' Credit gross is negated like the credit quantity and amount.
                        If rs.Fields("Type4").Value = "3" Or rs.Fields("Type4").Value = "4" Or rs.Fields("Type4").Value = "5" Then
                           Opvar = 0 - Val(Opvar)
                        End If
                        .MSHFlexGrid1.set_TextMatrix(rowtot, col2 + 2, Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col2 + 2)) + Val(Opvar))
                        .MSHFlexGrid1.set_TextMatrix(rowtot, col2 + 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col2 + 2)), "########0.00"))
                        tot_amt(col2 + 2) = Val(tot_amt(col2 + 2)) + Val(Opvar)
                        coltot(col2 + 2) = Val(coltot(col2 + 2)) + Val(Opvar)
                        .MSHFlexGrid1.set_TextMatrix(rowtot, col6 + 2, Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col6 + 2)) + Val(Opvar))
                        .MSHFlexGrid1.set_TextMatrix(rowtot, col6 + 2, Format(Val(.MSHFlexGrid1.get_TextMatrix(rowtot, col6 + 2)), "########0.00"))
                        tot_amt(col6 + 2) = Val(tot_amt(col6 + 2)) + Val(Opvar)
                        coltot(col6 + 2) = Val(coltot(col6 + 2)) + Val(Opvar)
                     End If
                     ' invno1 is updated only for records that landed in a month column, so
                     ' skipped records do not reset the gross check.
                     If IsDBNull(rs.Fields("Invno").Value) = False Then
                        invno1 = rs.Fields("Invno").Value
                     Else
                        invno1 = ""
                     End If
                  End If
               End If
               rs.MoveNext()
            End While
            ' The last HQR's subtotal has to be written after the loop, because no further HQR
            ' change comes to trigger it.
            If pamt > 1 And Val(P_Rt6) > 0 Then
               rowtot = .MSHFlexGrid1.Rows
               .MSHFlexGrid1.Rows = rowtot + 1
               .MSHFlexGrid1.Row = rowtot
               .MSHFlexGrid1.Col = 0
               .MSHFlexGrid1.CellFontBold = True
               .MSHFlexGrid1.set_TextMatrix(rowtot, 0, "TOTAL : ")
               For k = 1 To (.MSHFlexGrid1.get_Cols() - 1)
                  If .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Then
                     .MSHFlexGrid1.Row = rowtot
                     .MSHFlexGrid1.Col = k
                     .MSHFlexGrid1.CellFontBold = True
                     .MSHFlexGrid1.set_TextMatrix(rowtot, k, Format(Val(tot_amt(k)), "########0.00"))
                  Else
                     .MSHFlexGrid1.Row = rowtot
                     .MSHFlexGrid1.Col = k
                     .MSHFlexGrid1.CellFontBold = True
                     .MSHFlexGrid1.set_TextMatrix(rowtot, k, Format(Val(tot_amt(k)), "########0.0###"))
                  End If
               Next
            End If
            ' A blank row is left, then a yellow GRAND TOTAL row is filled from coltot using the
            ' same two number formats.
            If ptot > 1 Then
               rowtot = .MSHFlexGrid1.Rows
               .MSHFlexGrid1.Rows = rowtot + 1
               rowtot = .MSHFlexGrid1.Rows
               .MSHFlexGrid1.Rows = rowtot + 1
               .MSHFlexGrid1.Row = rowtot
               .MSHFlexGrid1.Col = 0
               .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
               .MSHFlexGrid1.set_TextMatrix(rowtot, 0, "GRAND TOTAL : ")
               For k = 1 To (.MSHFlexGrid1.get_Cols() - 1)
                  If .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Then
                     .MSHFlexGrid1.Row = rowtot
                     .MSHFlexGrid1.Col = k
                     .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                     .MSHFlexGrid1.set_TextMatrix(rowtot, k, Format(Val(coltot(k)), "########0.00"))
                  Else
                     .MSHFlexGrid1.Row = rowtot
                     .MSHFlexGrid1.Col = k
                     .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                     .MSHFlexGrid1.set_TextMatrix(rowtot, k, Format(Val(coltot(k)), "########0.0###"))
                  End If
               Next
            End If
         End If
         If IsNothing(rs) = False Then
            If rs.State = ADODB.ObjectStateEnum.adStateOpen = True Then
               rs.Close()
            End If
            rs = Nothing
         End If
         cn.Close()
         ' Column trimming happens only when at least one of P_Rt7, P_Rt8 and P_Rt9 is 0; with all
         ' three set, every column is kept. P_Rt7 keeps amount, P_Rt8 quantity and P_Rt9 gross,
         ' and with none set the report falls back to amount only.
         If Val(P_Rt7) = 0 Or Val(P_Rt8) = 0 Or Val(P_Rt9) = 0 Then
            ' Amount only (none set, or only P_Rt7): each AMT column takes its month's label,
            ' TOTAL AMT stays, and every other data column is removed.
            If (Val(P_Rt7) = 0 And Val(P_Rt8) = 0 And Val(P_Rt9) = 0) Or (Val(P_Rt7) > 0 And Val(P_Rt8) = 0 And Val(P_Rt9) = 0) Then
               col6 = .MSHFlexGrid1.get_Cols() - 1
               ' The scan runs from the last column down. That way k-1 still holds the month label
               ' when AMT is renamed, and removing column k does not shift any column not yet
               ' visited.
               For k = col6 To 1 Step -1
                  If .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Then
                     ' Example for January: column 3 (GROSS) is removed, column 2 (AMT) is renamed
                     ' "JAN 24", then column 1 (the quantity column) is removed, which leaves the
                     ' amount column first.
                     .MSHFlexGrid1.set_TextMatrix(0, k, .MSHFlexGrid1.get_TextMatrix(0, k - 1))
                  Else
                     If .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Then
                        .MSHFlexGrid1.set_TextMatrix(0, k, "TOTAL AMT")
                     Else
                        ' A column is removed by moving it to the last position and then shrinking
                        ' Cols by one.
                        .MSHFlexGrid1.set_ColPosition(k, .MSHFlexGrid1.get_Cols() - 1)
                        .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
                     End If
                  End If
               Next
            Else
               ' Gross only: GROSS takes the label two columns to its left (the month), TOTAL
               ' GROSS stays, and the rest are removed.
               If Val(P_Rt7) = 0 And Val(P_Rt8) = 0 And Val(P_Rt9) > 0 Then
                  col6 = .MSHFlexGrid1.get_Cols() - 1
                  For k = col6 To 1 Step -1
                     If .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Then
                        .MSHFlexGrid1.set_TextMatrix(0, k, .MSHFlexGrid1.get_TextMatrix(0, k - 2))
                     Else
                        If .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Then
                           .MSHFlexGrid1.set_TextMatrix(0, k, "TOTAL GROSS")
                        Else
                           .MSHFlexGrid1.set_ColPosition(k, .MSHFlexGrid1.get_Cols() - 1)
                           .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
                        End If
                     End If
                  Next
               Else
                  ' Quantity only: all amount and gross columns, including their totals, are
                  ' removed, and the month labels stay on the quantity columns.
                  If Val(P_Rt7) = 0 And Val(P_Rt8) > 0 And Val(P_Rt9) = 0 Then
                     col6 = .MSHFlexGrid1.get_Cols() - 1
                     For k = col6 To 1 Step -1
                        If .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Then
                           .MSHFlexGrid1.set_ColPosition(k, .MSHFlexGrid1.get_Cols() - 1)
                           .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
                        End If
                     Next
                  Else
                     ' Quantity and amount: only the gross columns and TOTAL GROSS are removed.
                     If Val(P_Rt8) > 0 And Val(P_Rt7) > 0 And Val(P_Rt9) = 0 Then
                        col6 = .MSHFlexGrid1.get_Cols() - 1
                        For k = col6 To 1 Step -1
                           If .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Then
                              .MSHFlexGrid1.set_ColPosition(k, .MSHFlexGrid1.get_Cols() - 1)

                              .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
                           End If
                        Next
                     Else
                        ' Quantity and gross: only the AMT columns and TOTAL AMT are removed.
                        If Val(P_Rt8) > 0 And Val(P_Rt7) = 0 And Val(P_Rt9) > 0 Then
                           col6 = .MSHFlexGrid1.get_Cols() - 1
                           For k = col6 To 1 Step -1
                              If .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Or .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Then
                                 .MSHFlexGrid1.set_ColPosition(k, .MSHFlexGrid1.get_Cols() - 1)

                                 .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
                              End If
                           Next
                        Else
                           ' Amount and gross: AMT takes the month label, and the quantity columns
                           ' and TOTAL QTY are removed. GROSS and TOTAL GROSS are rewritten
                           ' unchanged, which just keeps them from reaching the removal branch.
                           If Val(P_Rt8) = 0 And Val(P_Rt7) > 0 And Val(P_Rt9) > 0 Then
                              col6 = .MSHFlexGrid1.get_Cols() - 1
                              For k = col6 To 1 Step -1
                                 If .MSHFlexGrid1.get_TextMatrix(0, k) = "AMT" Then
                                    .MSHFlexGrid1.set_TextMatrix(0, k, .MSHFlexGrid1.get_TextMatrix(0, k - 1))
                                 Else
                                    If .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL AMT" Then
                                       .MSHFlexGrid1.set_TextMatrix(0, k, "TOTAL AMT")
                                    Else
                                       If .MSHFlexGrid1.get_TextMatrix(0, k) = "GROSS" Then
                                          .MSHFlexGrid1.set_TextMatrix(0, k, "GROSS")
                                       Else
                                          If .MSHFlexGrid1.get_TextMatrix(0, k) = "TOTAL GROSS" Then
                                             .MSHFlexGrid1.set_TextMatrix(0, k, "TOTAL GROSS")
                                          Else
                                             .MSHFlexGrid1.set_ColPosition(k, .MSHFlexGrid1.get_Cols() - 1)
                                             .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() - 1)
                                          End If
                                       End If

                                    End If
                                 End If
                              Next
                           End If
                        End If
                     End If
                  End If
               End If
            End If
         End If

         ' One extra row is added at the end; header row 0 is then fixed and the selection moves
         ' to the first data cell.
         .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
         .MSHFlexGrid1.FixedRows = 1
         .MSHFlexGrid1.Row = 1
         .MSHFlexGrid1.Col = 0
         SK_ModGlobal.pmsCloseProcess(PrgIncr)
         ' The log entry uses the form title and at most the first 200 characters of the report
         ' heading.
         SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
         cn.Close()
         rs = Nothing
         GC.Collect()

      End With
   End Sub
End Class

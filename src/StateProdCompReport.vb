Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a product-by-state grid of net quantity and net amount: each product sold,
    ''' transferred out or credited in the date range gets one row, and each state listed in
    ''' P_TPROD1 gets a quantity column and an AMT column. Per cell, credit totals are subtracted
    ''' from combined sale and transfer-out totals, and per-state column totals go in a highlighted
    ''' row at the end.
    ''' </summary>
    Public Sub StateProdCompReport(ByVal myform As Object, ByVal P_TPROD1 As String, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        'UPGRADE_NOTE: Object g may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Dim g As clsPmsErrorLog = New clsPmsErrorLog
        'UPGRADE_NOTE: Object I2 may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Dim I2 As ADODB.Connection = New ADODB.Connection
        I2.Open(constring)
        Dim rsSummary As ADODB.Recordset = New ADODB.Recordset
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        Dim rs2 As ADODB.Recordset = New ADODB.Recordset
        Dim rsmonth As ADODB.Recordset = New ADODB.Recordset
        Dim allrs As ADODB.Recordset = New ADODB.Recordset
        Dim rsquery As ADODB.Recordset = New ADODB.Recordset

        ' A zero letterformat shows the form and turns on the progress window further down; any
        ' other value builds the grid on a hidden form with no progress or cancel check.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Sales Report Of State Comparison"
        myform.Label3.Text = "Comparison Of States From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim i As Integer
        Dim Newinvno As Long
        Dim mainquery, query1 As String
        Dim i8 As Integer
        Dim s2 As String
        Dim NewComm, NewRes As Double
        Dim NewRes1 As Double
        Dim wherecndt As String
        Dim ProgressInc As Integer
        Dim sno As String
        Dim bcount As Long

        mainquery = "SELECT sum(pcount1) as pcount from ( select distinct count(pno1) as pcount1 from  sale inner join saledetail on sale.invno=saledetail.invno " & " where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#union select distinct count(pno1) as pcount1 from  transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno " & " where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#)"

        rsSummary = Nothing
        rsSummary = New ADODB.Recordset
        rsSummary.Open(mainquery, I2, ADODB.CursorTypeEnum.adOpenStatic)

        If Not IsNothing(rsSummary) Then
            If rsSummary.State = 1 Then rsSummary.Close()
            rsSummary = Nothing
        End If

        ' UNION removes duplicates, so each product found in sales, transfers out or credits
        ' within the dates yields one row, and each row becomes one grid line.
        mainquery = "SELECT product.pno1, product.pname" & " FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1 where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# union" & " SELECT product.pno1, product.pname" & " FROM (transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1 where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "# UNION" & " SELECT product.pno1, product.pname " & " FROM (credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1 where credit.creditdate between #" & p_Dt1 & "# and # " & p_Dt2 & " # "

        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(mainquery, I2, ADODB.CursorTypeEnum.adOpenStatic)

        ' P_TPROD1 is placed as-is inside IN (...), so it must be a comma-separated list of state
        ' numbers; this count fixes the array sizes and the column count.
        mainquery = "select count(*) as countrow from state where stateno in (" & P_TPROD1 & ")"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(mainquery, I2, ADODB.CursorTypeEnum.adOpenStatic)

        ' The order of these state rows sets the state column order, and the same recordset is
        ' rewound for every product so cells stay under the right headers.
        mainquery = "select state.* from state where stateno in (" & P_TPROD1 & ")"
        rsmonth = Nothing
        rsmonth = New ADODB.Recordset
        rsmonth.Open(mainquery, I2, ADODB.CursorTypeEnum.adOpenStatic)

        Dim ProgressId As Integer
        Dim Newpno As Long
        Dim NewStateno As String
        Dim q2 As Integer
        Dim q3 As Integer
        Dim msgstr As String
        Dim ProgressMsg As String
        Dim NewAmtSale As Double
        Dim NewAmtTrans As Double
        Dim Newreccount As Long
        Dim _PName As String
        Dim Pageno As Integer

        ' Headers use fAmt(1) to fAmt(countrow*2+2), and index 0 stays unused. With 3 states the
        ' headers fill slots 1 to 8: P NO, PRODUCT NAME, then name/AMT pairs at 3-4, 5-6 and 7-8.
        Dim fAmt(rs("countrow").Value * 2 + 3) As String
        Dim nAmt(rs("countrow").Value * 2 + 2) As Double
        Dim nPur(rs("countrow").Value * 2 + 2) As Double
        Dim nOpeningStk, negOpeningStk As Double
        fAmt(1) = "P NO"
        fAmt(2) = "PRODUCT NAME"

        ' The extra i = i + 1 makes the loop move two slots per state, writing the state name and
        ' then "AMT", and advancing rsmonth once per pair.
        For i = 3 To rs("countrow").Value * 2 + 2
            fAmt(i) = rsmonth("statename").Value
            i = i + 1
            fAmt(i) = "AMT"
            rsmonth.MoveNext()
        Next i

        ' Row 0 is the fixed header and row 1 takes the first product; one row is added after each
        ' product, so a spare row always follows the last written one.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(rs("countrow").Value * 2 + 2)
        myform.MSHFlexGrid1.fixedrows = 1

        ' Grid column i-1 takes header fAmt(i); columns past the first two get alignment 7, and
        ' the next lines override width and alignment for the number and name columns.
        For i = 1 To rs("countrow").Value * 2 + 2
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, fAmt(i))
            If i > 2 Then myform.MSHFlexGrid1.set_ColAlignment((i - 1), 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed((i - 1), 7)
            nAmt(i) = 0
            nPur(i) = 0
            myform.MSHFlexGrid1.set_ColWidth((i - 1), 1500)
        Next i
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        Dim chk1 As Integer
        chk1 = 0
        ' q2 is the grid row of the current product and, after the loop, is one more than the
        ' product count.
        q2 = 1
        If rs2.RecordCount > 0 Then rs2.MoveFirst()
        Newreccount = rs2.RecordCount
        While Not rs2.EOF
            If letterformat = 0 Then
                sno = CStr(rs2.AbsolutePosition)
                bcount = CLng(sno)
                msgstr = "Sales Report Of State Comparison From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first product opens the progress window; on each later product, a True
                ' result from pmsProcessStatus closes the open recordsets and connection and
                ' leaves the grid partly filled.
                If Val(bcount) = 1 Then
                    ProgressId = pmsSetProcess("Please Wait !!! Preparing Report.....", msgstr)
                Else
                    If pmsProcessStatus(ProgressId, "") Then
                        If rs2.State = 1 Then rs2.Close()
                        If rsmonth.State = 1 Then rsmonth.Close()
                        If rs.State = 1 Then rs.Close()
                        I2.Close()
                        Exit Sub
                    End If
                End If
                ProgressMsg = "Gathering Information....."
            End If
            Newpno = rs2("pno1").Value

            ' Str puts a leading space before a non-negative number, so product numbers show with
            ' that space.
            myform.MSHFlexGrid1.set_TextMatrix(q2, 0, (Str(rs2("pno1").Value)))
            myform.MSHFlexGrid1.set_TextMatrix(q2, 1, rs2("pname").Value)
            If rsmonth.RecordCount > 0 Then rsmonth.MoveFirst()
            ' q3 is the quantity column of the current state and moves by 2; chk1 indexes the
            ' per-state totals and moves by 1, so the first state's totals sit at index 2.
            q3 = 2
            chk1 = 2
            While Not rsmonth.EOF
                NewStateno = rsmonth("stateno").Value
                ' A sale counts for a state when its party's district belongs to an area of that
                ' state; the amount is net of discount.
                query1 = "select sum(quantity) as ss1, sum(amount-discount) as ss11 from saledetail where invno in (select sale.invno from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano in (select area.areano from area where stateno= " & LTrim(RTrim(Str(NewStateno))) & "))))) and pno1= " & LTrim(RTrim(Str(Newpno)))

                wherecndt = "select sum(quantity) as ss1, sum(amount-discount) as ss11 from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano in (select area.areano from area where stateno= " & LTrim(RTrim(Str(NewStateno))) & "))))) and pno1= " & LTrim(RTrim(Str(Newpno)))

                ' UNION ALL is needed because a plain UNION would merge the sale and transfer-out
                ' rows whenever their two sums match, and half the total would be lost.
                query1 = "select sum(ss1) as ss,sum(ss11) as ss1 from ( " & query1 & " union all " & wherecndt & " )"
                rsSummary = Nothing
                rsSummary = New ADODB.Recordset
                rsSummary.Open(query1, I2, ADODB.CursorTypeEnum.adOpenStatic)

                Dim NewQuery As String
                Dim rsCR As ADODB.Recordset
                rsCR = New ADODB.Recordset

                ' Credits for the same product and state are subtracted later; NewAmtSale holds
                ' the credit quantity and NewAmtTrans the credit amount, with null sums read as 0.
                NewQuery = "select sum(quantity) as ss1, sum(amount-discount) as ss11 from creditdetail" & " where creditno in " & "(select credit.creditno from credit where ((creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select party.pcode from party where partydistrict in " & "(select district.districtno from district where areano in " & "(select area.areano from area where stateno= " & LTrim(RTrim(Str(NewStateno))) & "))))) and pno1= " & LTrim(RTrim(Str(Newpno)))
                rsCR.Open(NewQuery, I2, ADODB.CursorTypeEnum.adOpenStatic)

                NewAmtSale = 0
                NewAmtTrans = 0
                If rsCR.RecordCount > 0 Then
                    NewAmtSale = IIf(IsDBNull(rsCR.Fields("ss1").Value), 0, rsCR.Fields("ss1").Value)
                    NewAmtTrans = IIf(IsDBNull(rsCR.Fields("ss11").Value), 0, rsCR.Fields("ss11").Value)
                    If Not IsNothing(rsCR) Then
                        If rsCR.State = 1 Then rsCR.Close()
                        rsCR = Nothing
                    End If
                End If

                msgstr = CStr(0)
                ' With Option Strict Off the string is compared as a number. A null or zero
                ' combined quantity takes the else branch, which writes only the negated credit
                ' figures.
                msgstr = IIf(IsDBNull(rsSummary("ss").Value), 0, rsSummary("ss").Value)
                If msgstr > 0 Then
                    ' Example: sales and transfers of 10 units worth 500 with credits of 2 units
                    ' worth 80 give 8 in the quantity cell and 420.00 in the AMT cell.
                    myform.MSHFlexGrid1.set_TextMatrix(q2, q3, rsSummary("ss").Value - NewAmtSale)
                    nAmt(chk1) = nAmt(chk1) + (rsSummary("ss").Value - NewAmtSale)
                    myform.MSHFlexGrid1.set_TextMatrix(q2, q3 + 1, Format((rsSummary("ss1").Value - NewAmtTrans), "########0.00"))
                    nPur(chk1) = nPur(chk1) + (rsSummary("ss1").Value - NewAmtTrans)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(q2, q3, -NewAmtSale)
                    myform.MSHFlexGrid1.set_TextMatrix(q2, q3 + 1, -NewAmtTrans)
                    nAmt(chk1) = nAmt(chk1) - NewAmtSale
                    nPur(chk1) = nPur(chk1) - NewAmtTrans

                End If
                If Not IsNothing(rsSummary) Then
                    If rsSummary.State = 1 Then rsSummary.Close()
                    rsSummary = Nothing
                End If

                q3 = q3 + 2
                chk1 = chk1 + 1
                rsmonth.MoveNext()
            End While
            ' Adding the row after each product keeps row q2 available for the next product.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            q2 = q2 + 1

            rs2.MoveNext()

        End While

        If Not IsNothing(rs2) Then
            If rs2.State = 1 Then rs2.Close()
            rs2 = Nothing
        End If

        If Not IsNothing(rsmonth) Then
            If rsmonth.State = 1 Then rsmonth.Close()
            rsmonth = Nothing
        End If
        ' The two added rows leave row q2 blank as a separator and put totals at q2+1. Because &
        ' binds more loosely than -, "Total :" is followed by the product count: 5 products give
        ' q2 = 6 and the text "Total :5".
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = q2 + 1
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(q2 + 1, 1, "Total :" & q2 - 1)
        Dim chk As Integer
        chk = 2
        ' i runs over the same indices 2 to countrow+1 that chk1 filled, while chk walks the grid
        ' columns in pairs from column 2; quantities get one decimal and amounts two.
        For i = 2 To rs("countrow").Value + 1
            myform.MSHFlexGrid1.Row = q2 + 1
            myform.MSHFlexGrid1.Col = chk
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(q2 + 1, chk, Format(nAmt(i), "########0.0"))
            chk = chk + 1
            myform.MSHFlexGrid1.Row = q2 + 1
            myform.MSHFlexGrid1.Col = chk
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(q2 + 1, chk, Format(nPur(i), "########0.00"))
            chk = chk + 1
        Next i

        ' This drops one of the spare rows left after the total row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1

        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        ' The progress handle is the one opened on the first product; with a nonzero letterformat
        ' it is never set.
        Call pmsCloseProcess(ProgressId)
        ' The log entry takes the form title and at most the first 200 characters of the heading
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        I2.Close()

        rsmonth = Nothing
        rsSummary = Nothing
        rs = Nothing

        allrs = Nothing
        rsquery = Nothing
        GC.Collect()
    End Sub
End Class

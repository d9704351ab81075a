' Builds a product-by-invoice quantity grid on the form's MSHFlexGrid for a date range: one row
' per sale invoice, transfer-out invoice or both, chosen by P_RTYPE 1, 2 or 3. The product list is
' read first to fix one column per product after five fixed columns and to map each pno1 to its
' column. Each invoice's detail lines are then read on the same shared connection, and they fill
' quantity cells, per-product column totals and an amount. A totals row follows, then a user-log
' entry. When letterformat is 0, a progress window is opened on the first invoice and can cancel
' the run early.
Partial Public Class PmsMGTReportNet4
    Public Sub ProductLedgerByInvoice_g170318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal LoginOperator As String, Optional RptMenuPath As String = "", Optional RptLegend As String = "", Optional letterformat As Integer = 0)
        ' Any failing statement is skipped and the run continues, so a missing field or failed
        ' query leaves cells blank instead of stopping the report.
        On Error Resume Next
        Dim beg As Object
        Dim beg0 As Object
        Dim temp As Object
        Dim proid As Object
        Dim wssr As Object
        Dim addsql1 As Object
        Dim addsql2 As Object
        Dim temp0 As Object
        Dim temp1 As Object
        Dim temp12 As Object
        Dim procode1 As Object
        Dim temp14 As Object
        Dim temp15 As Object
        Dim temp19 As Object
        Dim temp20 As Object
        Dim a_db As New ADODB.Connection
        ADOStrcnn = constring
        a_db.Open(constring)
        Dim qrylog As Integer
        Dim p_rs As New ADODB.Recordset
        Dim b_rs As New ADODB.Recordset
        Dim c_rs As New ADODB.Recordset
        Dim pmsrs As New ADODB.Recordset
        Dim p_det_rs As New ADODB.Recordset
        Dim p1 As Integer
        p1 = 0
        ' Ordering by pno1 fixes the left-to-right order of the product columns.
        temp0 = "select product.* from product  order by pno1"
        p_rs.Open(temp0, a_db, ADODB.CursorTypeEnum.adOpenStatic)
        If p_rs.RecordCount > 0 Then p_rs.MoveFirst()
        Dim t As Integer
        Dim total As Double
        Dim ftot As Double
        Dim pt As New ADODB.Recordset
        temp0 = "SELECT * From parameter"
        pt.Open(temp0, a_db, ADODB.CursorTypeEnum.adOpenStatic)
        Dim billseries As Object
        billseries = pt("BillSeriesSize").Value
        ' Sales sort by the numeric part of invno, starting at position BillSeriesSize; with a
        ' size of 3, "S/123" gives mid "123" and a2 = 123.
        temp1 = "'S' as a1,val(mid(invno," & LTrim(RTrim(Str(billseries))) & ")) as a2,"
        ' Transfer-outs take the numeric value from the first character of invno.
        temp20 = "'T' as a1,val(mid(invno," & LTrim(RTrim(Str(1))) & ")) as a2,"
        If P_RTYPE = 3 Then

            ' The union sorts by date, then a1, so on one date sales ('S') come before transfers
            ' ('T'), each in numeric invoice order. Dates go into Access #...# literals, so p_Dt1
            ' and p_Dt2 must be in a form the database parses.
            temp0 = "(select " + temp1 + " invno,invdate,PARTY.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME from (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) union (select " + temp20 + " invno,invdate,PARTY.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME  from (transferout LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) order by invdate,a1,a2"
        ElseIf P_RTYPE = 1 Then

            temp0 = "select" & " autoinc,invno,invdate,PARTY.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME from (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  order by invdate,autoinc"
        ElseIf P_RTYPE = 2 Then

            temp0 = "select autoinc,invno,invdate,PARTY.pcode,gross,type,PARTY.PNAME,DISTRICT.DISTRICTNAME  from (transferout LEFT JOIN PARTY ON PARTY.PCODE=TRANSFEROUT.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by invdate,autoinc"
        End If

        b_rs.Open(temp0, a_db, ADODB.CursorTypeEnum.adOpenStatic)
        ' The highest pno1 sizes ar1 so that it can be indexed directly by product number.
        temp0 = "select max(pno1) as pq from product"
        pmsrs.Open(temp0, a_db, ADODB.CursorTypeEnum.adOpenStatic)
        proid = pmsrs("pq").Value
        pmsrs.Close()
        temp0 = "select count(*) as pq from product"
        pmsrs.Open(temp0, a_db, ADODB.CursorTypeEnum.adOpenStatic)
        ' wssr is five fixed columns plus one per product; 40 products give 45 grid columns, with
        ' products in 6..45 (1-based).
        wssr = pmsrs("pq").Value + 5
        pmsrs.Close()
        Dim ar(wssr) As String
        Dim ar1(proid) As Integer
        Dim ar2(wssr) As Double
        myform.Show()

        ' proid is reused as a plain counter once ar1 has been sized; index 0 of ar and ar2 stays
        ' unused.
        proid = 1
        Do While proid <= wssr
            ar2(proid) = 0
            proid = proid + 1
        Loop

        ' Row 0 holds headers and row 1 is the first data row; one row is appended after each
        ' invoice.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(wssr)
        myform.MSHFlexGrid1.FixedCols = 1
        ' procode1 is a 1-based index into ar, while grid columns are 0-based, hence procode1 - 1.
        ' Alignment 1 is left-centred and 7 is right-centred.
        procode1 = 1

        ar(procode1) = "Inv No."
        myform.MSHFlexGrid1.set_ColWidth(procode1 - 1, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(procode1 - 1, 1)
        procode1 = procode1 + 1
        ar(procode1) = "Inv Date"
        myform.MSHFlexGrid1.set_ColWidth(procode1 - 1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(procode1 - 1, 1)
        procode1 = procode1 + 1
        ar(procode1) = "Party Name"
        myform.MSHFlexGrid1.set_ColWidth(procode1 - 1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(procode1 - 1, 1)
        procode1 = procode1 + 1
        ar(procode1) = "Head Qtr."
        myform.MSHFlexGrid1.set_ColWidth(procode1 - 1, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(procode1 - 1, 1)
        procode1 = procode1 + 1
        ar(procode1) = "Amount"
        myform.MSHFlexGrid1.set_ColWidth(procode1 - 1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(procode1 - 1, 7)
        procode1 = procode1 + 1

        ' Each product takes the next column, and ar1 records it, so the third product in pno1
        ' order lands at ar index 8, grid column 7.
        Do While Not p_rs.EOF
            ar(procode1) = p_rs.Fields("pname").Value
            ar1(CInt(p_rs.Fields("pno1").Value)) = CInt(procode1)
            myform.MSHFlexGrid1.set_ColWidth(procode1 - 1, 800)
            myform.MSHFlexGrid1.set_ColAlignment(procode1 - 1, 7)
            procode1 = procode1 + 1
            p_rs.MoveNext()
        Loop
        For t = 1 To wssr
            myform.MSHFlexGrid1.set_TextMatrix(0, t - 1, ar(t))
        Next t

        myform.Text = "Product Wise Ledger By Invoice"
        myform.Label3.Text = "Product Wise Ledger By Invoice From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        total = 0
        ftot = 0
        Dim pq As Object
        Dim invcount As Integer
        pq = 0
        t = 1
        If b_rs.RecordCount > 0 Then b_rs.MoveFirst()
        Do While Not b_rs.EOF
            ' Progress handling applies only when letterformat is 0.
            If letterformat = 0 Then
                beg = b_rs.AbsolutePosition
                beg0 = beg
                temp = "Product Wise Ledger By Invoice From " & cdt1 & " To " & cdt2
                ' AbsolutePosition 1 means the first invoice, which opens the progress window. On
                ' later invoices a true status closes everything and returns with no totals row
                ' and no log entry.
                If Val(beg0) = 1 Then
                    qrylog = pmsSetProcess("Please Wait !!! Preparing Report.....", temp)
                ElseIf pmsProcessStatus(qrylog, "") Then
                    b_rs.Close()
                    p_rs.Close()
                    pt.Close()
                    a_db.Close()
                    Return
                End If
                beg = "Gathering Information....."
            End If
            addsql1 = b_rs.Fields("invno").Value
            addsql2 = 0
            ' Sales show a "SALE-" prefix; other types use the label stored in the parameter
            ' table.
            If b_rs.Fields("type").Value = "SALE" Then
                myform.MSHFlexGrid1.set_TextMatrix(t, 0, "SALE-" & LTrim(b_rs.Fields("invno").Value))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(t, 0, pt.Fields("toutreportword").Value + "-" + Str(b_rs.Fields("invno").Value))
            End If
            myform.MSHFlexGrid1.set_TextMatrix(t, 1, Format(b_rs.Fields("invdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(t, 2, b_rs.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(t, 3, b_rs.Fields("districtname").Value)

            If p_rs.RecordCount > 0 Then p_rs.MoveFirst()
            If b_rs.Fields("type").Value = "SALE" Then
                ' Doubling single quotes keeps an invno containing ' intact inside the SQL
                ' literal.
                temp0 = "select saledetail.* from saledetail where invno='" & Replace(LTrim(RTrim(addsql1)), "'", "''") & "'  order by pno1"
            Else
                temp0 = "select transferoutdetail.* from transferoutdetail where invno='" & Replace(LTrim(RTrim(addsql1)), "'", "''") & "' order by pno1"
            End If
            c_rs.Open(temp0, a_db, ADODB.CursorTypeEnum.adOpenStatic)
            If c_rs.RecordCount > 0 Then c_rs.MoveFirst()
            temp14 = 0
            temp15 = 0
            temp12 = 0
            Do While Not c_rs.EOF
                ' Detail lines are sorted by pno1, so repeated lines for one product are adjacent.
                ' temp12 carries the earlier lines' quantities into that cell.
                If temp15 = ar1(c_rs.Fields("pno1").Value) Then
                    temp12 = temp12 + temp19
                Else
                    temp12 = 0
                    temp15 = ar1(c_rs.Fields("pno1").Value)
                End If
                ' A cell's quantity is billed + free + replacement. Two lines for one product of 5
                ' then 3 show 5, then 8, because temp12 has picked up the 5.
                temp19 = c_rs.Fields("quantity").Value + c_rs.Fields("freequantity").Value + c_rs.Fields("repqty").Value
                ' Fractional quantities show one decimal, and whole numbers are written as they
                ' are.
                If temp19 <> Int(temp19) Then
                    myform.MSHFlexGrid1.set_TextMatrix(t, temp15 - 1, Format(temp19 + temp12, "########0.0"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(t, temp15 - 1, temp19 + temp12)
                End If
                ' The column total adds only this line's quantity, not the running cell value, so
                ' repeated lines are not counted twice.
                ar2(temp15) = ar2(temp15) + temp19
                ' Amount is quantity × rate, with free and replacement units excluded: 10 at 12.5
                ' plus 2 free gives 125.00.
                temp14 = temp14 + (c_rs.Fields("quantity").Value * c_rs.Fields("rate").Value)
                c_rs.MoveNext()
            Loop
            c_rs.Close()
            myform.MSHFlexGrid1.set_TextMatrix(t, 4, Format(temp14, "########0.00"))
            pq = pq + temp14
            ' Appending here leaves one empty row after the last invoice.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            t = t + 1
            b_rs.MoveNext()
        Loop
        ' The invoice count is read before the recordset is closed.
        invcount = b_rs.RecordCount
        b_rs.Close()
        ' With n invoices, t is n+1 here, so this leaves row n+1 blank and puts the totals in row
        ' n+2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        t = t + 1
        ' Column totals start at index 6, the first product column.
        procode1 = 6
        ftot = 0
        Do While procode1 <= wssr
            myform.MSHFlexGrid1.set_TextMatrix(t, procode1 - 1, Format(ar2(procode1), "########0.0"))
            procode1 = procode1 + 1
        Loop
        myform.MSHFlexGrid1.set_TextMatrix(t, 1, "Total")
        ' The invoice count goes in the Party Name column, beside the "Total" label.
        myform.MSHFlexGrid1.set_TextMatrix(t, 2, invcount)
        myform.MSHFlexGrid1.set_TextMatrix(t, 4, Format(pq, "########0.0"))
        myform.MSHFlexGrid1.set_TextMatrix(t, 4, Format(pq, "########0.0"))
        ' Only the first 200 characters of the caption are logged; the progress window is then
        ' closed, as on the cancel path.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(qrylog)
        p_rs.Close()
        pt.Close()
        a_db.Close()
        Exit Sub
reportnofind_err:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
End Class

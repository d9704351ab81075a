Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Collections.Generic

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' CompProductWiseSaleReportArea_G270218 at state level: one row per saleable product and, for
    ''' each month from cdt1 to cdt2, the quantity and amount sold to the parties of the states in
    ''' form11val (a comma list of state numbers). P_RTYPE 1 reads sales, 2 transfer-outs and 3 both.
    ''' </summary>
    Public Sub CompProductWiseSaleReportState(ByVal Form11 As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Object, ByVal form11val As Object, ByVal LoginOperator As String)
        ' A failing step is skipped rather than ending the report, so a cell whose query fails
        ' keeps the zero set for it before the query.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim con As New ADODB.Connection
        con.Open(constring)
        Dim rssql As New ADODB.Recordset
        Dim rssql1 As New ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim prm As List(Of Object)
        Dim q, sList As String
        Dim i, j, y As Integer
        Dim date1, date2, mth1, mth2 As Date
        Dim pno As Object
        Dim qty, amt, monthsale, totalsale As Double
        ' The count only sizes the grid. The second query supplies the product rows, read in the
        ' same pass for every month.
        rssql.Open("select count(*) as pcount from product where saleable=true", con, ADODB.CursorTypeEnum.adOpenStatic)
        rssql1.Open("select product.* from product where saleable=true", con, ADODB.CursorTypeEnum.adOpenStatic)
        ' Month stepping starts on the first day of cdt1's month, so each month the range touches
        ' gets a pair of columns.
        date1 = New Date(cdt1.Year, cdt1.Month, 1)
        date2 = cdt2
        y = 2
        mth1 = date1
        ' Two fixed columns plus two per month. For 15 Jan to 10 Mar the loop runs for Jan, Feb
        ' and Mar, giving y = 8. The data loop below uses the same test, so the columns and passes
        ' stay aligned.
        Do While mth1 <= date2
            y = y + 2
            mth1 = mth1.AddMonths(1)
        Loop
        Form11.Text = "Monthly Comparison For State"
        Form11.Label3.Text = "Monthly Comparison  From " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")

        ' Five spare rows cover the header and the month totals. With 10 products, rows 1–10 hold
        ' products and the totals land in row 13, inside the 15 rows.
        Form11.MSHFlexGrid1.Rows = rssql.Fields("pCount").Value + 5
        Form11.MSHFlexGrid1.set_Cols(y)
        Form11.MSHFlexGrid1.FixedCols = 2
        Form11.MSHFlexGrid1.set_TextMatrix(0, 0, "Product No.")
        Form11.MSHFlexGrid1.set_TextMatrix(0, 1, "Product Name")
        mth1 = date1
        ' Each month gets a quantity column headed by the month name and an amount column beside
        ' it. For the Jan–Mar case these are columns 2–3, 4–5 and 6–7.
        For i = 2 To y - 1 Step 2
            Form11.MSHFlexGrid1.set_TextMatrix(0, i, UCase(Format(mth1, "MMM yyyy")))
            Form11.MSHFlexGrid1.set_TextMatrix(0, i + 1, "Amount")
            Form11.MSHFlexGrid1.set_ColAlignment(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            Form11.MSHFlexGrid1.set_ColAlignment(i + 1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            Form11.MSHFlexGrid1.set_ColWidth(i, 1200)
            Form11.MSHFlexGrid1.set_ColWidth(i + 1, 1200)
            mth1 = mth1.AddMonths(1)
        Next i
        Form11.MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        Form11.MSHFlexGrid1.set_ColWidth(0, 1200)
        Form11.MSHFlexGrid1.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        Form11.MSHFlexGrid1.set_ColWidth(1, 3000)
        ' j is the current month's quantity column; its amount column is j + 1.
        j = 2
        While date1 <= date2
            ' A month listed in fyeardetail runs over the period SearchFdate leaves in Module1; any
            ' other month runs from its first to its last day.
            If SearchFdate(date1, con) = 0 Then
                ReturnDate(date1, mth1, mth2)
            Else
                mth1 = Module1.cdt1
                mth2 = Module1.cdt2
            End If
            ' Both totals restart for each month, and i restarts at the first product row.
            monthsale = 0 : totalsale = 0 : i = 1
            ' The product recordset is rewound so that every month walks the products in the same
            ' order and row i stays on the same product.
            If rssql1.RecordCount > 0 Then rssql1.MoveFirst()
            Do Until rssql1.EOF
                pno = rssql1.Fields("pno1").Value
                qty = 0
                amt = 0
                ' Type 1 leaves out the transfer-outs and type 2 the sales; UNION ALL adds the two.
                prm = New List(Of Object)
                ' Values go into prm in the order their question marks appear: the two dates, the
                ' state list, then the product. With type 3 the second query appends a second full
                ' set after the first.
                q = ""
                If P_RTYPE = 1 Or P_RTYPE = 3 Then
                    prm.Add(mth1) : prm.Add(mth2)
                    sList = AsmInListPlaceholders(form11val, prm)
                    prm.Add(pno)
                    q = "select sum(quantity) as ss1, sum((quantity*rate)-discount) as ss11 from saledetail where invno in (select sale.invno from sale where ((invdate between ? and ?) and pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano in (select area.areano from area where stateno in (" & sList & ")))))) and pno1 = ?"
                End If
                If P_RTYPE = 2 Or P_RTYPE = 3 Then
                    prm.Add(mth1) : prm.Add(mth2)
                    sList = AsmInListPlaceholders(form11val, prm)
                    prm.Add(pno)
                    If q <> "" Then q = q & " union all "
                    q = q & "select sum(quantity) as ss1, sum((quantity*rate)-discount) as ss11 from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between ? and ?) and pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano in (select area.areano from area where stateno in (" & sList & ")))))) and pno1 = ?"
                End If
                If q <> "" Then
                    ' The outer sum adds the sale and transfer-out halves. For example, 5 units
                    ' sold and 3 transferred give 8.
                    rs = AsmOpenStaticRecordset(con, "select sum(ss1) as ss, sum(ss11) as sss from ( " & q & " )", prm)
                    ' A null sum, where no rows match, leaves the zero set before the query.
                    If Not IsDBNull(rs.Fields("ss").Value) Then qty = rs.Fields("ss").Value
                    If Not IsDBNull(rs.Fields("sss").Value) Then amt = rs.Fields("sss").Value
                    rs.Close()
                End If
                ' Number and name are written only on the first month's pass.
                If j = 2 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(i, 0, Str(pno))
                    Form11.MSHFlexGrid1.set_TextMatrix(i, 1, rssql1.Fields("pname").Value)
                End If
                ' Zero or negative values show as 0 and are left out of the month totals.
                If qty > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(i, j, qty)
                    monthsale = monthsale + qty
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(i, j, 0)
                End If
                If amt > 0 Then
                    Form11.MSHFlexGrid1.set_TextMatrix(i, j + 1, Format(amt, "########0.00"))
                    totalsale = totalsale + amt
                Else
                    Form11.MSHFlexGrid1.set_TextMatrix(i, j + 1, 0)
                End If
                i = i + 1
                rssql1.MoveNext()
            Loop
            ' After the loop, i is one past the last product, so the totals sit two rows below it.
            ' With 10 products, i is 11 and the totals go in row 13.
            Form11.MSHFlexGrid1.set_TextMatrix(i + 2, j, monthsale)
            Form11.MSHFlexGrid1.set_TextMatrix(i + 2, j + 1, Format(totalsale, "########0.00"))
            j = j + 2
            date1 = date1.AddMonths(1)
        End While
        ' The form is shown only once every month has been filled.
        Form11.Show()
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        ' The recordsets were opened on this connection, so closing it ends the report's database
        ' work.
        con.Close()
    End Sub
End Class

' Builds a product-by-product performance grid for one ASM over a date range from a database
' reached through ADODB. The method walks the product table in pno1 order and runs four lookups
' for each product. The first is the summed target quantity. The others read sale, credit and
' inventory detail lines for parties shared to the ASM's MSRs, and weight each line by that
' party's msrper percentage. Each product's figures go into its grid row and into running totals,
' which fill the closing TOTAL row. A progress bar opened on the first product is checked between
' steps, and a True reply from it ends the run early with the connection closed.
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with one row per product and a yellow TOTAL row, then logs the
    ''' run. Each row holds the target and the share-weighted sale, credit and stock for the ASM
    ''' given as asmn between cdt1 and cdt2. myform is late-bound and must expose Label3, Combo1
    ''' and MSHFlexGrid1.
    ''' </summary>
    Public Sub SalesAnalysisAsmProduct(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal asmn As Object, ByVal loginoperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")


        ' With errors resumed, any failing field read, such as an empty recordset or a Null value,
        ' skips only that statement. Later lines then work with whatever value the variable
        ' already held.
        On Error Resume Next
        Dim rup
        Dim rupcur, count As Long, pcode As String, pname As String
        Dim rno As Integer, pno As Long, repno As String, reppname As String, rqnt As Double, routqty, rbilty, rmemoqty, rremark As String
        Dim ind As Long
        Dim dty1, dty2 As String
        ' gq1 to gq4 are the grand totals for target, sale, credit and stock, accumulated across
        ' all products.
        Dim gq1, totalg1, totalg2, gq2, gq3, gq4 As Double
        Dim fq1, fq2, fq3, fq4, fq5 As Double

        Dim objError As New clsPmsErrorLog
        Dim conrpt As New ADODB.Connection

        'Connection String of Report Conection
        conrpt.Open(constring)

        ' Every recordset shares the single connection conrpt, and all use static cursors, so
        ' RecordCount and AbsolutePosition are usable.
        Dim rs As New ADODB.Recordset, rs1 As New ADODB.Recordset, rs2 As New ADODB.Recordset, rs3 As New ADODB.Recordset, rs4 As New ADODB.Recordset, rs5 As New ADODB.Recordset, rs6 As New ADODB.Recordset
        Dim rs7 As New ADODB.Recordset, rsinv As New ADODB.Recordset, creditrs As New ADODB.Recordset, inventorymas As New ADODB.Recordset
        Dim rchd(6), rmk As String
        Dim rno1, rno4, rno2, rno3, rno5, rno6, totqty, ipname, rptname As String

        Dim totqty1, totqty2, totqty3, totqty4, totqty5, ginvqty As Double, stockh As Double
        Dim icode As Long
        Dim i

        Dim iRow As Integer

        If rup = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If


        ' Label3 is rebuilt with its own font name and size so that only the style changes to
        ' bold.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| MSR Performance for Monthly ||"
        ' The on-screen heading uses dd/MM/yy, while the SQL below formats the same dates as
        ' MM-dd-yyyy.
        myform.Label3.Text = "Product Wise Overall Performance From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        Dim reportform As Object = myform
        Dim cmbtext As String = myform.Combo1.text
        ' Scans Combo1's text from the end and stops at the last space. i is left at that
        ' position, or 0 when the text has no space.
        For i = Len(cmbtext) To 1 Step -1
            If Mid(cmbtext, i, 1) = " " Then
                Exit For
            End If
        Next


        rs5 = Nothing
        rs5 = New ADODB.Recordset
        rs5.Open("select * from product", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' An empty product table closes the connection and leaves before any grid setup happens.
        If rs5.RecordCount > 0 Then rs5.MoveFirst() Else conrpt.Close() : Exit Sub

        gq1 = 0
        gq2 = 0
        gq3 = 0
        gq4 = 0

        rchd(1) = "NO"
        rchd(2) = "PRODUCT NAME"
        rchd(3) = "TARGET"
        rchd(4) = "SALE"
        rchd(5) = "CREDIT"
        rchd(6) = "STOCK H"

        ' Row 0 is the fixed header, and product rows start at 1. The grid begins with three rows
        ' and grows by one after each product.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.FixedROWs = 1

        ' rchd is filled from index 1, so header column c takes rchd(c + 1).
        For iRow = 1 To 6
            myform.MSHFlexGrid1.set_TextMatrix(0, iRow - 1, rchd(iRow))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1100)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1200)

        ' The name columns 0 and 1 share one alignment code, and the numeric columns 2 to 5 share
        ' another. The fixed header row repeats the same pattern below.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)


        iRow = 1

        rs = Nothing
        rs = New ADODB.Recordset
        ' This ordered read drives the report, so grid rows appear in pno1 order.
        rs.Open("select product.* from product order by pno1", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rs.RecordCount > 0 Then rs.MoveFirst()


        While (rs.EOF = False)
            Dim target As Double, msr_mgr_per As Double
            Dim total_amount As Double, party_msr_per As Double

            ' AbsolutePosition is 1-based here, so ind equals 1 only for the first product, and
            ' the progress bar is opened once.
            rno = rs.AbsolutePosition
            ind = rno

            rptname = "msr performance copy/Performance for Monthly From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")

            If Val(ind) = 1 Then JK_ShowProgressbar("MSR Performance for Monthly Report", "Preparing...", myform, 0, 0, "")

            ' pno is the key used by all four queries below. Str pads a positive number with a
            ' leading space, and LTrim removes it before the value goes into the SQL.
            pno = rs.Fields("pno1").Value

            'target
            Dim targetsql As String = "select sum(quantity) as tqty from targetdetail where targetno in (select target.targetno from target where (targetmonth between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "# and msrno in(select msr.msrno from msr where asmno=" & VB.LTrim(VB.RTrim(Str(asmn))) & "))) and pno=" & VB.LTrim(VB.RTrim(Str(pno))) & " group by pno"
            rs1 = Nothing
            rs1 = New ADODB.Recordset
            ' The date literals are cdt1 and cdt2 formatted as #MM-dd-yyyy#.
            rs1.Open(targetsql, conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            myform.MSHFlexGrid1.set_TextMatrix(iRow, 0, rs.Fields("pno1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, rs.Fields("pname").Value)

            target = 0
            ' When no target rows exist, reading tqty fails and is skipped, so the reset on the
            ' line above keeps target at 0 rather than the previous product's value.
            target = rs1.Fields("tqty").Value
            ' The total is updated before the sign test, so a negative sum still counts in gq1
            ' even though its cell shows 0.
            gq1 = gq1 + target

            If target > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 2, rs1.Fields("tqty").Value)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 2, 0)
            End If


            party_msr_per = 0

            rs4 = Nothing
            rs4 = New ADODB.Recordset
            ' Selects sale detail lines for this product on invoices dated in range. Each
            ' invoice's party must appear in partysharedetail under an MSR of this ASM, with a
            ' share dated in the same range.
            rs4.Open("select saledetail.* from saledetail where invno in (select sale.invno from sale where (invdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in(select msr.msrno from msr where asmno = " & VB.LTrim(VB.RTrim(Str(asmn))) & ") and sno in (select partyshare.sno from partyshare where sdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#) order by [partycode]) and pno1=" & VB.LTrim(VB.RTrim(Str(pno))) & " order by [invdate])", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If rs4.RecordCount > 0 Then rs4.MoveFirst()

            While (rs4.EOF = False)

                rs7 = Nothing
                rs7 = New ADODB.Recordset
                ' Re-reads the invoice header to find the party code that the detail line belongs
                ' to.
                rs7.Open("select * from sale where invno=" & rs4.Fields("invno").Value, conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                pcode = rs7.Fields("pcode").Value

                rs3 = Nothing
                rs3 = New ADODB.Recordset
                ' Fetches that party's share row for the ASM's MSRs. Only the current, first row's
                ' msrper is read below.
                rs3.Open("select partysharedetail.* from partysharedetail where msrno in(select msr.msrno from msr where asmno= " & VB.LTrim(VB.RTrim(Str(asmn))) & ") and partycode = " & VB.LTrim(VB.RTrim(Str(pcode))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#)", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' Example: with msrper 40 and a line quantity of 25, the line adds 0.40 × 25 = 10.
                ' If no share row is found, the statement fails and the line adds nothing.
                party_msr_per = party_msr_per + (rs3.Fields("msrper").Value / 100) * rs4.Fields("quantity").Value

                rs4.MoveNext()
            End While


            ' A True reply ends the run here. The grid keeps the rows filled so far, and no TOTAL
            ' row is written.
            If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub

            gq2 = gq2 + party_msr_per

            If party_msr_per > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 3, party_msr_per)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 3, 0)
            End If

            If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub

            total_amount = 0

            rs4 = Nothing
            rs4 = New ADODB.Recordset
            ' Uses the same party and share filters as the sale query, applied to credit notes
            ' dated in range and matched on pno1.
            rs4.Open("select creditdetail.* from creditdetail where creditno in (select credit.creditno from credit where (creditdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in(select msr.msrno from msr where asmno= " & VB.LTrim(VB.RTrim(Str(asmn))) & ") and sno in (select partyshare.sno from partyshare where sdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#) order by [partycode]) and pno1=" & VB.LTrim(VB.RTrim(Str(pno))) & " order by [creditdate])", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If rs4.RecordCount > 0 Then rs4.MoveFirst()



            While (rs4.EOF = False)

                If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub


                creditrs = Nothing
                creditrs = New ADODB.Recordset
                creditrs.Open("select * from credit where creditno=" & rs4.Fields("creditno").Value, conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                pcode = creditrs.Fields("pcode").Value


                rs3 = Nothing
                rs3 = New ADODB.Recordset
                rs3.Open("select partysharedetail.* from partysharedetail where msrno in(select msr.msrno from msr where asmno= " & VB.LTrim(VB.RTrim(Str(asmn))) & ") and partycode = " & VB.LTrim(VB.RTrim(Str(pcode))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#)", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


                ' Credit lines are weighted by msrper exactly like sales, with the party taken
                ' from the credit header.
                total_amount = total_amount + (rs3.Fields("msrper").Value / 100) * rs4.Fields("quantity").Value


                rs4.MoveNext()
            End While

            If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub

            ' rs4 is closed and released between queries so the next block starts with a fresh
            ' recordset.
            If IsNothing(rs4) = False Then
                If rs4.State = 1 Then rs4.Close()
                rs4 = Nothing
            End If

            gq3 = gq3 + total_amount

            If total_amount > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 4, total_amount)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 4, 0)

            End If

            If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub

            fq4 = 0

            rs4 = Nothing
            rs4 = New ADODB.Recordset
            ' Inventory detail keys the product by pno, not pno1, and filters the inventory header
            ' by dateofinventory.
            rs4.Open("select inventorydetail.* from inventorydetail where inventoryno in (select inventory.inventoryno from inventory where (dateofinventory between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in(select msr.msrno from msr where asmno= " & VB.LTrim(VB.RTrim(Str(asmn))) & ") and sno in (select partyshare.sno from partyshare where sdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#) order by [partycode]) and pno=" & VB.LTrim(VB.RTrim(Str(pno))) & " order by [dateofinventory])", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If rs4.RecordCount > 0 Then rs4.MoveFirst()

            While (rs4.EOF = False)

                If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub

                inventorymas = Nothing
                inventorymas = New ADODB.Recordset
                inventorymas.Open("select * from inventory where inventoryno=" & rs4.Fields("inventoryno").Value, conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                pcode = inventorymas.Fields("pcode").Value

                rs3 = Nothing
                rs3 = New ADODB.Recordset
                rs3.Open("select partysharedetail.* from partysharedetail where msrno in(select msr.msrno from msr where asmno= " & VB.LTrim(VB.RTrim(Str(asmn))) & ") and partycode = " & VB.LTrim(VB.RTrim(Str(pcode))) & " and sno in (select partyshare.sno from partyshare where sdate between #" & VB.Format(cdt1, "MM-dd-yyyy") & "# and #" & VB.Format(cdt2, "MM-dd-yyyy") & "#)", conrpt, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


                ' The stock figure is the share-weighted sum of inventory quantities. It is reset
                ' per product at fq4 = 0.
                fq4 = fq4 + (rs3.Fields("msrper").Value / 100) * rs4.Fields("quantity").Value


                rs4.MoveNext()
            End While

            If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub


            If IsNothing(inventorymas) = False Then
                If inventorymas.State = 1 Then inventorymas.Close()
                inventorymas = Nothing
            End If
            If IsNothing(rs4) = False Then
                If rs4.State = 1 Then rs4.Close()
                rs4 = Nothing
            End If

            gq4 = gq4 + fq4

            If fq4 > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 5, fq4)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(iRow, 5, 0)
            End If

            iRow = iRow + 1

            ' The grid grows by exactly one row per product, keeping one spare row below the last
            ' product.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            rs.MoveNext()
        End While

        ' A final check lets a True reply stop the run before the totals are written.
        If JK_ReSetProgressbar("MSR Performance for Monthly Report", "Preparing...", 0, 0, "", -1) = True Then conrpt.Close() : Exit Sub

        JK_CloseProgressbar()
        ' rs1 holds the last product's target query and is released only once the loop is done.
        If IsNothing(rs1) = False Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        If IsNothing(rs5) = False Then
            If rs5.State = 1 Then rs5.Close()
            rs5 = Nothing
        End If

        ' Example with two products: they fill rows 1 and 2 and leave the grid at 5 rows. iRow
        ' becomes 4 and the grid 6 rows, so row 3 stays blank above the TOTAL row.
        iRow = iRow + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' CellBackColor paints the current cell, so row and col are set before each yellow fill.
        myform.MSHFlexGrid1.row = iRow
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(iRow, 1, "TOTAL : ")

        myform.MSHFlexGrid1.row = iRow
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(iRow, 2, gq1)

        myform.MSHFlexGrid1.row = iRow
        myform.MSHFlexGrid1.col = 3
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(iRow, 3, gq2)

        myform.MSHFlexGrid1.row = iRow
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(iRow, 4, gq3)

        myform.MSHFlexGrid1.row = iRow
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(iRow, 5, gq4)

        JK_CloseProgressbar()

        ' Logs the form caption and the heading, cut by Mid to its first 200 characters, against
        ' the connection string and the operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)

        reportform = Nothing
        ' The connection is closed after logging, and the recordset variables are released before
        ' a forced collection.
        conrpt.Close()
        rs = Nothing
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        rs4 = Nothing
        rs5 = Nothing
        rs6 = Nothing
        rs7 = Nothing
        creditrs = Nothing
        inventorymas = Nothing
        GC.Collect()
    End Sub

End Class

Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Group wise projection: the target quantities of each product of the groups in P_TGroup
    ''' ('A','B'), month by month from cdt1 to cdt2, valued at the product rate P_RateCol (an
    ''' aggregate such as First(Product.Salerate)), with a row total, group totals and a grand total.
    ''' P_TLblno limits the products to those categories.
    ''' </summary>
    Public Sub Sk_PROJECTIONREPORT_100210(ByVal Form11 As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As Object, ByVal p_Dt2 As Object, _
                   ByVal P_TLblno As Object, ByVal P_RateCol As Object, ByVal P_LevelCnt As Object, ByVal P_TGroup As Object, ByVal LoginOperator As String)
        ' A failing statement is skipped and the next one runs, so the grid keeps whatever was
        ' written before any failure.
        On Error Resume Next
        Dim clsErrorLog As New clsPmsErrorLog
        Dim dbcon As New ADODB.Connection
        dbcon.Open(constring)
        Dim rs As ADODB.Recordset
        Dim prm As New List(Of Object)
        ' Counts calendar months inclusively. Mar to May gives DateDiff 2, plus 1, so 3 months.
        Dim nMonth As Integer = DateDiff("m", cdt1, cdt2) + 1
        Dim months(nMonth - 1) As String
        ' Index nMonth of the total arrays holds the row total.
        Dim grpQ(nMonth) As Double, grpA(nMonth) As Double, totQ(nMonth) As Double, totA(nMonth) As Double
        Dim curGrp As String = Nothing, curProd As String = Nothing
        Dim IRow As Integer, col As Integer, m As Integer, nProd As Integer, nGrp As Integer
        Dim qty As Double, rate As Double

        Form11.Label3.Font = New Font(Form11.Label3.Font.Name.ToString, Form11.Label3.Font.Size, FontStyle.Bold)
        Form11.Text = "|| Group Wise Projection Report ||"
        Form11.Label3.Text = "Group Wise Projection Report From : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
        Form11.MSHFlexGrid1.Clear()
        Form11.MSHFlexGrid1.Rows = 2
        ' Each month gets a quantity and amount column pair after the name and rate columns, plus
        ' one pair for the totals. For 3 months that is 2*3+4 = 10 columns.
        Form11.MSHFlexGrid1.set_Cols(2 * nMonth + 4)
        Form11.MSHFlexGrid1.set_TextMatrix(0, 0, "GROUP / PRODUCT")
        Form11.MSHFlexGrid1.set_ColWidth(0, 3000)
        Form11.MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        Form11.MSHFlexGrid1.set_TextMatrix(0, 1, "RATE")
        Form11.MSHFlexGrid1.set_ColWidth(1, 1200)
        Form11.MSHFlexGrid1.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        ' The loop runs nMonth+1 times, and the last pass writes the TOTAL pair. col = 2+2*m, so
        ' m=0 uses columns 2 and 3, and m=3 of a 3-month range uses 8 and 9.
        For m = 0 To nMonth
            col = 2 + 2 * m
            ' Labels are stored upper-cased in "MMM yy" form so the lookup of each record's SMonth
            ' below finds its matching index.
            If m < nMonth Then months(m) = UCase(Format(DateAdd("m", m, cdt1), "MMM yy"))
            Form11.MSHFlexGrid1.set_TextMatrix(0, col, If(m < nMonth, months(m), "TOTAL") & "(Q)")
            Form11.MSHFlexGrid1.set_TextMatrix(0, col + 1, "AMT")
            For c As Integer = col To col + 1
                Form11.MSHFlexGrid1.set_ColWidth(c, 1500)
                Form11.MSHFlexGrid1.set_ColAlignment(c, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
                Form11.MSHFlexGrid1.set_ColAlignmentFixed(c, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            Next
        Next

        ' The two dates fill the Between placeholders in that order, and prm goes to
        ' SK_ProdCondition after them, so anything it adds follows the dates.
        prm.Add(cdt1)
        prm.Add(cdt2)
        ' Sorting by group, then product, keeps each product's month rows together inside its
        ' group, which the break checks in the loop depend on.
        rs = AsmOpenStaticRecordset(dbcon, "Select Product.Groupname As Grp, Product.Pname As Product, Format(Target.Targetmonth,'MMM yy') As SMonth, Sum(Targetdetail.Quantity) As Qty, " & P_RateCol & " As Rate " & _
                                    "From (Target Inner Join Targetdetail On Target.Targetno = Targetdetail.Targetno) Inner Join Product On Targetdetail.Pno = Product.Pno1 " & _
                                    "Where Target.Targetmonth Between ? And ?" & SK_ProdCondition(P_TLblno, P_TGroup, prm) & _
                                    " Group By Product.Groupname, Product.Pname, Format(Target.Targetmonth,'MMM yy') Order By Product.Groupname, Product.Pname", prm)
        Do While Not rs.EOF
            ' On a group change, the previous group's total row is written only if that group had
            ' two or more products. A lone product row already shows the same figures.
            If rs.Fields("Grp").Value & "" <> curGrp Then
                If nProd > 1 Then SK_PutProjectionTotal(Form11.MSHFlexGrid1, "GROUP TOTAL", grpQ, grpA)
                grpQ = New Double(nMonth) {}
                grpA = New Double(nMonth) {}
                nProd = 0
                nGrp = nGrp + 1
                curGrp = rs.Fields("Grp").Value & ""
                ' Clearing curProd makes the first product of the new group start a fresh row.
                curProd = Nothing
                IRow = Form11.MSHFlexGrid1.Rows
                Form11.MSHFlexGrid1.Rows = IRow + 1
                Form11.MSHFlexGrid1.set_TextMatrix(IRow, 0, curGrp)
                Form11.MSHFlexGrid1.Row = IRow
                Form11.MSHFlexGrid1.Col = 0
                Form11.MSHFlexGrid1.CellBackColor = Color.Yellow
            End If
            If rs.Fields("Product").Value & "" <> curProd Then
                curProd = rs.Fields("Product").Value & ""
                ' Rate is read once per product, from that product's first month row, and used for
                ' every month of that product.
                rate = Val(rs.Fields("Rate").Value & "")
                nProd = nProd + 1
                IRow = Form11.MSHFlexGrid1.Rows
                Form11.MSHFlexGrid1.Rows = IRow + 1
                Form11.MSHFlexGrid1.set_TextMatrix(IRow, 0, curProd)
                Form11.MSHFlexGrid1.set_TextMatrix(IRow, 1, Format(rate, "########0.00"))
            End If
            ' Gives -1 for a month outside the header list, and that record adds nothing.
            m = Array.IndexOf(months, UCase(rs.Fields("SMonth").Value & ""))
            If m >= 0 Then
                qty = Val(rs.Fields("Qty").Value & "")
                ' Adds to month pair m and to the total pair at nMonth. Qty 10 at rate 2.5 in the
                ' second month adds 10 to column 4 and 25 to column 5, and the same to the total
                ' columns.
                For Each i As Integer In New Integer() {m, nMonth}
                    col = 2 + 2 * i
                    ' Cells are read back through Val, so an empty cell counts as 0 and repeated
                    ' rows for one cell accumulate.
                    Form11.MSHFlexGrid1.set_TextMatrix(IRow, col, Val(Form11.MSHFlexGrid1.get_TextMatrix(IRow, col)) + qty)
                    Form11.MSHFlexGrid1.set_TextMatrix(IRow, col + 1, Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(IRow, col + 1)) + qty * rate, "########0.00"))
                    grpQ(i) = grpQ(i) + qty
                    grpA(i) = grpA(i) + qty * rate
                    totQ(i) = totQ(i) + qty
                    totA(i) = totA(i) + qty * rate
                Next
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        ' The last group has no following group to trigger its total, so it is written here.
        If nProd > 1 Then SK_PutProjectionTotal(Form11.MSHFlexGrid1, "GROUP TOTAL", grpQ, grpA)
        ' A grand total appears only for two or more groups, after one blank spacer row.
        If nGrp > 1 Then
            Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
            SK_PutProjectionTotal(Form11.MSHFlexGrid1, "G TOTAL : ", totQ, totA)
        End If

        ' Adds a trailing blank row, then fixes row 0 as the header and puts the cursor on the
        ' first data row.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        Form11.MSHFlexGrid1.FixedRows = 1
        Form11.MSHFlexGrid1.Row = 1
        Form11.MSHFlexGrid1.Col = 0
        Form11.Show()
        ' The heading is cut to 200 characters for the log.
        WriteUserlog(Form11.Text, Mid(Form11.Label3.Text, 1, 200), constring, LoginOperator)
        dbcon.Close()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Appends a bold total row: quantity and amount of each month, the last pair the row total.
    ''' </summary>
    Private Sub SK_PutProjectionTotal(ByVal grid As Object, ByVal P_Caption As String, ByVal q() As Double, ByVal a() As Double)
        ' The row is appended at the current end. UBound(q) is nMonth, so nMonth+1 pairs are
        ' written, the last into the TOTAL columns.
        Dim IRow As Integer = grid.Rows
        grid.Rows = IRow + 1
        grid.set_TextMatrix(IRow, 0, P_Caption)
        grid.Row = IRow
        grid.Col = 0
        ' Row and Col select only the caption cell, so only that cell turns bold.
        grid.CellFontBold = True
        For i As Integer = 0 To UBound(q)
            grid.set_TextMatrix(IRow, 2 + 2 * i, q(i))
            grid.set_TextMatrix(IRow, 3 + 2 * i, Format(a(i), "########0.00"))
        Next
    End Sub

End Class

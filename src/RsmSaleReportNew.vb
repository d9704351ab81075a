Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds one row per product with a quantity and amount column pair for each ASM under the
    ''' RSMs in rsmn, then per-product totals and a yellow G TOTAL row. rsmn is placed straight into
    ''' the SQL as a comma list.
    ''' </summary>
    Public Sub RsmSaleReportNew(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal rsmn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Each failing statement is skipped and the next one runs, so a failed query or grid call
        ' does not stop the report.
        On Error Resume Next
        Dim ErrLog As New clsPmsErrorLog
        Dim Mystr As String
        Dim Rst As ADODB.Recordset
        Dim Rst1 As ADODB.Recordset
        Dim Rst2 As ADODB.Recordset
        Dim y As Double
        Dim i As Integer, J As Integer
        Dim i1 As Integer
        Dim j1 As Integer
        Dim k As Integer
        Dim k1 As Integer
        Dim s As String, s2 As String
        Dim hn As Integer
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim findrecord As String
        Dim i2 As Integer
        Dim n As Long, n1 As Long
        n1 = 0.0#
        Dim p_no As String
        Dim ss1 As String, ss2 As String
        Dim m As Double
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim cc As Integer, cc1 As Integer
        Dim cols As Integer
        Dim tn(50) As String
        Dim qt(100) As Object
        Dim cq As Double, ct As Double, tq As Double, ta As Double, htq As Double, ha As Double, hta As Double
        Dim z, z1, z2 As Integer

        Mystr = "select asm.* from asm where rsmno in  (" & rsmn & ")"
        i1 = 0
        rs1 = Nothing
        rs1 = New ADODB.Recordset
        rs1.Open(Mystr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' y counts the ASMs by walking the set. It sizes the arrays and the grid at two columns
        ' per ASM plus four.
        y = 0
        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        Do While Not rs1.EOF
            y = y + 1
            rs1.MoveNext()
        Loop
        ' tn uses indexes 1 to 2y+4 for headers. qt is indexed by grid column (0 to 2y+3) and
        ' holds the column totals.
        ReDim qt(2 * y + 4)
        ReDim tn(2 * y + 4)
        n1 = 0.0#
        cc1 = 1
        ' tn(k) is the header of grid column k-1. For ASMs A and B (y = 2), the eight columns are
        ' P No, PRODUCT NAME, A, AMT, B, AMT, T QTY, T AMT.
        tn(cc1) = "P No"
        cc1 = cc1 + 1
        tn(cc1) = "PRODUCT NAME"
        cc1 = cc1 + 1
        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        Do While Not rs1.EOF
            tn(cc1) = rs1.Fields("asmname").Value
            cc1 = cc1 + 1
            tn(cc1) = "AMT"
            cc1 = cc1 + 1
            rs1.MoveNext()
        Loop

        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If

        tn(cc1) = "T QTY"
        cc1 = cc1 + 1
        tn(cc1) = "T AMT"
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.Cols = 2 * y + 4
        myform.MSHFlexGrid1.fixedrows = 1
        For cc = 1 To (2 * y + 3) + 1
            myform.MSHFlexGrid1.TextMatrix(0, cc - 1) = tn(cc)
            myform.MSHFlexGrid1.ColWidth(cc - 1) = 800
        Next
        myform.MSHFlexGrid1.ColWidth(1) = 2500
        ' The inner increment plus Next moves cc two at a time, so each pass right-aligns one
        ' quantity column and the amount column beside it.
        For cc = 2 To (2 * y + 3)
            myform.MSHFlexGrid1.ColAlignment(cc) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(cc) = 7
            myform.MSHFlexGrid1.ColAlignment(cc + 1) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(cc + 1) = 7
            cc = cc + 1
        Next
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(0) = 1
        myform.MSHFlexGrid1.ColAlignment(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(7) = 7
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Sale Report Of RSM By ASM"
        myform.Label3.Text = "Comparison Of Sale Report Of ASM By RSM  From: " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        y = 0
        i = 1
        j = 2
        ' The form is shown or hidden before any product row is added.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Mystr = "select pno1 ,pname from product"
        Rst = Nothing
        Rst = New ADODB.Recordset
        Rst.Open(Mystr, cn, ADODB.CursorTypeEnum.adOpenStatic)
        If Rst.RecordCount > 0 Then Rst.MoveFirst()
        cc = 1
        k1 = 0

        n1 = Rst.RecordCount
        Do While Not Rst.EOF
            If letterformat = 0 Then
                hn = Rst.AbsolutePosition
                n = hn
                Mystr = "Sale Report Of RSM By ASM From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' The first product opens the progress display and later ones poll it. A True
                ' answer closes and exits, so no total row or user-log entry is written.
                If (Val((n)) = 1) Then
                    i2 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", Mystr)
                ElseIf SK_ModGlobal.pmsProcessStatus(i2, "") = True Then
                    If Rst.State = 1 Then Rst.Close()
                    cn.Close()
                    Exit Sub
                End If
                findrecord = "Gathering Information....."

            End If
            myform.MSHFlexGrid1.TextMatrix(cc, 0) = Rst.Fields("pno1").Value
            myform.MSHFlexGrid1.TextMatrix(cc, 1) = Rst.Fields("pname").Value
            ' tq counts the products for the G TOTAL label.
            tq = tq + 1
            k1 = 2
            ' cols is also stepped inside the body, so each pass handles an ASM's quantity column
            ' and the amount column to its right. With y = 2 the passes start at 2, 4 and 6. The
            ' last pass reads the T QTY header, which names no ASM, so it writes 0.00 into both
            ' total columns until the row totals below replace them.
            For cols = 2 To myform.MSHFlexGrid1.Cols - 2
                ss1 = "'"
                ' The ASM is identified by its header text, with apostrophes doubled so a name
                ' containing one stays a single SQL string.
                ss2 = myform.MSHFlexGrid1.TextMatrix(0, cols)
                s2 = ss1 & Replace(ss2, "'", "''") & "'"
                p_no = Rst.Fields("pno1").Value
                ' Each share row for the sale's party scales the line by msrper percent. For
                ' example, 10 units at rate 5 with msrper 40 give QTY 4 and AMT 20. The dates go
                ' between # delimiters as passed in.
                Mystr = " SELECT SUM(SALEDETAIL.quantity* partysharedetail.msrper/100) AS QTY," & _
                    "SUM(SALEDETAIL.rate*SALEDETAIL.quantity*partysharedetail.msrper/100) AS AMT" & _
                    " FROM (((SALEDETAIL LEFT JOIN SALE ON SALE.invno=SALEDETAIL.invno)LEFT JOIN partysharedetail ON SALE.pcode=partysharedetail.partycode)" & _
                    " LEFT JOIN msr ON partysharedetail.msrno=msr.msrno) LEFT JOIN asm ON msr.asmno=asm.asmno WHERE asm.asmname IN (" & s2 & ") AND SALEDETAIL.pno1 IN (" & p_no & ") and sale.invdate  between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                rs2 = Nothing
                rs2 = New ADODB.Recordset
                rs2.Open(Mystr, cn, ADODB.CursorTypeEnum.adOpenStatic)
                If rs2.RecordCount > 0 Then rs2.MoveFirst()
                ' SUM over no matching rows gives Null, which is shown as 0.00 and kept out of
                ' every total.
                If Not IsDBNull(rs2.Fields("QTY").Value) Then
                    myform.MSHFlexGrid1.TextMatrix(cc, cols) = Format(rs2.Fields("QTY").Value, "########0.00")
                    ' qt(cols) gathers this column's total for the G TOTAL row.
                    qt(cols) = qt(cols) + rs2.Fields("QTY").Value
                Else
                    myform.MSHFlexGrid1.TextMatrix(cc, cols) = "0.00"
                End If

                cols = cols + 1
                If Not IsDBNull(rs2.Fields("QTY").Value) Then
                    ' cq and ct hold this product's totals across ASMs. htq and hta hold the grand
                    ' totals.
                    cq = cq + rs2.Fields("QTY").Value
                    htq = htq + rs2.Fields("QTY").Value
                End If
                If Not IsDBNull(rs2.Fields("AMT").Value) Then
                    myform.MSHFlexGrid1.TextMatrix(cc, cols) = Format(rs2.Fields("AMT").Value, "########0.00")
                    qt(cols) = qt(cols) + rs2.Fields("AMT").Value
                Else
                    myform.MSHFlexGrid1.TextMatrix(cc, cols) = "0.00"
                End If
                If Not IsDBNull(rs2.Fields("AMT").Value) Then
                    ct = ct + rs2.Fields("AMT").Value
                    hta = hta + rs2.Fields("AMT").Value
                End If
                If Not IsNothing(rs2) Then
                    If rs2.State = 1 Then rs2.Close()
                    rs2 = Nothing
                End If
            Next

            ' The loop exits with cols equal to Cols, so with y = 2 cols becomes 8. Subtracting 2
            ' lands on column 6 (T QTY), and the next column is T AMT.
            cols = cols - 2
            myform.MSHFlexGrid1.TextMatrix(cc, cols) = Format(cq, "########0.00")
            cols = cols + 1
            myform.MSHFlexGrid1.TextMatrix(cc, cols) = Format(ct, "########0.00")
            ' One row is added per product. Rows starts at 4, so three products give rows 0 to 6,
            ' with data in rows 1 to 3.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            cc = cc + 1
            Rst.MoveNext()
            ' The per-product totals are reset after the row is written, so the next product
            ' starts from zero.
            cq = 0
            ct = 0
        Loop

        If Not IsNothing(Rst) Then
            If Rst.State = 1 Then Rst.Close()
            Rst = Nothing
        End If
        ' One blank row is left: after three products cc is 4, so G TOTAL goes in row 5.
        cc = cc + 1
        myform.MSHFlexGrid1.Row = cc
        myform.MSHFlexGrid1.Col = 1
        ' CellBackColor colours the cell at the current Row and Col, so both are set first. Only
        ' the label and the two grand-total cells turn yellow.
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(cc, 1) = "G TOTAL :" & tq
        ' This loop has no inner step, so it writes every column from 2 to Cols-2, including T
        ' QTY, which is written again below. The loop leaves cols at Cols-1, so cols - 1 is T QTY.
        For cols = 2 To myform.MSHFlexGrid1.Cols - 2
            myform.MSHFlexGrid1.Row = cc
            myform.MSHFlexGrid1.Col = cols
            myform.MSHFlexGrid1.TextMatrix(cc, cols) = Format(qt(cols), "########0.00")
        Next
        cols = cols - 1
        myform.MSHFlexGrid1.Row = cc
        myform.MSHFlexGrid1.Col = cols
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(cc, cols) = Format(htq, "########0.00")
        cols = cols + 1
        myform.MSHFlexGrid1.Row = cc
        myform.MSHFlexGrid1.Col = cols
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(cc, cols) = Format(hta, "########0.00")

        ' The user-log entry takes at most 200 characters of the title.
        SK_ModGlobal.pmsCloseProcess(i2)
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        Rst = Nothing
        rs2 = Nothing
        rs1 = Nothing
        GC.Collect()
    End Sub

End Class

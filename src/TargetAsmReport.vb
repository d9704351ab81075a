Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4
    Public Sub TargetAsmReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal M_ONTH As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim DaErr As New clsPmsErrorLog()
        Dim DaConn As New ADODB.Connection
        DaConn.Open(constring)
        ' Running totals for the product row being written. Da(0) adds up its quantities over all
        ' month columns and Da(1) adds up its amounts. Both are written to the two total columns
        ' and reset to 0 before the next product.
        Dim Da(2) As Double
        Dim sSql As String
        Dim i As Integer
        Dim k As Integer
        Dim P1 As String
        Dim Tr1 As String
        Dim Ser1 As Integer
        Dim Tr2 As String
        Dim RecCnt1, Koa As Long
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        ' Asm holds one running total per grid column for the current ASM block, and Grand adds up
        ' those block totals. Both are sized after the columns are known, so a grid column index
        ' is used directly as the array index.
        Dim Asm() As Double
        Dim Grand() As Double

        ' The grid is reset to the two fixed product columns. Each month found below adds two
        ' more, and the totals add a final pair.
        myform.MSHFlexGrid1.set_Cols(2)
        ' M_ONTH goes as it is into IN (...) and is compared with 'MMM-yy' text, so it must
        ' already hold quoted month texts. DISTINCT on the formatted month merges different dates
        ' of one month into one row. Sorting by the two-digit year and then the month number puts
        ' Dec-23 before Jan-24.
        sSql = "SELECT DISTINCT format([target].targetmonth,'MMM-yy') AS tmonth, format([target].targetmonth,'yy') AS ye, format([target].targetmonth,'MM') AS mo FROM ([target] left join msr on msr.msrno=[target].msrno) where FORMAT(targetmonth,'MMM-yy') in (" & M_ONTH & ") AND msr.asmNO IN (" & P_TPROD1 & ") GROUP BY targetmonth ORDER BY format([target].targetmonth,'yy'), format([target].targetmonth,'MM'), format([target].targetmonth,'MMM-yy')"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(sSql, DaConn, CursorTypeEnum.adOpenStatic)

        ' i has not been assigned yet, so it is still 0 here and the first header goes in column
        ' 0.
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "P NO")
        myform.MSHFlexGrid1.set_ColWidth(i, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "ASM / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(i, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(i, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        i = i + 1

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        ' Each month gets a quantity column headed by its name, followed by an AMT column. With 3
        ' months the grid ends with 2 + 6 + 2 = 10 columns and i ends at 10.
        Do While Not rs.EOF
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, rs.Fields("tmonth").Value)
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)

            i = i + 1

            myform.MSHFlexGrid1.set_TextMatrix(0, i, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            i = i + 1

            rs.MoveNext()
            k = k + 1
        Loop
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL QTY")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        i = i + 1

        myform.MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL AMT")
        myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 7)
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        i = i + 1

        ' With i at 10, the arrays get indexes 0 to 10. Only columns 2 to 9 are summed.
        ReDim Asm(i)
        ReDim Grand(i)

        ' The form is shown whatever letterformat is. Only the progress display below depends on
        ' it.
        myform.Show()

        k = 0

        With myform
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
            myform.Text = "Product Wise ASM Wise Target Report"
            myform.Label3.Text = "Product Wise ASM Wise Target Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

            ' One row per ASM that has targets in the chosen months. The rows are sorted by name,
            ' and each one becomes a block of grid rows.
            sSql = "SELECT DISTINCT asm.asmno, asm.asmname FROM (msr INNER JOIN asm ON msr.asmno = asm.asmno) INNER JOIN target ON msr.msrno = target.msrno where FORMAT(targetmonth,'MMM-yy') in (" & M_ONTH & ") and msr.asmno in(" & P_TPROD1 & ") ORDER BY asmNAME"

            rs2 = Nothing
            rs2 = New ADODB.Recordset
            rs2.Open(sSql, DaConn, CursorTypeEnum.adOpenStatic)

            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
            End If

            RecCnt1 = rs2.RecordCount
            ' k is the grid row being written. Row 1 stays blank before the first ASM heading.
            myform.MSHFlexGrid1.Rows += +1
            k = k + 1

            Do While Not rs2.EOF
                If letterformat = 0 Then
                    P1 = rs2.AbsolutePosition
                    Koa = P1
                    Tr1 = "ASM TARGET REPORT FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    'Starting Process
                    If Val(Koa) = 1 Then
                        Ser1 = pmsSetProcess("Please Wait !!! Preparing Report.....", Tr1)
                    Else
                        If pmsProcessStatus(Ser1, "") = True Then
                            rs.Close()
                            rs2.Close()
                            DaConn.Close()
                            Exit Sub
                        End If
                    End If
                    Tr2 = "Gathering Information....."
                End If

                ' These are the products targeted for this ASM in the chosen months. This list
                ' sets the product rows of the block.
                sSql = "SELECT DISTINCT product.pno1, product.pname " &
                       "FROM (product INNER JOIN (targetdetail INNER JOIN target ON targetdetail.targetno = target.targetno) " &
                       "ON product.pno1 = targetdetail.pno) " &
                       "INNER JOIN msr ON target.msrno = msr.msrno " &
                       "where FORMAT(targetmonth,'MMM-yy') in (" & M_ONTH & ") and msr.asmno in(" & rs2.Fields("asmNO").Value & ") ORDER BY pname"

                rs1 = Nothing
                rs1 = New ADODB.Recordset
                rs1.Open(sSql, DaConn, CursorTypeEnum.adOpenStatic)

                i = 0
                ' A yellow ASM name row is written only when the ASM has products. k then moves on
                ' to the row for the first product.
                If rs1.RecordCount > 0 Then
                    rs1.MoveFirst()
                    myform.MSHFlexGrid1.Rows += +1
                    k = k + 1
                    myform.MSHFlexGrid1.Row = k
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(k, 1, rs2.Fields("asmname").Value)
                    myform.MSHFlexGrid1.Rows += +1
                    k = k + 1

                End If

                Do While Not rs1.EOF
                    i = 0

                    myform.MSHFlexGrid1.set_TextMatrix(k, i, rs1.Fields("pno1").Value)
                    i = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(k, i, rs1.Fields("pname").Value)
                    i = i + 1

                    ' The month list is rewound for every product, so each product row fills the
                    ' month columns in the same order as the headers.
                    If rs.RecordCount > 0 Then
                        rs.MoveFirst()
                    End If
                    Do While Not rs.EOF
                        ' Sums the target quantity and amount of one product for one ASM in one
                        ' month. The month text is quoted here because it comes from the header
                        ' query.
                        sSql = "SELECT Sum(targetdetail.quantity) AS qty, Sum(targetdetail.amount) AS amt " &
                               "FROM (targetdetail RIGHT JOIN target ON targetdetail.targetno = target.targetno) " &
                               "INNER JOIN msr ON target.msrno = msr.msrno " &
                               "where targetDETAIL.pno in (" & rs1.Fields("pno1").Value & ") and msr.asmno in (" & rs2.Fields("asmNO").Value & ") and FORMAT(target.targetmonth,'MMM-yy') in ('" & rs.Fields("tmonth").Value & "')"

                        rs3 = Nothing
                        rs3 = New ADODB.Recordset
                        rs3.Open(sSql, DaConn, CursorTypeEnum.adOpenStatic)

                        ' With no matching target the sums are null. The cell then shows 0 and no
                        ' total changes.
                        If Not IsDBNull(rs3.Fields("qty").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(k, i, Format(rs3.Fields("qty").Value, "######0.0"))
                            Da(0) = Da(0) + rs3.Fields("qty").Value
                            ' Asm is indexed by grid column, so each month's quantity goes to that
                            ' column's ASM total.
                            Asm(i) = Asm(i) + rs3.Fields("qty").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(k, i, 0)
                        End If

                        i = i + 1
                        If Not IsDBNull(rs3.Fields("AMT").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(k, i, Format(rs3.Fields("amt").Value, "#########0.00"))
                            Da(1) = Da(1) + rs3.Fields("amt").Value
                            Asm(i) = Asm(i) + rs3.Fields("AMT").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(k, i, "0.00")
                        End If
                        i = i + 1
                        rs.MoveNext()
                        If Not IsNothing(rs3) Then
                            If rs3.State = ObjectStateEnum.adStateOpen Then rs3.Close()
                            rs3 = Nothing
                        End If
                    Loop

                    ' The product's totals for all months go into the last two columns. For
                    ' example, 5 in Jan and 3 in Feb give TOTAL QTY 8. They also go into Asm, so
                    ' the ASM total row has its own sum of those columns.
                    Asm(i) = Asm(i) + Da(0)
                    myform.MSHFlexGrid1.set_TextMatrix(k, i, Format(Da(0), "######0.00"))
                    i = i + 1
                    Da(0) = 0
                    Asm(i) = Asm(i) + Da(1)
                    myform.MSHFlexGrid1.set_TextMatrix(k, i, Format(Da(1), "#######0.00"))
                    i = i + 1
                    Da(1) = 0
                    myform.MSHFlexGrid1.Rows += +1
                    k = k + 1
                    rs1.MoveNext()

                Loop
                ' An ASM with no products gets neither a heading nor a total row, so it leaves no
                ' rows in the grid.
                If rs1.RecordCount > 0 Then
                    i = 0

                    myform.MSHFlexGrid1.Row = k
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(k, 1, "ASM TOTAL : ")

                    ' Each column's ASM total is written in bold and added to Grand. It is then
                    ' reset to 0 so that the next ASM block starts its sums from zero.
                    For i = 2 To myform.MSHFlexGrid1.get_Cols - 1
                        myform.MSHFlexGrid1.Row = k
                        myform.MSHFlexGrid1.Col = i
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(k, i, Format(Asm(i), "######0.00"))
                        Grand(i) = Grand(i) + Asm(i)
                        Asm(i) = 0
                    Next
                    ' The row added here stays blank between this block's total and the next ASM
                    ' heading.
                    myform.MSHFlexGrid1.Rows += +1
                    k = k + 1
                End If
                If Not IsNothing(rs1) Then
                    If rs1.State = ObjectStateEnum.adStateOpen Then rs1.Close()
                    rs1 = Nothing
                End If
                rs2.MoveNext()
            Loop
            ' A grand total row is added only when there is more than one ASM. With a single ASM
            ' its total row already gives the same figures.
            If rs2.RecordCount > 1 Then
                i = 0
                myform.MSHFlexGrid1.Rows += +1
                k = k + 1
                myform.MSHFlexGrid1.Row = k
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(k, 1, "GRAND TOTAL : ")
                For i = 2 To myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.Row = k
                    myform.MSHFlexGrid1.Col = i
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(k, i, Format(Grand(i), "######0.00"))
                Next
            End If

            If Not IsNothing(rs) Then
                If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If
            If Not IsNothing(rs2) Then
                If rs2.State = ObjectStateEnum.adStateOpen Then rs2.Close()
                rs2 = Nothing
            End If
            pmsCloseProcess(Ser1)
            ' The log text is cut to 200 characters.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        DaConn.Close()
        rs = Nothing
        rs1 = Nothing
        rs2 = Nothing
        rs3 = Nothing
        ' The recordsets and the connection are released first, and then a garbage collection is
        ' forced.
        GC.Collect()
    End Sub
End Class

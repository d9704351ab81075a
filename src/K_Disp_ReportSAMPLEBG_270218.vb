Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Fills myform.MSHFlexGrid1 with one row per sample record for the parties in P_TPROD1 between
    ''' p_Dt1 and p_Dt2, then a totals row. P_TPROD1 is placed as it stands inside IN(...), so it
    ''' must be a comma-separated code list such as "101,205". p_Dt1 and p_Dt2 go between # marks as
    ''' date literals, and cdt1 and cdt2 appear only in the heading.
    ''' </summary>
    Public Sub K_Disp_ReportSAMPLEBG_270218(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' A statement that raises an error is skipped and the next one runs, so a failed read
        ' leaves its cell or running total as it was.
        On Error Resume Next
        Dim Constr1 As ADODB.Connection
        Dim RST7 As ADODB.Recordset
        Dim rs9 As ADODB.Recordset
        Dim rs11 As ADODB.Recordset
        Dim Col() As String
        Dim RsAddr As ADODB.Recordset
        Dim sel As Object
        Dim I As Object
        Dim Cols As Object
        Dim gtotal As Object
        Dim J As Object
        Dim gqty As Object
        Dim gqty1 As Object
        Dim gdisc As Object
        Dim gtax As Object
        Dim gfreight As Object
        Dim ggross As Object
        Dim gcount As Object
        Dim cnt As Long
        Constr1 = New ADODB.Connection
        ADOStrcnn = constring
        Constr1.Open(constring)
        RST7 = New ADODB.Recordset
        rs9 = New ADODB.Recordset
        rs11 = New ADODB.Recordset
        RsAddr = New ADODB.Recordset
        myform.Label3.font = New System.Drawing.Font(myform.Label3.font.name.tostring, myform.Label3.font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.text = "Bill Wise Sample Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        ' The grid is cut back to one row and one column first, so an empty result leaves nothing
        ' from an earlier report.
        myform.MSHFlexGrid1.rows = 1
        myform.MSHFlexGrid1.set_cols(1)
        Dim rsqty As New ADODB.Recordset
        ' The LEFT JOIN keeps samples whose party code has no party row, and their name and city
        ' come back null. Rows run by date, then by sample number.
        sel = "SELECT sample.*,party.pname,party.city FROM sample LEFT JOIN PARTY ON party.pcode=sample.pcode " & "WHERE SAMPLE.PCODE IN(" & P_TPROD1 & ") AND SAMPLE.INVDATE  between # " & p_Dt1 & "# and # " & p_Dt2 & "#  " & "order by invdate, invno"
        RST7.Open(sel, Constr1, ADODB.CursorTypeEnum.adOpenStatic)
        ' ReDim Col(12) gives indexes 0 to 12. The headings fill 0 to 11, so UBound(Col) is 12 and
        ' the grid gets columns 0 to 11.
        ReDim Col(12)
        Col(0) = "Sample No"
        Col(1) = "Date"
        Col(2) = "Party Name"
        Col(3) = "City"
        Col(4) = "Amount"
        Col(5) = "Qty"
        Col(6) = "Discount"
        Col(7) = "Tax"
        Col(8) = "Cash Dis."
        Col(9) = "Others Adj."
        Col(10) = "Gross"
        Col(11) = "Remarks"
        With myform
            If RST7.RecordCount > 0 Then
                ' RecordCount is read after moving to the last record, and the cursor goes back to
                ' the first record before the loop.
                RST7.MoveLast()
                gqty = RST7.RecordCount
                gqty1 = RST7.Fields.Count
                ' One header row plus one row per record, so 25 samples give 26 rows and record n
                ' goes to row n.
                .MSHFlexGrid1.rows = gqty + 1
                .MSHFlexGrid1.set_cols(UBound(Col))
                .MSHFlexGrid1.FixedRows = 1
                ' Each heading gets width 1500 here, and the next lines narrow the date columns
                ' and widen party name and remarks.
                For Cols = 0 To UBound(Col) - 1
                    .MSHFlexGrid1.Row = 0
                    .MSHFlexGrid1.Col = Cols
                    .MSHFlexGrid1.Text = Col(Cols)
                    .MSHFlexGrid1.set_ColWidth(Cols, 1500)
                Next
                .MSHFlexGrid1.set_ColWidth(0, 1200)
                .MSHFlexGrid1.set_ColWidth(1, 1200)
                .MSHFlexGrid1.set_ColWidth(2, 3500)
                .MSHFlexGrid1.set_ColWidth(11, 4000)
                .MSHFlexGrid1.set_ColAlignment(0, 1)
                RST7.MoveFirst()
                I = 0
                cnt = RST7.RecordCount
                Do Until RST7.EOF
                    I = I + 1
                    .MSHFlexGrid1.set_TextMatrix(I, 0, RST7.Fields("invno").value)
                    .MSHFlexGrid1.set_TextMatrix(I, 1, Format(RST7.Fields("invdate").value, "dd/MM/yy"))
                    .MSHFlexGrid1.set_TextMatrix(I, 2, RST7.Fields("pname").value)
                    .MSHFlexGrid1.set_TextMatrix(I, 3, RST7.Fields("city").value)
                    .MSHFlexGrid1.set_TextMatrix(I, 4, Format(RST7.Fields("total").value, "#######0.00"))
                    ' The Object totals start as Nothing, which late-bound addition treats as
                    ' zero, so a first amount of 150.50 makes gtotal 150.5.
                    gtotal = gtotal + RST7.Fields("total").value
                    ' Sums detail quantities for this one sample. Appending "" turns a null number
                    ' into text, and quotes are doubled so O'1 becomes 'O''1'.
                    sel = "select sum(sampledetail.quantity) as qty from sampledetail where sampledetail.invno in('" & Replace(RST7.Fields("invno").value & "", "'", "''") & "')"
                    ' rsqty is reused for every sample, so it is closed after each pass before the
                    ' next Open.
                    rsqty.Open(sel, Constr1, ADODB.CursorTypeEnum.adOpenStatic)
                    ' A SUM with no GROUP BY returns one row even when the sample has no detail
                    ' lines, and qty is then null. Quantity is never totalled, so the footer
                    ' leaves column 5 empty.
                    If rsqty.RecordCount > 0 Then
                        .MSHFlexGrid1.set_TextMatrix(I, 5, rsqty.Fields("qty").value)
                    End If
                    rsqty.Close()
                    .MSHFlexGrid1.set_TextMatrix(I, 6, Format(RST7.Fields("prodwisediscount").value, "#######0.00"))
                    gdisc = gdisc + RST7.Fields("prodwisediscount").value
                    .MSHFlexGrid1.set_TextMatrix(I, 7, Format(RST7.Fields("prodwisetax").value, "#######0.00"))
                    gtax = gtax + RST7.Fields("prodwisetax").value
                    .MSHFlexGrid1.set_TextMatrix(I, 8, Format(RST7.Fields("cashdiscount").value, "#######0.00"))
                    ' J holds the cash-discount total shown under "Cash Dis." in the footer.
                    J = J + RST7.Fields("cashdiscount").value
                    ' The frieght field is shown under "Others Adj." and totalled in gfreight.
                    .MSHFlexGrid1.set_TextMatrix(I, 9, Format(RST7.Fields("frieght").value, "#######0.00"))
                    gfreight = gfreight + RST7.Fields("frieght").value
                    .MSHFlexGrid1.set_TextMatrix(I, 10, Format(RST7.Fields("gross").value, "#######0.00"))
                    ggross = ggross + RST7.Fields("gross").value
                    .MSHFlexGrid1.set_TextMatrix(I, 11, RST7.Fields("remarks").value)
                    ' gcount counts written rows and appears as "Total: n" in the party-name
                    ' column.
                    gcount = gcount + 1
                    RST7.MoveNext()
                Loop
                ' Three rows are added, and totals go in the second of them. With 25 samples the
                ' grid grows from 26 to 29 rows, the totals land in row 27, and rows 26 and 28
                ' stay blank.
                .MSHFlexGrid1.rows = .MSHFlexGrid1.rows + 3
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.rows - 2, 4, Format(gtotal, "#######0.00"))
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.rows - 2, 6, Format(gdisc, "#######0.00"))
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.rows - 2, 7, Format(gtax, "#######0.00"))
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.rows - 2, 8, Format(J, "#######0.00"))
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.rows - 2, 9, Format(gfreight, "#######0.00"))
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.rows - 2, 10, Format(ggross, "#######0.00"))
                .MSHFlexGrid1.set_TextMatrix(.MSHFlexGrid1.rows - 2, 2, "Total: " & gcount)
                myform.Show()
                ' Once the form is visible, the current cell moves to the first sample's date and
                ' the grid gets focus.
                myform.MSHFlexGrid1.Row = 1
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.Focus()
            End If
        End With
        ' The log entry is written even when no records were found.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' Any nonzero letterformat hides the form, even after it was shown for a non-empty result.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        RST7.Close()
        Constr1.Close()
        Exit Sub
Error1:

        MsgBox(Err.Description & " " & Err.Number)

        Resume Next
    End Sub

End Class

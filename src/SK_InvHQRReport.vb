Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' HQtr-wise inventory report: for each ticked headquarters (P_HQArr holds the district numbers
    ''' and P_HQNameArr the names, by selection row) one block of product rows with the twelve
    ''' monthly columns of SK_InvHQRPartyReport, an HQtr total and a grand total. With P_Pattern
    ''' "Combined" the products of all districts in P_HQ are summed into one block.
    ''' </summary>
    Public Sub SK_InvHQRReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_HQ As Object, ByVal P_Pattern As Object, ByVal P_HQArr As Object, ByVal P_HQNameArr As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        SK_InvByLevel(myform, constring, cdt1, cdt2, P_RTYPE, "HQtr Wise Inventory Report", "HQtr / PRODUCT", "Party.Partydistrict", P_HQ, P_Pattern, P_HQArr, Function(con As ADODB.Connection, i As Integer) P_HQNameArr(i), "HQtr TOTAL : ", LoginOperator, letterformat)
    End Sub

    ''' <summary>
    ''' The body of the HQtr-wise and party-wise inventory reports: for each non-empty key of keys
    ''' (district numbers or party codes, matched against keyColumn) a yellow row with
    ''' blockName(connection, index), its product rows, a block total when it has more than one
    ''' product, then a grand total over the blocks. With P_Pattern "Combined" the products of all
    ''' keys in allKeys are summed into one block.
    ''' </summary>
    Private Sub SK_InvByLevel(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal x As String, ByVal headCaption As String, ByVal keyColumn As String, ByVal allKeys As Object, ByVal P_Pattern As Object, ByVal keys As Object, ByVal blockName As Func(Of ADODB.Connection, Integer, Object), ByVal totalCaption As String, ByVal LoginOperator As String, ByVal letterformat As Integer)
        On Error Resume Next
        Dim myErrorLog As New clsPmsErrorLog
        Dim mcon As New ADODB.Connection
        mcon.Open(constring)
        Dim mnths As New List(Of Date)
        Dim TOTALARR() As Double
        Dim TotalArr1() As Double
        Dim loopi As Integer
        Dim colindex1 As Integer
        Dim y2 As Integer
        Dim HtpStore As Integer
        Dim process_id As Integer

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = x & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = x
        If letterformat = 0 Then
            myform.Show()
            process_id = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
        End If

        SK_InvMonthCols(myform, headCaption, cdt1, cdt2, mnths)
        ReDim TotalArr1(myform.MSHFlexGrid1.get_Cols - 1)

        If P_Pattern = "Combined" Then
            HtpStore = SK_InvFillProducts(myform, mcon, P_RTYPE, keyColumn, allKeys, mnths, TotalArr1)
        Else
            For loopi = LBound(keys) To UBound(keys)
                If CStr(keys(loopi)) <> "" Then
                    If letterformat = 0 And HtpStore > 0 Then
                        If pmsProcessStatus(process_id, "") Then mcon.Close() : Exit Sub
                    End If
                    y2 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = y2 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(y2, 0, blockName(mcon, loopi))
                    myform.MSHFlexGrid1.Row = y2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    ReDim TOTALARR(myform.MSHFlexGrid1.get_Cols - 1)
                    If SK_InvFillProducts(myform, mcon, P_RTYPE, keyColumn, keys(loopi), mnths, TOTALARR) > 1 Then
                        SK_InvTotalRow(myform, totalCaption, TOTALARR, False)
                    End If
                    For colindex1 = 1 To UBound(TOTALARR)
                        TotalArr1(colindex1) = TotalArr1(colindex1) + TOTALARR(colindex1)
                    Next colindex1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    HtpStore = HtpStore + 1
                End If
            Next loopi
        End If
        If HtpStore > 1 Then
            SK_InvTotalRow(myform, "GRAND TOTAL : ", TotalArr1, True)
        End If

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        mcon.Close()

        Call pmsCloseProcess(process_id)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Clears the grid and lays out column 0 and, for each calendar month from cdt1's month to
    ''' cdt2, the twelve columns of SK_InvHQRPartyReport: OPENING, PRY, CURR, SEC, CDT and SEC-CDT,
    ''' each as quantity and amount. mnths gets the first day of each month.
    ''' </summary>
    Private Sub SK_InvMonthCols(ByVal myform As Object, ByVal FirstHead As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal mnths As List(Of Date))
        On Error Resume Next
        Dim heads() As String = {"-OPENING", "AMT", "PRY(Q)", "AMT", "CURR(Q)", "AMT", "SEC(Q)", "AMT", "CDT(Q)", "AMT", "SEC-CDT(Q)", "AMT"}
        Dim CDate11 As Date = DateSerial(Year(cdt1), Month(cdt1), 1)
        Dim Cols As Integer
        Dim k As Integer
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, FirstHead)
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        Do While CDate11 <= cdt2
            mnths.Add(CDate11)
            Cols = myform.MSHFlexGrid1.get_Cols
            myform.MSHFlexGrid1.set_Cols(Cols + 12)
            For k = 0 To 11
                If k = 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(0, Cols, UCase(Format(CDate11, "MMM yy")) & heads(0))
                    myform.MSHFlexGrid1.set_ColWidth(Cols, 2000)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(0, Cols + k, heads(k))
                    myform.MSHFlexGrid1.set_ColWidth(Cols + k, 1500)
                End If
                myform.MSHFlexGrid1.set_ColAlignment(Cols + k, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + k, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            Next k
            CDate11 = DateAdd("m", 1, CDate11)
        Loop
    End Sub

    ''' <summary>
    ''' Adds one grid row per product sold, transferred, credited or stocked by the parties whose
    ''' codeField is in codes (a comma list), fills the month columns laid out by SK_InvMonthCols
    ''' and adds every figure to TotArr. P_RTYPE 1 takes sales, 2 transfers out, 3 both as primary
    ''' sale. Secondary sale is opening + primary - current stock; SEC-CDT takes off the credit
    ''' notes of status B, E or F. Returns the number of product rows.
    ''' </summary>
    Private Function SK_InvFillProducts(ByVal myform As Object, ByVal mcon As ADODB.Connection, ByVal P_RTYPE As Object, ByVal codeField As String, ByVal codes As Object, ByVal mnths As List(Of Date), ByVal TotArr() As Double) As Integer
        On Error Resume Next
        Dim values As New List(Of Object)
        Dim parts As New List(Of String)
        Dim mnthstr As String = ""
        Dim mnthstr1 As String = ""
        Dim m As Date
        Dim sel As String
        Dim rs As ADODB.Recordset
        Dim FirstRow, y2, STrfrom, k, colindex1 As Integer
        Dim tmpprod As String = Nothing
        Dim loopi As Integer
        Dim cellval As Double

        For Each m In mnths
            mnthstr = mnthstr & "," & Format(m, "MMM yy")
            mnthstr1 = mnthstr1 & "," & Format(DateAdd("m", -1, m), "MMM yy")
        Next
        ' {0} type, {1} month, {2} detail table, {3} amount, {4} head table, {5} join, {6} product
        ' column, {7} date column, {8} month markers, {9} code markers, {10} further condition.
        sel = "SELECT '{0}' As Type, product.pname As Product, {1} As Smonth, Sum({2}.quantity) AS Qty, Sum({3}) AS Amt " & _
            "FROM (({4} INNER JOIN {2} ON {5}) INNER JOIN product ON {2}.{6} = product.pno1) INNER JOIN Party On {4}.Pcode = Party.Pcode " & _
            "Where Format({7},'MMM yy') In ({8}) And " & codeField & " In ({9}){10} GROUP BY product.pname, {1}"
        If P_RTYPE = 1 Or P_RTYPE = 3 Then
            parts.Add(String.Format(sel, 1, "Format(Sale.Invdate,'MMM yy')", "Saledetail", "Saledetail.quantity*Saledetail.Rate-Saledetail.discount", "Sale", "Sale.Invno = Saledetail.Invno", "pno1", "Sale.Invdate", AsmInListPlaceholders(mnthstr, values), AsmInListPlaceholders(codes, values), ""))
        End If
        If P_RTYPE = 2 Or P_RTYPE = 3 Then
            parts.Add(String.Format(sel, 2, "Format(Transferout.Invdate,'MMM yy')", "Transferoutdetail", "Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount", "Transferout", "Transferout.Invno = Transferoutdetail.Invno", "pno1", "Transferout.Invdate", AsmInListPlaceholders(mnthstr, values), AsmInListPlaceholders(codes, values), ""))
        End If
        parts.Add(String.Format(sel, 3, "Format(Credit.Creditdate,'MMM yy')", "Creditdetail", "Creditdetail.quantity*Creditdetail.Rate1-Creditdetail.discount", "Credit", "Credit.Creditno = Creditdetail.Creditno", "pno1", "Credit.Creditdate", AsmInListPlaceholders(mnthstr, values), AsmInListPlaceholders(codes, values), " And Creditdetail.Status In ('B','E','F')"))
        parts.Add(String.Format(sel, 4, "Format(Inventory.dateofinventory,'MMM yy')", "Inventorydetail", "Inventorydetail.quantity*Inventorydetail.Rate", "Inventory", "Inventory.Inventoryno = Inventorydetail.Inventoryno", "pno", "Inventory.dateofinventory", AsmInListPlaceholders(mnthstr, values), AsmInListPlaceholders(codes, values), ""))
        ' Last month's stock is this month's opening.
        parts.Add(String.Format(sel, 5, "Format(DateAdd('m',1,Inventory.dateofinventory),'MMM yy')", "Inventorydetail", "Inventorydetail.quantity*Inventorydetail.Rate", "Inventory", "Inventory.Inventoryno = Inventorydetail.Inventoryno", "pno", "Inventory.dateofinventory", AsmInListPlaceholders(mnthstr1, values), AsmInListPlaceholders(codes, values), ""))

        rs = AsmOpenStaticRecordset(mcon, String.Join(" UNION ALL ", parts.ToArray()) & " Order By Product", values)
        FirstRow = myform.MSHFlexGrid1.Rows
        Do While Not rs.EOF
            If rs.Fields("Product").Value <> tmpprod Then
                y2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = y2 + 1
                myform.MSHFlexGrid1.set_TextMatrix(y2, 0, rs.Fields("Product").Value)
            End If
            tmpprod = rs.Fields("Product").Value
            STrfrom = -1
            For loopi = 0 To mnths.Count - 1
                If UCase(Format(mnths(loopi), "MMM yy")) = UCase(rs.Fields("Smonth").Value) Then STrfrom = 1 + 12 * loopi
            Next loopi
            If STrfrom > 0 Then
                ' Sale and transfer are primary (+2), credit +8, stock +4, opening +0.
                Select Case Val(rs.Fields("Type").Value)
                    Case 1, 2 : STrfrom = STrfrom + 2
                    Case 3 : STrfrom = STrfrom + 8
                    Case 4 : STrfrom = STrfrom + 4
                End Select
                myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom)) + Val(rs.Fields("Qty").Value & ""))
                myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 1, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 1)) + Val(rs.Fields("Amt").Value & ""))
            End If
            rs.MoveNext()
        Loop
        rs.Close()

        For y2 = FirstRow To myform.MSHFlexGrid1.Rows - 1
            For loopi = 0 To mnths.Count - 1
                STrfrom = 1 + 12 * loopi
                For k = 0 To 1
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 6 + k, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + k)) + Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 2 + k)) - Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 4 + k)))
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 10 + k, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 6 + k)) - Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 8 + k)))
                Next k
            Next loopi
            For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                cellval = Val(myform.MSHFlexGrid1.get_TextMatrix(y2, colindex1))
                TotArr(colindex1) = TotArr(colindex1) + cellval
                If colindex1 Mod 2 = 1 Then
                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(cellval, "########0.0###"))
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(cellval, "########0.00"))
                End If
            Next colindex1
        Next y2
        Return myform.MSHFlexGrid1.Rows - FirstRow
    End Function

    ''' <summary>
    ''' Appends a total row: bold for an HQtr or party total, yellow for the grand total.
    ''' Quantity columns are the odd ones, amounts the even ones.
    ''' </summary>
    Private Sub SK_InvTotalRow(ByVal myform As Object, ByVal Caption As String, ByVal TotArr() As Double, ByVal GrandTotal As Boolean)
        On Error Resume Next
        Dim y2, colindex1 As Integer
        y2 = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = y2 + 1
        myform.MSHFlexGrid1.set_TextMatrix(y2, 0, Caption)
        For colindex1 = 0 To UBound(TotArr)
            myform.MSHFlexGrid1.Row = y2
            myform.MSHFlexGrid1.Col = colindex1
            If GrandTotal Then
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            Else
                myform.MSHFlexGrid1.CellFontBold = True
            End If
            If colindex1 Mod 2 = 1 Then
                myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(TotArr(colindex1), "########0.0###"))
            ElseIf colindex1 > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(TotArr(colindex1), "########0.00"))
            End If
        Next colindex1
    End Sub
End Class

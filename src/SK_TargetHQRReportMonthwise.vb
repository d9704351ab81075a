Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports ADODB

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a month-by-month target grid. Each chosen district (HQtr) with targets in the listed
    ''' months gets a yellow name row, one row per product with a quantity and amount pair per
    ''' month, and an HQtr total row; a grand total across districts follows. P_Pmnth is a quoted,
    ''' comma-separated month list for IN clauses, and P_GMonth holds one month label per element
    ''' for headers and per-month queries. Both are compared with Format(targetmonth,'MMM yy'), so
    ''' their labels must use that form.
    ''' </summary>
    Public Sub SK_TargetHQRReportMonthwise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal stype As Object, ByVal Qtyvalue As Boolean, ByVal P_Pmnth As String, ByVal P_GMonth() As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        On Error Resume Next
        Dim errLog As New clsPmsErrorLog
        Dim myConn As New ADODB.Connection
        myConn.Open(constring)
        Dim k As Object
        Dim z As Object
        Dim Rectn As Integer
        Dim TempRecordCount As Long
        Dim p As Integer
        Dim j As Integer
        Dim tempRec As New ADODB.Recordset
        Dim tempRec2 As New ADODB.Recordset
        Dim tempRec3 As New ADODB.Recordset
        Dim tempHq As New ADODB.Recordset
        Dim tAmt As Double
        Dim rowcnt As Integer
        Dim ele As Object
        Dim strDisplay As String
        Dim NowProcessing As String
        Dim CurrentRec As String
        Dim TotalRecord As Integer
        Dim tixtra As Integer
        Dim tQty As Double
        Dim m As Integer
        Dim sSql3 As Long
        Dim tval1() As Object
        Dim tval2() As Object
        Dim tval3() As Object
        Dim tval4() As Object
        Dim theAc As Integer
        Dim tempcnt As Integer

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "TARGET DETAIL REPORT [PRODUCT WISE]"
        myform.Label3.Text = "Target Detail Report [Product Wise] From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.MSHFlexGrid1.Clear()
        ' Row 0 becomes the header. Row 1 stays blank above the first HQtr block, because each
        ' block is appended after the current last row.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)
        ' Month j gets columns 1+2j for quantity and 2+2j for amount, because m is read before the
        ' two columns are added.
        For j = LBound(P_GMonth) To UBound(P_GMonth)
            m = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PRODUCT NAME")
            myform.MSHFlexGrid1.set_ColWidth(0, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, m, P_GMonth(j) & " (Q)")
            myform.MSHFlexGrid1.set_ColWidth(m, 1000)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(m, 7)
            myform.MSHFlexGrid1.set_ColAlignment(m, 7)

            myform.MSHFlexGrid1.set_TextMatrix(0, m + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(m + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(m + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(m + 1, 7)
        Next
        ' The total pair is added only when there is more than one month; with a single month it
        ' would repeat that month.
        If UBound(P_GMonth) > 0 Then
            m = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, m, "TOTAL(Q)")
            myform.MSHFlexGrid1.set_ColWidth(m, 1200)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(m, 7)
            myform.MSHFlexGrid1.set_ColAlignment(m, 7)

            myform.MSHFlexGrid1.set_TextMatrix(0, m + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(m + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(m + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignment(m + 1, 7)
        End If
        ' ele is the last accumulator index. With three months (0 to 2) it is 3, and the extra
        ' slot holds the row-total figures. With one month it is 0 and there is no total slot.
        If UBound(P_GMonth) > 0 Then
            ele = UBound(P_GMonth) + 1
        Else
            ele = UBound(P_GMonth)
        End If
        ReDim tval1(ele)
        ReDim tval2(ele)
        ReDim tval3(ele)
        ReDim tval4(ele)
        ' tval1 and tval2 sum quantity and amount for the current HQtr and are cleared after each
        ' HQtr. tval3 and tval4 sum the same across all HQtrs and are cleared only here.
        For k = 0 To ele
            tval1(k) = 0
            tval2(k) = 0
            tval3(k) = 0
            tval4(k) = 0
        Next
        strDisplay = "select district.* from district where districtno in (" & P_TPROD1 & ") order by district.districtname"
        tempHq = Nothing
        tempHq = New ADODB.Recordset
        tempHq.Open(strDisplay, myConn, ADODB.CursorTypeEnum.adOpenStatic)
        Do While tempHq.State = 1 AndAlso Not tempHq.EOF
            ' The progress window is driven only when letterformat is 0. The first HQtr opens it.
            ' For any later HQtr, a True from pmsProcessStatus closes the recordset and connection
            ' and leaves before the grid is shown.
            If letterformat = 0 Then
                Rectn = tempHq.AbsolutePosition
                TempRecordCount = Rectn
                NowProcessing = "TARGET DETAIL REPORT [PRODUCT WISE] FROM : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(TempRecordCount) = 1 Then
                    p = pmsSetProcess("Please Wait !!! Preparing Report.....", NowProcessing)
                ElseIf pmsProcessStatus(p, "") = True Then
                    tempHq.Close()
                    myConn.Close()
                    Exit Sub
                End If
                CurrentRec = "Gathering Information....."
            End If

            tempRec3 = Nothing
            tempRec3 = New ADODB.Recordset

            ' This query only decides whether the HQtr has any target detail in the listed months.
            ' An HQtr with none gets no rows at all and does not count toward tixtra.
            tempRec3.Open("Select * From Target INNER JOIN Targetdetail On Target.targetno = Targetdetail.targetno Where Format(Target.targetmonth,'MMM yy') In(" & P_Pmnth & ") And Target.districtno = " & tempHq.Fields("districtno").Value & "", myConn, ADODB.CursorTypeEnum.adOpenStatic)

            TotalRecord = tempRec3.RecordCount

            If TotalRecord > 0 Then
                ' tixtra counts the HQtrs that produced a block; the grand total row needs at
                ' least two.
                tixtra = Val(tixtra) + 1
                theAc = 0
                rowcnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rowcnt + 1

                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, tempHq.Fields("districtname").Value)

                myform.MSHFlexGrid1.Row = rowcnt
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                ' Generate Main Query
                tempRec2 = Nothing
                tempRec2 = New ADODB.Recordset

                ' Lists the products with a target detail for this HQtr in the listed months,
                ' ordered by group and then by name. Each one gives one row under the HQtr name.
                tempRec2.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target INNER JOIN (Targetdetail INNER JOIN Product On Targetdetail.Pno = Product.Pno1) on Targetdetail.targetno = Target.targetno Where Format(Target.targetmonth,'MMM yy') In(" & P_Pmnth & ") And Target.districtno = " & tempHq.Fields("districtno").Value & " Group By Product.pname , Product.Pno1,Product.Groupname Order By Product.Groupname,Product.pname , Product.Pno1", myConn, ADODB.CursorTypeEnum.adOpenStatic)
                Do While tempRec2.State = 1 AndAlso Not tempRec2.EOF
                    rowcnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rowcnt + 1

                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, tempRec2.Fields("Product").Value)

                    sSql3 = tempRec2.Fields("Prdno").Value

                    tempcnt = 1
                    ' theAc goes up once per product and once per month cell. A single product in
                    ' a single month already brings it to 2, so every HQtr block with a product
                    ' gets its HQtr TOTAL row.
                    theAc = Val(theAc) + 1
                    For j = LBound(P_GMonth) To UBound(P_GMonth)
                        tempRec = Nothing
                        tempRec = New ADODB.Recordset

                        ' One query runs per product per month. Null sums mean no target and are
                        ' shown as 0 and "0.00".
                        tempRec.Open("Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target INNER JOIN Targetdetail on Target.targetno = Targetdetail.targetno Where Format(Target.targetmonth,'MMM yy') = '" & P_GMonth(j) & "' And Target.districtno = " & tempHq.Fields("districtno").Value & " And Val(Targetdetail.Pno) = '" & sSql3 & "'", myConn, ADODB.CursorTypeEnum.adOpenStatic)
                        theAc = Val(theAc) + 1
                        If IsDBNull(tempRec.Fields("Qty").Value) = False Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt, tempRec.Fields("Qty").Value)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt, 0)
                        End If

                        If IsDBNull(tempRec.Fields("Amount").Value) = False Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt + 1, Format(tempRec.Fields("Amount").Value, "########0.00"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt + 1, "0.00")
                        End If
                        ' Totals are read back from the grid text with Val. Say a product has 10
                        ' and 250.00 in the first month and 4 and 80.00 in the second. tQty and
                        ' tAmt then end at 14 and 330, and tval2 gains 250 in slot 0 and 80 in
                        ' slot 1.
                        tQty = Val(tQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt))
                        tAmt = Val(tAmt) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt + 1))

                        tval1(j) = Val(tval1(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt))
                        tval2(j) = Val(tval2(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt + 1))
                        tval3(j) = Val(tval3(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt))
                        tval4(j) = Val(tval4(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt + 1))
                        tempcnt = tempcnt + 2
                        If IsNothing(tempRec) = False Then
                            If tempRec.State = 1 Then
                                tempRec.Close()
                            End If
                            tempRec = Nothing
                        End If
                    Next
                    ' After the For loop, j is UBound(P_GMonth)+1, so the row total goes into the
                    ' extra accumulator slot. In the example above, that slot of tval2 gains 330.
                    If UBound(P_GMonth) > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt, Val(tQty))
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt + 1, Format(Val(tAmt), "########0.00"))
                        tval1(j) = Val(tval1(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt))
                        tval2(j) = Val(tval2(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt + 1))
                        tval3(j) = Val(tval3(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt))
                        tval4(j) = Val(tval4(j)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcnt, tempcnt + 1))
                    End If
                    ' The row totals restart for each product row.
                    tQty = 0
                    tAmt = 0
                    tempRec2.MoveNext()
                Loop

                If IsNothing(tempRec2) = False Then
                    If tempRec2.State = 1 Then
                        tempRec2.Close()
                    End If
                    tempRec2 = Nothing
                End If

                ' The HQtr TOTAL row carries only amounts, in bold; its quantity columns stay
                ' empty. Its last cell takes the slot one past the last month, which holds the
                ' summed row totals.
                If Val(theAc) > 1 Then
                    rowcnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rowcnt + 1
                    myform.MSHFlexGrid1.row = rowcnt
                    myform.MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.cellfontbold = True
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, "HQtr TOTAL")
                    tempcnt = 1
                    For j = LBound(P_GMonth) To UBound(P_GMonth)
                        myform.MSHFlexGrid1.row = rowcnt
                        myform.MSHFlexGrid1.col = tempcnt + 1

                        myform.MSHFlexGrid1.cellfontbold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt + 1, Format(Val(tval2(j)), "########0.00"))
                        tempcnt = tempcnt + 2
                    Next
                    myform.MSHFlexGrid1.row = rowcnt
                    myform.MSHFlexGrid1.col = tempcnt + 1
                    myform.MSHFlexGrid1.cellfontbold = True
                    If UBound(P_GMonth) > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt + 1, Format(Val(tval2(j)), "########0.00"))
                    End If
                End If
                If UBound(P_GMonth) > 0 Then
                    ele = UBound(P_GMonth) + 1
                Else
                    ele = UBound(P_GMonth)
                End If
                ' Only the per-HQtr accumulators are cleared here; ele is worked out again the
                ' same way as above.
                For z = 0 To ele
                    tval1(z) = 0
                    tval2(z) = 0
                Next

                ' A blank row separates this HQtr block from the next.
                rowcnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rowcnt + 1
            End If
            If IsNothing(tempRec3) = False Then
                If tempRec3.State = 1 Then
                    tempRec3.Close()
                End If
                tempRec3 = Nothing
            End If
            tempHq.MoveNext()
        Loop

        If IsNothing(tempHq) = False Then
            If tempHq.State = 1 Then
                tempHq.Close()
            End If
            tempHq = Nothing
        End If
        ' The grand total uses tval4, which accumulated across every HQtr block. It is written
        ' only when at least two HQtrs had data, and like the HQtr total it shows amounts only,
        ' here on a yellow background.
        If Val(tixtra) > 1 Then
            rowcnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rowcnt + 1
            myform.MSHFlexGrid1.row = rowcnt
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, "G TOTAL : ")
            tempcnt = 1
            For j = LBound(P_GMonth) To UBound(P_GMonth)
                myform.MSHFlexGrid1.row = rowcnt
                myform.MSHFlexGrid1.col = tempcnt + 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt + 1, Format(Val(tval4(j)), "########0.00"))
                tempcnt = tempcnt + 2
            Next
            myform.MSHFlexGrid1.row = rowcnt
            myform.MSHFlexGrid1.col = tempcnt + 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow

            ' j is again one past the last month here, which is the slot that holds the summed row
            ' totals.
            If UBound(P_GMonth) > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, tempcnt + 1, Format(Val(tval4(j)), "########0.00"))
            End If

        End If
        ' A trailing blank row is added and row 0 is fixed as the header. The run is then logged
        ' with the label text cut to 200 characters.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.Show()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(p)
        myform = Nothing
        myConn.Close()

        tempRec = Nothing
        tempRec2 = Nothing
        tempRec3 = Nothing
        tempHq = Nothing
        GC.Collect()
    End Sub
End Class

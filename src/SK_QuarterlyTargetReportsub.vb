' Fills the grid on the passed form with a target report. It reads target quantities and values
' from the Target, Targetdetail and Product tables, by product and by month, over the report
' range. The month labels are built once and used three times: in the header columns, in the SQL
' month filter and in the per-month lookups. Each data row and the total row repeat the header's
' pattern of month columns with a subtotal after every group of months, so all three loops must
' stay in step. Under On Error Resume Next a failing statement is skipped and the next one runs.
Partial Public Class PmsMGTReportNet4
    Sub SK_QuarterlyTargetReportsub(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Because errors are ignored from here on, a failed query or missing field leaves the
        ' earlier value in place rather than stopping the report.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim mtarget As String
        Dim cdt3 As Date
        Dim cdt4 As Date
        Dim i As Integer
        Dim ms1 As String
        Dim colscnt As Integer
        Dim movecols As Integer
        Dim setcols As Integer
        Dim setword As String
        Dim wrd As String
        Dim wrd1 As String
        Dim cnt As Integer
        Dim prtword As String
        Dim lbsk As Integer
        Dim wrrword As String
        Dim rws As Integer
        Dim pno As String
        Dim pack1 As String
        Dim pack2 As String
        Dim MTGDQTY As Double
        Dim MTGDVALUE As Double
        Dim tindvalue As Double
        Dim subtotind As Integer
        Dim GDQTY As Double
        Dim GDVALUE As Double
        Dim subtotval As Double
        Dim tindind As Integer
        Dim tsubtotval() As Object
        Dim grandtotamt() As Object
        Dim rssub As New ADODB.Recordset
        Dim rs As New ADODB.Recordset

        ' When letterformat is nonzero the form stays hidden and the progress dialog further down
        ' is never opened.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "Quarterly Target Report"
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, CSng(myform.Label3.Font.Size), Drawing.FontStyle.Bold)

        myform.Label3.Text = "Quarterly Target Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        Dim rptform As Object = myform
        ' This is the number of month columns in each subtotal group. It defaults to 3, and the
        ' comparisons below compare it through Val.
        mtarget = InputBox("Please Enter No. Of Month For Quarter", "Quarterly Target", 3)
        ' The count starts from the first day of the start month, so any day in the end month
        ' still counts that month. For example, a range from the 10th of one month to the 15th of
        ' two months later passes three month starts, leaves i at 3, and then i becomes 2.
        cdt3 = DateSerial(Year(cdt1), Month(cdt1), 1)
        cdt4 = cdt2

        i = 0
        While cdt3 <= cdt4
            i = i + 1
            cdt3 = DateAdd("M", 1, cdt3)
        End While
        i = i - 1

        If i < 0 Then i = 0

        ' ReDim takes an upper bound, so i being the month count minus one gives one slot per
        ' month. tsubtotval holds the month labels, and grandtotamt holds the value total for each
        ' month.
        ReDim tsubtotval(i)
        ReDim grandtotamt(i)
        cdt3 = DateSerial(Year(cdt1), Month(cdt1), 1)
        cdt4 = cdt2
        Dim jk As Integer = 0
        While cdt3 <= cdt4
            tsubtotval(jk) = Format(cdt3, "MMM yy")
            jk = jk + 1
            ' ms1 becomes the quoted, comma-separated "MMM yy" list that the SQL IN clauses match
            ' against Format(Target.Targetmonth,'MMM yy').
            If ms1 = "" Then
                ms1 = "'" & Format(cdt3, "MMM yy") & "'"
            Else
                ms1 = ms1 & " , '" & Format(cdt3, "MMM yy") & "'"
            End If
            cdt3 = DateAdd("M", 1, cdt3)
        End While

        'Grid Heading
        rptform.MSHFlexGrid1.Clear()
        rptform.MSHFlexGrid1.Rows = 1
        rptform.MSHFlexGrid1.set_Cols(3)
        rptform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        rptform.MSHFlexGrid1.set_ColWidth(0, 3500)
        rptform.MSHFlexGrid1.set_ColAlignment(0, 1)
        rptform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        rptform.MSHFlexGrid1.set_TextMatrix(0, 1, "PACKING")
        rptform.MSHFlexGrid1.set_ColWidth(1, 1500)
        rptform.MSHFlexGrid1.set_ColAlignment(1, 7)
        rptform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

        rptform.MSHFlexGrid1.set_TextMatrix(0, 2, "TGT (QTY)")
        rptform.MSHFlexGrid1.set_ColWidth(2, 1500)
        rptform.MSHFlexGrid1.set_ColAlignment(2, 7)
        rptform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        ' colscnt counts months since the last subtotal column, and movecols numbers the subtotal
        ' groups for their captions.
        colscnt = 0
        movecols = 1
        For i = LBound(tsubtotval) To UBound(tsubtotval)
            setcols = rptform.MSHFlexGrid1.get_Cols()
            rptform.MSHFlexGrid1.set_Cols(setcols + 1)
            rptform.MSHFlexGrid1.set_TextMatrix(0, setcols, UCase(tsubtotval(i)))
            rptform.MSHFlexGrid1.set_ColWidth(setcols, 1500)
            rptform.MSHFlexGrid1.set_ColAlignment(setcols, 7)
            rptform.MSHFlexGrid1.set_ColAlignmentFixed(setcols, 7)
            colscnt = colscnt + 1

            ' After every mtarget month columns, a subtotal column is inserted. For example, with
            ' 5 months and mtarget 3 the header reads product, packing, target, month1..month3,
            ' 1ST QTR, month4, month5, followed by the closing column added below.
            If Val(colscnt) = Val(mtarget) Then
                setcols = rptform.MSHFlexGrid1.get_Cols()
                rptform.MSHFlexGrid1.set_Cols(setcols + 1)

                If movecols = 1 Then setword = "1ST QTR"
                If movecols = 2 Then setword = "2ND QTR"
                If movecols = 3 Then setword = "3RD QTR"
                If movecols = 4 Then setword = "4TH QTR"
                If movecols = 5 Then setword = "5TH QTR"
                If movecols = 6 Then setword = "6TH QTR"
                If movecols = 7 Then setword = "7TH QTR"
                If movecols = 8 Then setword = "8TH QTR"
                If movecols = 9 Then setword = "9TH QTR"
                If movecols = 10 Then setword = "10TH QTR"
                If movecols = 11 Then setword = "11TH QTR"
                If movecols = 12 Then setword = "12T QTR"
                rptform.MSHFlexGrid1.set_TextMatrix(0, setcols, setword)
                rptform.MSHFlexGrid1.set_ColWidth(setcols, 1500)
                rptform.MSHFlexGrid1.set_ColAlignment(setcols, 7)
                rptform.MSHFlexGrid1.set_ColAlignmentFixed(setcols, 7)
                movecols = movecols + 1
                colscnt = 0
            End If
        Next i
        ' Months left over after the last full group still get their own subtotal column, so the
        ' row loops below must also write a final subtotal.
        If colscnt > 0 Then
            setcols = rptform.MSHFlexGrid1.get_Cols()
            rptform.MSHFlexGrid1.set_Cols(setcols + 1)
            If movecols = 1 Then setword = "1ST QTR"
            If movecols = 2 Then setword = "2ND QTR"
            If movecols = 3 Then setword = "3RD QTR"
            If movecols = 4 Then setword = "4TH QTR"
            If movecols = 5 Then setword = "5TH QTR"
            If movecols = 6 Then setword = "6TH QTR"
            If movecols = 7 Then setword = "7TH QTR"
            If movecols = 8 Then setword = "8TH QTR"
            If movecols = 9 Then setword = "9TH QTR"
            If movecols = 10 Then setword = "10TH QTR"
            If movecols = 11 Then setword = "11TH QTR"
            If movecols = 12 Then setword = "12T QTR"
            rptform.MSHFlexGrid1.set_TextMatrix(0, setcols, setword)
            rptform.MSHFlexGrid1.set_ColWidth(setcols, 1500)
            rptform.MSHFlexGrid1.set_ColAlignment(setcols, 7)
            rptform.MSHFlexGrid1.set_ColAlignmentFixed(setcols, 7)
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        ' The query returns one row for each product that has a target in any listed month,
        ' ordered by group and then name. A static cursor is used so that RecordCount and
        ' AbsolutePosition give real values.
        rs.Open("Select Distinct Product.Pname As Product,Product.Pno1 As Pno1,Product.pack1 As Pack1,Product.pack2 As Pack2,Product.Groupname As Groupname From Target,Targetdetail,Product Where Target.Targetno = Targetdetail.Targetno And Targetdetail.Pno = Product.Pno1 And Format(Target.Targetmonth,'MMM yy') In (" & ms1 & ") Order By Product.Groupname,Product.Pname", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        wrd = rs.RecordCount
        ' With no matching products the grid keeps only its header, and no total row is added
        ' because tindind stays 0.
        If wrd > 0 Then
            Do While Not rs.EOF
                If letterformat = 0 Then
                    ' AbsolutePosition is 1-based, so cnt equals 1 only on the first record.
                    wrd1 = rs.AbsolutePosition
                    cnt = CInt(wrd1)

                    prtword = " Quarterly Target Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    ' The progress dialog opens on the first record. On later records a True
                    ' status (the dialog is gone) closes the recordset and connection, then
                    ' leaves at once, skipping the user log below.
                    If Val(cnt) = 1 Then
                        lbsk = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", prtword)
                    Else
                        If SK_ModGlobal.pmsProcessStatus(lbsk, "") Then
                            If rs.State = 1 Then rs.Close()
                            cn.Close()
                            Exit Sub
                        End If
                    End If
                    wrrword = "Gathering Information....."
                End If

                rws = rptform.MSHFlexGrid1.Rows
                rptform.MSHFlexGrid1.Rows = rws + 1
                ' pno is the key used in both per-product queries that follow.
                pno = rs.Fields("PNO1").Value
                rptform.MSHFlexGrid1.set_TextMatrix(rws, 0, rs.Fields("PRODUCT").Value)
                pack1 = rs.Fields("PACK1").Value
                pack2 = rs.Fields("PACK2").Value
                rptform.MSHFlexGrid1.set_TextMatrix(rws, 1, Val(pack1) & " X " & Val(pack2))
                rssub = Nothing
                rssub = New ADODB.Recordset
                ' This query covers the whole month list, so column 2 shows the product's total
                ' quantity, and its amount (quantity times rate) is added to tindvalue for the
                ' total row.
                rssub.Open("Select Sum(Targetdetail.Quantity) As Qty , Sum(Targetdetail.Quantity * Targetdetail.rate) As Amount From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno And Targetdetail.Pno = (" & Val(pno) & ") And Format(Target.Targetmonth,'MMM yy') In (" & ms1 & ")", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' When a product has no rows, SUM returns Null, and that case is written as zero.
                If IsDBNull(rssub.Fields("QTY").Value) = False Then
                    MTGDQTY = rssub.Fields("Qty").Value
                Else
                    MTGDQTY = 0
                End If
                If IsDBNull(rssub.Fields("Amount").Value) = False Then
                    MTGDVALUE = rssub.Fields("Amount").Value
                Else
                    MTGDVALUE = "0.00"
                End If

                If IsNothing(rssub) = False Then
                    If rssub.State = 1 Then rssub.Close()
                    rssub = Nothing
                End If

                rptform.MSHFlexGrid1.set_TextMatrix(rws, 2, MTGDQTY)
                tindvalue = Val(tindvalue) + Val(MTGDVALUE)

                ' Month data starts at column 3, straight after the three fixed columns. colscnt
                ' then steps over each subtotal column in the same way the header does.
                colscnt = 3
                subtotind = 0
                For i = LBound(tsubtotval) To UBound(tsubtotval)
                    subtotind = subtotind + 1
                    rssub = Nothing
                    rssub = New ADODB.Recordset
                    ' The product key is compared as text here, with single quotes doubled so the
                    ' value stays inside the SQL literal. Each pass of the loop fetches only one
                    ' month.
                    rssub.Open("Select Sum(Targetdetail.Quantity) As Qty , Sum(Targetdetail.Quantity * Targetdetail.rate) As Amount From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno And Val(Targetdetail.Pno) = '" & Replace(pno, "'", "''") & "' And Format(Target.Targetmonth,'MMM yy') = '" & tsubtotval(i) & "'", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If IsDBNull(rssub.Fields("QTY").Value) = False Then
                        GDQTY = rssub.Fields("Qty").Value
                    Else
                        GDQTY = 0
                    End If
                    If IsDBNull(rssub.Fields("Amount").Value) = False Then
                        GDVALUE = rssub.Fields("Amount").Value
                    Else
                        GDVALUE = "0.00"
                    End If
                    If IsNothing(rssub) = False Then
                        If rssub.State = 1 Then rssub.Close()
                        rssub = Nothing
                    End If
                    ' Product rows show quantities, while grandtotamt keeps the month's amount for
                    ' the total row.
                    rptform.MSHFlexGrid1.set_TextMatrix(rws, colscnt, GDQTY)
                    grandtotamt(i) = Val(grandtotamt(i)) + Val(GDVALUE)
                    subtotval = Val(subtotval) + Val(GDQTY)
                    colscnt = colscnt + 1

                    ' Once mtarget months have been written, the running quantity goes into the
                    ' subtotal column and the running total restarts for the next group.
                    If Val(subtotind) = Val(mtarget) Then
                        subtotind = 0
                        rptform.MSHFlexGrid1.set_TextMatrix(rws, colscnt, subtotval)
                        subtotval = 0
                        colscnt = colscnt + 1
                    End If
                Next i
                ' This writes the subtotal for a final group that has fewer months than mtarget.
                If subtotind > 0 Then
                    subtotind = 0
                    rptform.MSHFlexGrid1.set_TextMatrix(rws, colscnt, subtotval)
                    subtotval = 0
                End If

                ' tindind counts the product rows written, and the total row needs more than one
                ' of them.
                tindind = tindind + 1
                rs.MoveNext()
            Loop
        End If
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        'GrandTotal
        If Val(tindind) > 1 Then

            ' Two rows are added: the first stays blank as a spacer, and rws then points at the
            ' second one, which holds the totals.
            rws = rptform.MSHFlexGrid1.Rows
            rptform.MSHFlexGrid1.Rows = rws + 1
            rws = rptform.MSHFlexGrid1.Rows
            rptform.MSHFlexGrid1.Rows = rws + 1

            ' Setting row and col selects a cell so that cellbackcolor colours only that cell.
            myform.MSHFlexGrid1.row = rws
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            rptform.MSHFlexGrid1.set_TextMatrix(rws, 0, "GRAND TOTAL IN RS : ")

            myform.MSHFlexGrid1.row = rws
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            ' Unlike the product rows, this row holds amounts. Column 2 gets the summed amount
            ' over the whole range, and the month and subtotal columns get the month amounts from
            ' grandtotamt.
            rptform.MSHFlexGrid1.set_TextMatrix(rws, 2, tindvalue)
            colscnt = 3
            subtotind = 0
            For i = LBound(tsubtotval) To UBound(tsubtotval)
                subtotind = subtotind + 1
                myform.MSHFlexGrid1.row = rws
                myform.MSHFlexGrid1.col = colscnt
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                rptform.MSHFlexGrid1.set_TextMatrix(rws, colscnt, Format(Val(grandtotamt(i)), "########0.00"))
                subtotval = Val(subtotval) + Val(grandtotamt(i))
                colscnt = colscnt + 1
                ' The subtotal columns follow the same mtarget pattern as the header, so each
                ' total lines up under its caption.
                If Val(subtotind) = Val(mtarget) Then
                    subtotind = 0
                    myform.MSHFlexGrid1.row = rws
                    myform.MSHFlexGrid1.col = colscnt
                    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                    rptform.MSHFlexGrid1.set_TextMatrix(rws, colscnt, Format(Val(subtotval), "#######0.00"))
                    subtotval = 0
                    colscnt = colscnt + 1
                End If
            Next i
            If subtotind > 0 Then
                subtotind = 0
                rptform.MSHFlexGrid1.set_TextMatrix(rws, colscnt, subtotval)
                subtotval = 0
            End If
        End If

        ' A blank row is added at the end, and the first row is fixed so the header stays in
        ' place.
        rws = rptform.MSHFlexGrid1.Rows
        rptform.MSHFlexGrid1.Rows = rws + 1

        If rptform.MSHFlexGrid1.Rows > 1 Then
            rptform.MSHFlexGrid1.FixedRows = 1
        Else
            rptform.MSHFlexGrid1.Rows = rptform.MSHFlexGrid1.Rows + 1
            rptform.MSHFlexGrid1.FixedRows = 1
        End If

        rptform = Nothing
        ' This closes the progress dialog opened on the first record. On an early cancel the
        ' method returns before this line and the user log below.
        Call SK_ModGlobal.pmsCloseProcess(lbsk)
        ' The log entry records the form title and at most the first 200 characters of the range
        ' caption.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        rssub = Nothing
        rs = Nothing
        GC.Collect()
    End Sub

End Class

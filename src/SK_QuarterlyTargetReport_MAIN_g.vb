' Builds a quarterly sales-target grid on the passed form from the Target, Targetdetail and
' Product tables, using one ADODB connection. It first settles the report period from the
' arguments, the company year or a date dialog, and asks how many months make up a quarter. It
' then lays out the header columns: product, packing, total target quantity, one column per month,
' and a subtotal column after each group of months. For each product with targets in the period it
' runs one total query and one query per month, filling quantities row by row. Alongside, it
' accumulates per-month value amounts for a final grand-total row, then sets the captions, closes
' the progress window, writes the user log and closes the connection.
#Region "Imports"
Imports ADODB
#End Region

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' myform is late-bound, so its grid and label members are resolved only at run time. No return
    ''' value is ever assigned, so callers get Nothing.
    ''' </summary>
    Public Function SK_QuarterlyTargetReport_MAIN_g(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution carries on: a bad connection string, a
        ' failed query or a missing field. Failures therefore show up as empty or stale cells
        ' rather than exceptions.
        On Error Resume Next
        Dim Cn As New ADODB.Connection
        Cn.Open(constring)
        ' The grid and captions are cleared before anything else, so a report that stops early at
        ' the date dialog or the progress window leaves no earlier report on screen.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        Dim cQuery, cCheck As String
        Dim rsTarg As New ADODB.Recordset
        Dim rsTmp As New ADODB.Recordset
        ' cdt1 and cdt2 are not declared in this method. Everything below reads the period from
        ' them, including the captions and the log text written at the end.
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim RsYear As New Recordset
            cQuery = "SELECT yearfrom, yearto,prefix From company"
            RsYear.Open(cQuery, Cn, 3, -1)
            ' Comparing a Date with "12:00:00 AM" converts the string to the default Date value,
            ' so an unset date counts as missing. In that case the company year range replaces
            ' both ends.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = RsYear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RsYear.Fields("yearto").Value
                cdt1.AddDays(1)
                cCheck = RsYear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsYear.Close()
            ' In this branch the date dialog is shown even when valid dates were passed in. A
            ' return value of 5 ends the report with only the cleared grid and closes the
            ' connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Cn.Close()
                Exit Function
            End If
        Else
            ' When the shared report date is used, the dialog appears only if one of the dates is
            ' missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Cn.Close()
                    Exit Function
                End If
            End If
        End If
        Dim cdtFrom As Date, cdtTo As String
        cdtFrom = Format(cdt1, "MM/dd/yyyy")
        cdtTo = Format(cdt2, "MM/dd/yyyy")
        Dim n As Integer
        Dim mo1 As String
        Dim mon, mon2 As Date
        Dim mon3 As Integer
        Dim kk As Integer

        cddt1 = cdt1
        cddt2 = cdt2
        With myform
            ' mo1 stays a string and is only ever compared through Val(mo1). A cancelled box or
            ' non-numeric text gives 0, which no month counter can equal, so all months fall into
            ' a single trailing subtotal column.
            mo1 = InputBox("Please Enter No. Of Month For Quarter", "Quarterly Target", 3)
            mon = DateSerial(Year(cdt1), Month(cdt1), 1)
            mon2 = cdt2
            n = 0
            ' Counts the calendar months the period touches, starting from the first day of cdt1's
            ' month. For example, the 15th of April to the 31st of March of the next year makes 12
            ' passes, so n ends as 11, the upper bound of the zero-based arrays.
            Do While mon <= mon2
                n = n + 1
                mon = DateAdd("M", 1, mon)
            Loop
            n = n - 1
            ' If cdt2 is before cdt1 the loop never runs and n would be -1. Clamping it to 0 still
            ' gives one-element arrays.
            If n < 0 Then n = 0
            ' cnvmonth holds the month labels. bal holds, per month, the sum of quantity times
            ' rate over all products, and is used only by the grand-total row.
            Dim cnvmonth(n) As Object
            Dim bal(n) As Object
            mon = DateSerial(Year(cdt1), Month(cdt1), 1)
            mon2 = cdt2
            mon3 = 0
            Dim mntuple As String
            ' Walks the same months as the counting loop, so it fills exactly n+1 slots. mntuple
            ' becomes a comma-separated list of quoted "MMM yy" labels for the SQL IN clauses.
            Do While mon <= mon2
                cnvmonth(mon3) = Format(mon, "MMM yy")
                '------For Making Month Tuple---------
                mon3 = mon3 + 1
                If mntuple = "" Then
                    mntuple = "'" & Format(mon, "MMM yy") & "'"
                Else
                    mntuple = mntuple + " , '" + Format(mon, "MMM yy") & "'"
                End If
                mon = DateAdd("M", 1, mon)
            Loop
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            ' Columns 0 to 2 are fixed; month and subtotal columns are appended from column 3
            ' onwards.
            .MSHFlexGrid1.set_Cols(3)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PACKING")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "TGT (QTY)")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
            Dim ii, colcnt, jj As Integer
            Dim coltext As String
            ii = 0
            jj = 1
            ' After every mo1 month columns a subtotal column is appended. With 12 months and mo1
            ' = 3 the grid ends with 3 + 12 + 4 = 19 columns. Labels go only up to 12TH QTR; a
            ' 13th group keeps the previous coltext.
            For n = LBound(cnvmonth) To UBound(cnvmonth)
                colcnt = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(colcnt + 1)
                .MSHFlexGrid1.set_TextMatrix(0, colcnt, UCase(cnvmonth(n)))
                .MSHFlexGrid1.set_ColWidth(colcnt, 1500)
                .MSHFlexGrid1.set_ColAlignment(colcnt, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(colcnt, 7)
                ii = ii + 1
                If Val(ii) = Val(mo1) Then
                    colcnt = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(colcnt + 1)
                    If jj = 1 Then coltext = "1ST QTR"
                    If jj = 2 Then coltext = "2ND QTR"
                    If jj = 3 Then coltext = "3RD QTR"
                    If jj = 4 Then coltext = "4TH QTR"
                    If jj = 5 Then coltext = "5TH QTR"
                    If jj = 6 Then coltext = "6TH QTR"
                    If jj = 7 Then coltext = "7TH QTR"
                    If jj = 8 Then coltext = "8TH QTR"
                    If jj = 9 Then coltext = "9TH QTR"
                    If jj = 10 Then coltext = "10TH QTR"
                    If jj = 11 Then coltext = "11TH QTR"
                    If jj = 12 Then coltext = "12TH QTR"
                    .MSHFlexGrid1.set_TextMatrix(0, colcnt, coltext)
                    .MSHFlexGrid1.set_ColWidth(colcnt, 1500)
                    .MSHFlexGrid1.set_ColAlignment(colcnt, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(colcnt, 7)
                    jj = jj + 1
                    ii = 0
                End If
            Next
            ' Months left over after the last full group get one more subtotal column. For
            ' example, 7 months with mo1 = 3 give two full groups plus a third column for the last
            ' month.
            If ii > 0 Then
                colcnt = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(colcnt + 1)
                If jj = 1 Then coltext = "1ST QTR"
                If jj = 2 Then coltext = "2ND QTR"
                If jj = 3 Then coltext = "3RD QTR"
                If jj = 4 Then coltext = "4TH QTR"
                If jj = 5 Then coltext = "5TH QTR"
                If jj = 6 Then coltext = "6TH QTR"
                If jj = 7 Then coltext = "7TH QTR"
                If jj = 8 Then coltext = "8TH QTR"
                If jj = 9 Then coltext = "9TH QTR"
                If jj = 10 Then coltext = "10TH QTR"
                If jj = 11 Then coltext = "11TH QTR"
                If jj = 12 Then coltext = "12TH QTR"
                .MSHFlexGrid1.set_TextMatrix(0, colcnt, coltext)
                .MSHFlexGrid1.set_ColWidth(colcnt, 1500)
                .MSHFlexGrid1.set_ColAlignment(colcnt, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(colcnt, 7)
            End If
            rsTmp = Nothing
            rsTmp = New ADODB.Recordset
            ' Lists each product having any target in the period, ordered by Groupname then Pname,
            ' which sets the row order. Months are matched on their formatted label text. Cursor
            ' type 3 (static) makes RecordCount usable in the test below.
            rsTmp.Open("Select Distinct Product.Pname As Product,Product.Pno1 As Pno1,Product.pack1 As Pack1,Product.pack2 As Pack2,Product.Groupname As Groupname From Target,Targetdetail,Product Where Target.Targetno = Targetdetail.Targetno And Targetdetail.Pno = Product.Pno1 And Format(Target.Targetmonth,'MMM yy') In (" & mntuple & ") Order By Product.Groupname,Product.Pname", Cn, 3, -1)
            Dim nRecords, nCount As String
            nRecords = CStr(rsTmp.RecordCount)
            Dim totamt As Double
            Dim lotot, tottot As Double
            Dim totrec As Integer
            Dim pno As String
            If nRecords > 0 Then
                Do Until rsTmp.EOF
                    If letterformat = 0 Then
                        nCount = rsTmp.AbsolutePosition
                        Dim nprogress As Integer
                        Dim stemp As String
                        nprogress = CInt(nCount)
                        stemp = " Quarterly Target Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        ' The progress window opens on the first record, and only when
                        ' letterformat is 0. If pmsProcessStatus returns True, the function exits
                        ' (the window is gone) after closing the recordset and connection, without
                        ' writing the log.
                        If Val(nprogress) = 1 Then
                            kk = pmsSetProcess("Please Wait !!! Preparing Report.....", stemp)
                        Else
                            If (pmsProcessStatus(kk, "")) Then
                                rsTmp.Close()
                                Cn.Close()
                                Exit Function
                            End If

                        End If
                        Dim cVal As String
                        cVal = "Gathering Information....."
                    End If

                    Dim rcnt As Integer
                    ' Each product appends one row at the bottom, and rcnt is the index of that
                    ' new row.
                    rcnt = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rcnt + 1
                    pno = rsTmp.Fields("PNO1").Value
                    myform.MSHFlexGrid1.set_TextMatrix(rcnt, 0, rsTmp.Fields("PRODUCT").Value)
                    Dim pack1, pack2 As String
                    pack1 = rsTmp.Fields("PACK1").Value
                    pack2 = rsTmp.Fields("PACK2").Value
                    ' Val keeps only a leading number, so a non-numeric pack value shows as 0 in
                    ' the "a X b" text.
                    myform.MSHFlexGrid1.set_TextMatrix(rcnt, 1, CStr(Val(pack1)) & " X " & CStr(Val(pack2)))
                    rsTarg = Nothing
                    rsTarg = New ADODB.Recordset
                    ' Sums over every month of the period for this product. Despite the names,
                    ' amount receives the quantity sum, which is shown in column 2. tqty receives
                    ' quantity times rate, which only feeds totamt.
                    rsTarg.Open("Select Sum(Targetdetail.Quantity) As Qty , Sum(Targetdetail.Quantity * Targetdetail.rate) As Amount " & _
                                "From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno " & _
                                "And Targetdetail.Pno = (" & Val(pno) & ") " & _
                                "And Format(Target.Targetmonth,'MMM yy') In (" & mntuple & ")", Cn, 3, -1)
                    Dim amount, tqty As Double
                    If Not IsDBNull(rsTarg.Fields("QTY").Value) Then
                        amount = rsTarg.Fields("Qty").Value
                    Else
                        amount = 0
                    End If
                    If Not IsDBNull(rsTarg.Fields("Amount").Value) Then
                        tqty = rsTarg.Fields("Amount").Value
                    Else
                        tqty = "0.00"
                    End If
                    If Not IsNothing(rsTarg) Then
                        If rsTarg.State = 1 Then rsTarg.Close()
                        rsTarg = Nothing
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(rcnt, 2, amount)

                    ' totamt is a value total, and it is what the grand-total row places under the
                    ' TGT (QTY) header.
                    totamt = Val(totamt) + Val(tqty)
                    ii = 0
                    colcnt = 3
                    ' Walks the months in the same order and with the same ii/mo1 grouping as the
                    ' header loop, so colcnt lands on matching columns. Changing the grouping in
                    ' one loop without the other shifts the data under the wrong headers.
                    For n = LBound(cnvmonth) To UBound(cnvmonth)
                        ii = ii + 1
                        rsTarg = Nothing
                        rsTarg = New ADODB.Recordset
                        ' One query runs per product per month, on top of the total query above.
                        rsTarg.Open("Select Sum(Targetdetail.Quantity) As Qty , Sum(Targetdetail.Quantity * Targetdetail.rate) As Amount " & _
                                    "From Target,Targetdetail Where Target.Targetno = Targetdetail.Targetno " & _
                                    "And Val(Targetdetail.Pno) = '" & Replace(pno, "'", "''") & "' " & _
                                    "And Format(Target.Targetmonth,'MMM yy') = '" & cnvmonth(n) & "'", Cn, 3, -1)
                        Dim amt1, tqty1 As Double
                        If Not IsDBNull(rsTarg.Fields("QTY").Value) Then
                            amt1 = rsTarg.Fields("Qty").Value
                        Else
                            amt1 = 0
                        End If

                        If Not IsDBNull(rsTarg.Fields("Amount").Value) Then
                            tqty1 = rsTarg.Fields("Amount").Value
                        Else
                            tqty1 = "0.00"
                        End If
                        If Not IsNothing(rsTarg) Then
                            If rsTarg.State = 1 Then rsTarg.Close()
                            rsTarg = Nothing
                        End If
                        ' The month cell shows the quantity. bal(n) gathers the value amount, and
                        ' lotot gathers quantities for the current group, which are written to the
                        ' subtotal column after mo1 months and then reset.
                        myform.MSHFlexGrid1.set_TextMatrix(rcnt, colcnt, amt1)

                        bal(n) = Val(bal(n)) + Val(tqty1)
                        lotot = Val(lotot) + Val(amt1)
                        colcnt = colcnt + 1
                        If Val(ii) = Val(mo1) Then
                            ii = 0
                            myform.MSHFlexGrid1.set_TextMatrix(rcnt, colcnt, lotot)
                            lotot = 0
                            colcnt = colcnt + 1
                        End If
                    Next
                    ' Writes the quantity of a leftover partial group into the trailing subtotal
                    ' column created by the header code.
                    If ii > 0 Then
                        ii = 0
                        myform.MSHFlexGrid1.set_TextMatrix(rcnt, colcnt, lotot)
                        lotot = 0
                    End If
                    totrec = totrec + 1
                    rsTmp.MoveNext()
                Loop
            End If
            If Not IsNothing(rsTmp) Then
                If rsTmp.State = 1 Then rsTmp.Close()
                rsTmp = Nothing
            End If
            Dim rcount As Integer
            ' The grand-total row appears only when there are at least two products. Two rows are
            ' appended: a blank spacer, then the total row at index rcount.
            If Val(totrec) > 1 Then
                rcount = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rcount + 1
                rcount = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rcount + 1
                ' cellbackcolor colours only the current cell, so row and col are set before each
                ' coloured cell.
                myform.mshflexgrid1.row = rcount
                myform.mshflexgrid1.col = 0
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rcount, 0, "GRAND TOTAL IN RS : ")
                myform.mshflexgrid1.row = rcount
                myform.mshflexgrid1.col = 2
                myform.mshflexgrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rcount, 2, totamt)
                ii = 0
                colcnt = 3
                For n = LBound(cnvmonth) To UBound(cnvmonth)
                    ii = ii + 1
                    myform.mshflexgrid1.row = rcount
                    myform.mshflexgrid1.col = colcnt
                    myform.mshflexgrid1.cellbackcolor = Color.Yellow
                    ' Month cells in the total row show the value sums from bal, not quantities.
                    ' tottot adds them up per group for the subtotal columns.
                    myform.MSHFlexGrid1.set_TextMatrix(rcount, colcnt, Format(Val(bal(n)), "########0.00"))
                    tottot = Val(tottot) + Val(bal(n))
                    colcnt = colcnt + 1
                    If Val(ii) = Val(mo1) Then
                        ii = 0
                        myform.mshflexgrid1.row = rcount
                        myform.mshflexgrid1.col = colcnt
                        myform.mshflexgrid1.cellbackcolor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(rcount, colcnt, Format(Val(tottot), "#######0.00"))
                        tottot = 0
                        colcnt = colcnt + 1

                    End If
                Next
                ' The trailing partial-group total is written without number formatting and
                ' without the yellow background.
                If ii > 0 Then
                    ii = 0
                    myform.MSHFlexGrid1.set_TextMatrix(rcount, colcnt, tottot)
                    tottot = 0
                End If
            End If
            ' One more empty row is appended. Together with the header row this normally leaves at
            ' least two rows, so FixedRows = 1 still leaves a non-fixed row.
            rcount = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rcount + 1
            If myform.MSHFlexGrid1.Rows > 1 Then
                myform.MSHFlexGrid1.FixedRows = 1
            Else
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.FixedRows = 1
            End If

            myform.text = "Quarterly Target Report"


            myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
            myform.Label3.Text = "Quarterly Target Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        End With
        ' kk is still 0 here when letterformat was not 0, because no progress window was opened.
        Call pmsCloseProcess(kk)
        ' The log receives the form caption and the first 200 characters of the period label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Cn.Close()
        ' Drops the recordset references and requests a garbage collection, so the released ADODB
        ' objects can be reclaimed.
        rsTarg = Nothing
        rsTmp = Nothing
        System.GC.Collect()
    End Function
End Class

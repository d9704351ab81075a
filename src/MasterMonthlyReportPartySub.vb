' Fills a form's MSHFlexGrid with a month-by-month report from one pass over a static ADODB
' recordset, sorted so the records fall into nested groups: a heading row for each report kind
' (Type), a bold row for each Area, and one row for each Hqr value. Each record's Amount goes into
' the column whose row-0 heading matches its sMonth, and into the last column. Type2 decides
' whether an amount is added (A), subtracted (B, D) or carried in d (C, D) into the month's first
' Type1 = 5 row. Two running arrays feed the optional HQR TOTAL rows and the yellow total row that
' closes each kind. The grid must already hold its month headings in row 0. Progress goes through
' SK_ModGlobal, and the run ends by showing the form and writing a user log entry.
Partial Public Class PmsMGTReportNet4

    Public Sub MasterMonthlyReportPartySub(ByVal myform As Object, ByVal constring As String, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TName As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' Any failing statement is skipped and the next one runs, so a bad field value or grid
        ' call never stops the report; it only leaves that step undone.
        On Error Resume Next
        Dim ErrObj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim i As Integer, cntcol As Integer, cntrow As Integer, cntlvl1 As Integer, cntlvl2 As Integer
        Dim lvl1totflag As Integer
        Dim Ltype As String, lastLtype As String, Lvl1name As String, lastLvl1name As String, Lvl2name As String, lastLvl2name As String
        Dim d As Double, d1 As Double, d2 As Double, amt As Double, rowno As Integer, tmpstr As String, colval As String
        Dim totcol As Integer
        Dim qrsteOBJ As New ADODB.Recordset
        Dim rsTemp As New ADODB.Recordset
        Dim LvL1Totalcol() As Object
        Dim LvL1Totalqty() As Object
        Dim ProcessT1 As Integer
        Dim reccnt As Long

        Dim sMonth As String
        Dim lastsMonth As String
        Dim lastScol As String

        ' Grid column i is stored at index i - 1 because column 0 holds labels, so the upper bound
        ' must be at least Cols - 2.
        ' P_TName holds the entry's report query. The order by kind, HQR, party and month is what
        ' the loop below walks; Check1 of the selection dialog turns the HQR total rows on.
        cntcol = myform.MSHFlexGrid1.get_Cols()
        lvl1totflag = IIf(SK_FrmCusparty.Check1.Checked, 1, 0)
        qrsteOBJ.Open(P_TName & " Order By Type1,Area,Hqr,Sdate,Type2", cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' A static cursor gives a real RecordCount, so zero here means no rows came back, the loop
        ' is skipped and only the final grid formatting runs.
        cntlvl2 = qrsteOBJ.RecordCount
        ProcessT1 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", "HQR/Party Wise Master Monthly Report")
        ' LvL1Totalcol is cleared at each new Area and each new kind, while LvL1Totalqty is
        ' cleared only at a new kind, so it holds the whole kind's total.
        ReDim LvL1Totalcol(cntcol)
        ReDim LvL1Totalqty(cntcol)
        With qrsteOBJ
            If cntlvl2 > 0 Then
                reccnt = .RecordCount
                Do Until .EOF
                    ' Polled once per record. When it returns True, the connection is closed and
                    ' the method returns without showing the form, closing the progress display or
                    ' writing the log.
                    If SK_ModGlobal.pmsProcessStatus(ProcessT1, "") = True Then cn.Close() : Exit Sub
                    Ltype = .Fields("Type").Value

                    ' A new kind begins. The previous kind's last HQR total and its kind total are
                    ' written first, while the arrays still hold them, and only then are the
                    ' arrays cleared.
                    If Ltype <> lastLtype Then 'Ltype
                        'finish lvl1
                        If cntlvl1 > 1 Then
                            ' cntlvl1 counts parties in the Area that is ending, so an Area with a
                            ' single party gets no HQR TOTAL row; its party row already shows the
                            ' same figures.
                            If lvl1totflag = 1 Then

                                rowno = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = rowno + 1

                                myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, "HQR TOTAL")

                                For i = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                                    myform.MSHFlexGrid1.set_TextMatrix(rowno, i, Format(Val(LvL1Totalcol(i - 1)), "########0.00"))
                                Next i
                            End If
                        End If
                        'end lvl1 total

                        If cntrow > 1 Then
                            ' cntrow stays at 0 until the first kind heading, so no total is
                            ' written before any data. tmpstr still holds the label of the kind
                            ' that is ending, because it is only reassigned further down.
                            rowno = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = rowno + 1
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, tmpstr)
                            myform.MSHFlexGrid1.Row = rowno
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.CellFontBold = True

                            For i = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                                myform.MSHFlexGrid1.Row = rowno
                                myform.MSHFlexGrid1.Col = i
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                myform.MSHFlexGrid1.CellFontBold = True
                                myform.MSHFlexGrid1.set_TextMatrix(rowno, i, Format(Val(LvL1Totalqty(i - 1)), "########0.00"))
                            Next i
                        End If

                        ' For the first kind rowno is still 0, so Rows becomes 1 and only the
                        ' heading row is kept. Later kinds leave one blank row before their
                        ' heading: with 10 rows, row 10 stays blank and the heading goes in row
                        ' 11.
                        If cntrow > 0 Then
                            rowno = myform.MSHFlexGrid1.Rows
                        End If

                        myform.MSHFlexGrid1.Rows = rowno + 1
                        rowno = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rowno + 1

                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, .Fields("Type").Value)

                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


                        ' Maps the kind to its total label. A kind not listed here keeps the
                        ' previous kind's label in tmpstr.
                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR TARGET" Then
                            tmpstr = "TARGET TOTAL"
                        End If
                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR PRIMARY" Then
                            tmpstr = "PRIMARY TOTAL"
                        End If
                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then
                            tmpstr = "CREDIT NOTE TOTAL"
                        End If
                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR NET SALE" Then
                            tmpstr = "NET SALE TOTAL"
                        End If
                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR SEC SALE" Then
                            tmpstr = "SEC SALE TOTAL"
                        End If
                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR COLLECTION" Then
                            tmpstr = "COLLECTION TOTAL"
                        End If

                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR INVENTORY" Then
                            tmpstr = "INVENTORY TOTAL"
                        End If

                        If qrsteOBJ.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then
                            tmpstr = "OUTSTANDINGS TOTAL"
                        End If

                        ' Clearing the names makes the Area and party checks below start new
                        ' groups even when the same Area or party carries over from the previous
                        ' kind. Resetting cntlvl1 keeps the Area check from writing a second HQR
                        ' TOTAL.
                        Lvl1name = ""
                        lastLvl1name = ""
                        Lvl2name = ""
                        lastLvl2name = ""
                        cntlvl1 = 0
                        cntrow = cntrow + 1
                        For i = LBound(LvL1Totalcol) To UBound(LvL1Totalcol)
                            LvL1Totalcol(i) = 0
                            LvL1Totalqty(i) = 0
                        Next i

                        'end lvl1

                    End If
                    lastLtype = .Fields("Type").Value

                    'GET LVL1 NAME
                    If Not IsDBNull(.Fields("Area").Value) Then
                        Lvl1name = .Fields("Area").Value
                    Else
                        ' Null areas are grouped under one label. The same substitution is made
                        ' for lastLvl1name, so the comparison stays consistent.
                        Lvl1name = "UNKNOWN HQR"

                    End If
                    'CHECK LVL1 OVER
                    If Lvl1name <> lastLvl1name Then

                        ' Writes the HQR total for the Area that just ended, under the same
                        ' one-party rule as at a kind change.
                        If cntlvl1 > 1 Then
                            If lvl1totflag = 1 Then

                                rowno = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = rowno + 1
                                myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, "HQR TOTAL")

                                For i = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                                    myform.MSHFlexGrid1.set_TextMatrix(rowno, i, Format(Val(LvL1Totalcol(i - 1)), "########0.00"))
                                Next i

                            End If
                        End If
                        'end lvl1 total

                        'new lvl1 starts

                        rowno = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rowno + 1
                        ' Area heading, in bold, in column 0; the cells to its right stay empty.
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, Lvl1name)

                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellFontBold = True
                        Lvl2name = ""
                        lastLvl2name = ""
                        cntlvl1 = 0
                        cntrow = cntrow + 1
                        ' Only the Area array is cleared here; LvL1Totalqty keeps running for the
                        ' kind total.
                        For i = LBound(LvL1Totalcol) To UBound(LvL1Totalcol)
                            LvL1Totalcol(i) = 0
                        Next i


                    End If

                    'GET LVL2 NAME
                    If Not IsDBNull(.Fields("Area").Value) Then
                        lastLvl1name = .Fields("Area").Value
                    Else
                        lastLvl1name = "UNKNOWN HQR"
                    End If
                    If Not IsDBNull(.Fields("Hqr").Value) Then
                        Lvl2name = .Fields("Hqr").Value
                    Else
                        Lvl2name = "UNKNOWN PARTY"
                    End If



                    'CHECK LVL2 OVER

                    If Lvl2name <> lastLvl2name Then

                        ' New party row. Every value cell starts at 0.00, so the Val sums below
                        ' start from zero and months without records still show a figure.
                        rowno = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rowno + 1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, Lvl2name)

                        sMonth = ""
                        lastsMonth = ""

                        ' Clearing d drops stock carried from the previous party, and d2 = 0 lets
                        ' this party's first Type1 = 5 row take in d.
                        d1 = 0
                        d2 = 0
                        d = 0
                        'INIT CONTENT
                        For i = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, i, "0.00")
                        Next i


                        ' Counts parties in the current Area for the one-party rule of the HQR
                        ' TOTAL rows.
                        cntlvl1 = cntlvl1 + 1


                    End If

                    If Not IsDBNull(.Fields("Hqr").Value) Then
                        lastLvl2name = .Fields("Hqr").Value
                    Else
                        lastLvl2name = "UNKNOWN PARTY"
                    End If

                    sMonth = .Fields("sMonth").Value

                    'GET COLNO
                    ' Each month takes the stock carried in d as its opening stock.
                    If sMonth <> lastsMonth Then
                        ' d2 = 0 marks that no Type1 = 5 row of this month has been applied yet.
                        d2 = 0


                        ' Finds the column whose row-0 heading equals the month text, ignoring
                        ' case and outer spaces. d1 is changed only when a heading matches.
                        For i = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                            colval = myform.MSHFlexGrid1.get_TextMatrix(0, i)
                            If LTrim(RTrim(UCase(sMonth))) = LTrim(RTrim(UCase(colval))) Then
                                d1 = i
                                Exit For
                            End If
                        Next i

                    End If
                    lastsMonth = .Fields("sMonth").Value

                    ' A null Amount counts as 0.
                    If Not IsDBNull(.Fields("Amount").Value) Then
                        amt = .Fields("Amount").Value
                    Else
                        amt = 0
                    End If

                    ' While d1 is 0, no cell is filled; only C amounts still build up d, in the
                    ' Else branch.
                    If d1 > 0 Then
                        'GET AMT CODE STARTS

                        ' The first secondary-sale row of a month takes in the opening stock
                        ' carried in d, which is added: taken off a row that is subtracted.
                        If .Fields("Type1").Value = 5 Then
                            ' Either way the cell gains d. Example: a D row of 40 last month left
                            ' d = 40. An A row of 100 becomes 140 and adds 140, while a B row of
                            ' 30 becomes -10 and so adds 10.
                            If d2 = 0 Then
                                If .Fields("Type2").Value = "A" Then amt = Val(amt) + Val(d) Else amt = Val(amt) - Val(d)
                            End If

                            ' d2 = 5 stops later rows of the same month from taking in d again,
                            ' and d is emptied once it has been used.
                            d2 = 5
                            d = 0
                        End If

                        If .Fields("Type2").Value = "A" Then

                            ' The cell is written as a sum, then re-read and formatted. The format
                            ' has no group separators, so Val can read the cell back on the next
                            ' record; Val would read 1,234.00 as 1.
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, d1, Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, d1)) + Val(amt))
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, d1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, d1)), "########0.00"))

                            'LvLTotalcol
                            LvL1Totalcol(d1 - 1) = Val(LvL1Totalcol(d1 - 1)) + Val(amt)
                            'LvLTotalqty
                            LvL1Totalqty(d1 - 1) = Val(LvL1Totalqty(d1 - 1)) + Val(amt)

                            ' The last column holds the party's running total over all months. It
                            ' feeds the same two arrays, so the total rows carry it too.
                            totcol = myform.MSHFlexGrid1.get_Cols() - 1

                            myform.MSHFlexGrid1.set_TextMatrix(rowno, totcol, Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, totcol)) + Val(amt))
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, totcol, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, totcol)), "########0.00"))

                            'LvLTotalcol
                            LvL1Totalcol(totcol - 1) = Val(LvL1Totalcol(totcol - 1)) + Val(amt)
                            'LvLTotalqty
                            LvL1Totalqty(totcol - 1) = Val(LvL1Totalqty(totcol - 1)) + Val(amt)
                        ' Same steps as A, with the amount subtracted.
                        ElseIf .Fields("Type2").Value = "B" Then

                            myform.MSHFlexGrid1.set_TextMatrix(rowno, d1, Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, d1)) - Val(amt))
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, d1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, d1)), "########0.00"))

                            'LvLTotalcol
                            LvL1Totalcol(d1 - 1) = Val(LvL1Totalcol(d1 - 1)) - Val(amt)
                            'LvLTotalqty
                            LvL1Totalqty(d1 - 1) = Val(LvL1Totalqty(d1 - 1)) - Val(amt)

                            totcol = myform.MSHFlexGrid1.get_Cols() - 1

                            myform.MSHFlexGrid1.set_TextMatrix(rowno, totcol, Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, totcol)) - Val(amt))
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, totcol, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, totcol)), "########0.00"))

                            'LvLTotalcol
                            LvL1Totalcol(totcol - 1) = Val(LvL1Totalcol(totcol - 1)) - Val(amt)
                            'LvLTotalqty
                            LvL1Totalqty(totcol - 1) = Val(LvL1Totalqty(totcol - 1)) - Val(amt)
                        ElseIf .Fields("Type2").Value = "C" Then

                            ' "C" amounts are not shown. They only build up d until the party's
                            ' first Type1 = 5 row of a month column.
                            d = Val(d) + Val(amt)


                        ' "D" rows, the closing stock, are subtracted like "B", and are also
                        ' carried in d as counted.
                        ElseIf .Fields("Type2").Value = "D" Then

                            myform.MSHFlexGrid1.set_TextMatrix(rowno, d1, Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, d1)) - Val(amt))
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, d1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, d1)), "########0.00"))

                            'LvLTotalcol
                            LvL1Totalcol(d1 - 1) = Val(LvL1Totalcol(d1 - 1)) - Val(amt)
                            'LvLTotalqty
                            LvL1Totalqty(d1 - 1) = Val(LvL1Totalqty(d1 - 1)) - Val(amt)

                            ' d takes the raw Amount rather than amt, so a change made by the
                            ' Type1 = 5 step is not carried. With d = 40 and this row 25, the cell
                            ' gains 15 (it loses amt = 25 - 40 = -15), while d becomes 25.
                            d = Val(d) + Val(.Fields("Amount").Value & "")
                            totcol = myform.MSHFlexGrid1.get_Cols() - 1

                            myform.MSHFlexGrid1.set_TextMatrix(rowno, totcol, Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, totcol)) - Val(amt))
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, totcol, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(rowno, totcol)), "########0.00"))

                            'LvLTotalcol
                            LvL1Totalcol(totcol - 1) = Val(LvL1Totalcol(totcol - 1)) - Val(amt)
                            'LvLTotalqty
                            LvL1Totalqty(totcol - 1) = Val(LvL1Totalqty(totcol - 1)) - Val(amt)

                        End If


                    Else

                        ' Without a month column, C amounts are still carried in d.
                        If .Fields("Type2").Value = "C" Then

                            d = Val(d) + Val(amt)

                        End If
                    End If

                    lastScol = Lvl1name & "-" & Lvl2name

                    .MoveNext()
                Loop


                ' After the last record, the last Area's HQR total and the last kind's total are
                ' written as at a kind change.
                If cntlvl1 > 1 Then
                    If lvl1totflag = 1 Then

                        rowno = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = rowno + 1
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, "HQR TOTAL")

                        For i = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                            myform.MSHFlexGrid1.set_TextMatrix(rowno, i, Format(Val(LvL1Totalcol(i - 1)), "########0.00"))
                        Next i

                    End If
                End If



                If cntrow > 1 Then


                    rowno = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rowno + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rowno, 0, tmpstr)
                    myform.MSHFlexGrid1.Row = rowno
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.CellFontBold = True

                    For i = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                        myform.MSHFlexGrid1.Row = rowno
                        myform.MSHFlexGrid1.Col = i
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.CellFontBold = True
                        myform.MSHFlexGrid1.set_TextMatrix(rowno, i, Format(Val(LvL1Totalqty(i - 1)), "########0.00"))
                    Next i

                End If
            End If
        End With


        cn.Close()

        ' The extra empty row keeps Rows above FixedRows even with no data. Then the month heading
        ' row and the name column are fixed.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.FixedCols = 1

        ' Rebuilds the caption font in bold, keeping its face and size.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The period in the caption comes only from cddt1 and cddt2; the rows come from whatever
        ' the query in P_TName returns.
        myform.Label3.Text = "HQR/Party Wise Master Monthly Report From " & Format(cddt1, "MMM yy") & " To " & Format(cddt2, "MMM yy")
        myform.Text = "HQR/Party Wise Master Monthly Report"
        SK_ModGlobal.pmsCloseProcess(ProcessT1)
        myform.Show()
        ' The log gets the form title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Closes again only if the connection is still open, since Close on a closed ADODB
        ' connection raises an error.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then
            cn.Close()
        End If
        ' myform is passed ByVal, so this only clears the local reference; the shown form stays
        ' open.
        myform = Nothing
    End Sub

End Class

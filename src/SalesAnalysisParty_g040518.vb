Imports System.Collections.Generic
Imports System.Globalization

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Turns the district selection into a list of plain integers for an IN clause. Each
    ''' comma-separated piece is trimmed of spaces and single quotes, parsed as an invariant-culture
    ''' integer and written back, and pieces that fail to parse are dropped. For example, " 3,'12',
    ''' x ,7" gives "3,12,7". Nothing or an empty value yields an empty string, because the single
    ''' empty piece does not parse.
    ''' </summary>
    Private Function DistrictIdList(ByVal ids As Object) As String
        Dim parts As New List(Of String)
        For Each item As String In Convert.ToString(ids).Split(","c)
            Dim n As Long
            ' Trimming spaces, then quotes, then spaces again handles both "'12'" and " ' 12 ' ".
            ' NumberStyles.Integer still accepts a leading sign, so "-4" is kept.
            If Long.TryParse(item.Trim().Trim("'"c).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
                ' Writing the parsed value back gives plain digits only; for example, "007"
                ' becomes "7".
                parts.Add(n.ToString(CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Builds the headquarters sales-analysis grid on myform. Each district selected in P_TPROD1
    ''' gets a yellow header row, followed by one row per party showing the period's primary sale,
    ''' inventory, the difference between the two, credit notes and collections, plus an all-time
    ''' outstanding balance. Each district then gets a total row, and a yellow grand-total row comes
    ''' last.
    ''' </summary>
    Public Sub SalesAnalysisParty_g040518(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' Errors are skipped and execution continues. Each sum is set to 0 before its field is
        ' read, so a failed query shows 0.00 rather than the previous party's figure.
        On Error Resume Next
        Dim COUNTER, headqname, sta As Object
        ' The dates are later placed between # delimiters, so a value that already holds # ends
        ' the method before the connection is opened or the form is touched.
        If InStr(p_Dt1, "#") > 0 Or InStr(p_Dt2, "#") > 0 Then Exit Sub
        Dim book As New ADODB.Connection
        ' The connection string is also stored in the shared ADOStrcnn field.
        ADOStrcnn = constring
        book.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs6 As New ADODB.Recordset
        Dim rs12 As New ADODB.Recordset
        Dim rs13 As New ADODB.Recordset
        Dim gt(10) As Double
        Dim t_sale As Double
        Dim i, rowcnt, j As Integer
        Dim s_sale, t_op, t_rec, f_close, t_bal As Double
        Dim distno As Integer
        Dim RFilt(12) As String
        Dim tcst, cr_note, cst, pcode, pc_sale, tstk, sec_sale, ln As Double
        Dim PROders, PROGRESS1 As Long
        Dim PROIND As String

        ' Four rows leave row 0 for the headings and row 2 for the first district header. Two
        ' fixed columns keep the code and name visible while the amount columns scroll.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(8)
        myform.MSHFlexGrid1.FixedCols = 2
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
        myform.Text = "Sales Analysis For Head Quarter"
        myform.Label3.Text = "Sales Analysis For H. Qtr. From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

        RFilt(1) = "Code"
        RFilt(2) = "Party Name"
        RFilt(3) = "Pry. Sale"
        RFilt(4) = "Stock Hold"
        RFilt(5) = "Sec. Sale"
        RFilt(6) = "Credit Note"
        RFilt(7) = "Collection"
        RFilt(8) = "Outstanding"

        ' RFilt(1..8) fill grid columns 0..7, hence the i + 1 offset.
        For i = 0 To 7
            myform.MSHFlexGrid1.set_TextMatrix(0, i, RFilt(i + 1))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)

        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)

        ' Alignment 1 is left-centre and 7 is right-centre, so codes and names align left and the
        ' six amount columns align right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)

        ' rowcnt is the next grid row to write. Every step below that moves rowcnt grows Rows by
        ' the same amount, so Rows stays equal to rowcnt + 2.
        rowcnt = 2

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Dim rscustomer As New ADODB.Recordset
        Dim rsparty As New ADODB.Recordset

        Dim strSql As String
        ' DistrictIdList reduces P_TPROD1 to parsed integers, so the IN list holds only numbers
        ' and commas. An empty selection leaves the list empty.
        strSql = "select district.districtname,district.districtno from district WHERE DISTRICT.DISTRICTNO IN(" & DistrictIdList(P_TPROD1) & ") order by district.districtname"

        ' A static cursor makes RecordCount and AbsolutePosition hold real values for the progress
        ' logic.
        rscustomer.Open(strSql, book, ADODB.CursorTypeEnum.adOpenStatic)

        If rscustomer.RecordCount > 0 Then rscustomer.MoveFirst()


        PROders = rscustomer.RecordCount
        While (rscustomer.EOF = False)
            'progress bar ................

            If letterformat = 0 Then

                ' AbsolutePosition is 1 for the first district, which opens the progress window
                ' and keeps its handle in sta. For later districts a True result from
                ' pmsProcessStatus closes rscustomer and the connection and exits. rsparty is
                ' already closed at that point, because each district closes it after its party
                ' loop.
                COUNTER = rscustomer.AbsolutePosition

                PROGRESS1 = COUNTER
                headqname = "Sales Analysis For Head Quarter " & cdt1 & " To " & cdt2
                If Val(PROGRESS1) = 1 Then
                    sta = pmsSetProcess("Please Wait !!! Preparing Report.....", headqname)
                Else
                    If pmsProcessStatus(sta, "") = True Then rscustomer.Close() : book.Close() : Exit Sub
                End If

                PROIND = "Gathering Information....."
                '...............................


            End If


            distno = rscustomer.Fields("districtno").Value
            ' Str gives a non-negative number a leading space, which LTrim/RTrim remove before the
            ' number goes into the SQL.
            strSql = "select party.* from party where partydistrict = " & LTrim(RTrim(Str(distno)))


            rsparty.Open(strSql, book, ADODB.CursorTypeEnum.adOpenStatic)
            If rsparty.RecordCount > 0 Then rsparty.MoveFirst()

            ' These are the per-district accumulators: t_sale for column 2, t_op for column 3,
            ' s_sale for column 4, cr_note for column 5, t_rec for column 6 and f_close for column
            ' 7. tcst stays 0 and fills with 0.00 any cell whose sum is not written.
            t_sale = 0
            s_sale = 0
            t_op = 0
            t_rec = 0
            f_close = 0
            tcst = 0
            cr_note = 0

            ' CellBackColor paints the current cell, so Row and Col are set first. Adding two rows
            ' after the header leaves a blank row before the first party.
            myform.MSHFlexGrid1.Row = rowcnt
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, rscustomer.Fields("districtname").Value + "    " + LTrim(RTrim(Str(rscustomer.Fields("districtno").Value))))
            rowcnt = rowcnt + 2
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2

            While rsparty.EOF = False

                pcode = rsparty.Fields("pcode").Value
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, Str(rsparty.Fields("pcode").Value))
                myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, rsparty.Fields("pname").Value)

                cst = 0


                'begin primery sales

                strSql = "select sum(gross) as m7 from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(pcode))) & ")"

                ' rs12 stays open through the inventory step, because its sale total is read again
                ' for column 4.
                rs12.Open(strSql, book, ADODB.CursorTypeEnum.adOpenStatic)
                pc_sale = 0
                If (IsDBNull(rs12.Fields("m7").Value) = False) Then
                    pc_sale = rs12.Fields("m7").Value
                End If
                ' Only a positive sum is written and added to t_sale; a zero, negative or NULL sum
                ' shows 0.00.
                If pc_sale > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(pc_sale, "########0.00"))
                    t_sale = t_sale + pc_sale

                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(tcst, "########0.00"))
                End If


                'end primery sales
                'begin stock on hold
                tstk = 0
                strSql = "select sum(amount) as m3 from inventory where ((dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(pcode))) & ")"

                ' rs1 is opened for the inventory sum and closed right after its one read.
                rs1.Open(strSql, book, ADODB.CursorTypeEnum.adOpenStatic)
                pc_sale = 0
                If (IsDBNull(rs1.Fields("m3").Value) = False) Then
                    pc_sale = rs1.Fields("m3").Value
                End If

                rs1.Close()

                '     end store on hold 
                'begin Secondary sales

                sec_sale = 0
                ' sec_sale reads the still-open rs12, so it equals the period gross in column 2,
                ' and column 4 shows that gross minus the inventory sum. For example, a gross of
                ' 4200 and inventory of 700 show 700.00 and 3500.00, adding 3500 to s_sale and 700
                ' to t_op.
                If (IsDBNull(rs12.Fields("m7").Value) = False) Then
                    sec_sale = rs12.Fields("m7").Value
                End If


                ' When both sums are zero or negative, both cells show 0.00. If only inventory is
                ' positive, column 4 is negative; for example, a gross of 0 and inventory of 150
                ' give -150.00.
                If pc_sale > 0 Or sec_sale > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(pc_sale, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 4, Format((sec_sale - pc_sale), "########0.00"))
                    s_sale = s_sale + (sec_sale - pc_sale)
                    t_op = t_op + pc_sale
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(tcst, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 4, Format(tcst, "########0.00"))

                End If

                '      end seconday sales
                'begin credit note
                cst = 0
                ' rs12 has to be closed here before it can be reopened on the credit query.
                rs12.Close()

                strSql = "select sum(gross) as m7 from credit where ((creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode =" & LTrim(RTrim(Str(pcode))) & ")"

                rs12.Open(strSql, book, ADODB.CursorTypeEnum.adOpenStatic)
                pc_sale = 0
                If (IsDBNull(rs12.Fields("m7").Value) = False) Then
                    pc_sale = rs12.Fields("m7").Value
                End If
                ' Credit notes use <> 0, so a negative credit sum is shown and lowers cr_note.
                If pc_sale <> 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, Format(pc_sale, "########0.00"))
                    cr_note = cr_note + pc_sale
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, Format(tcst, "########0.00"))
                End If

                rs12.Close()
                cst = 0
                'end credit note
                'begin collection

                strSql = "select sum(cramount) as m7 from moneydetail where ((mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode=" & LTrim(RTrim(Str(pcode))) & ")"

                rs12.Open(strSql, book, ADODB.CursorTypeEnum.adOpenStatic)
                pc_sale = 0
                If (IsDBNull(rs12.Fields("m7").Value) = False) Then
                    pc_sale = rs12.Fields("m7").Value
                End If
                If pc_sale > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(pc_sale, "########0.00"))
                    t_rec = t_rec + pc_sale
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(tcst, "########0.00"))
                End If

                'end 
                rs12.Close()


                'begin outstanding 
                strSql = "select sum(gross-paid) as m7 from sale where pcode =" & LTrim(RTrim(Str(pcode)))

                ' Outstanding has no date condition: it is gross minus paid over every sale row of
                ' the party. Only a positive balance is shown and added to f_close.
                rs12.Open(strSql, book, ADODB.CursorTypeEnum.adOpenStatic)
                pc_sale = 0
                If (IsDBNull(rs12.Fields("m7").Value) = False) Then
                    pc_sale = rs12.Fields("m7").Value
                End If


                rs12.Close()
                If pc_sale > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(pc_sale, "########0.00"))
                    f_close = f_close + pc_sale
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(tcst, "########0.00"))
                End If

                'end outstanding

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rowcnt = rowcnt + 1
                rsparty.MoveNext()
                ' j counts the parties of the current district. It starts at 0 and is reset after
                ' the total row uses it.
                j = j + 1

            End While

            rsparty.Close()

            ln = rowcnt - 1

            ' The total row sits directly below the last party, with the party count in column 1.
            ' Each accumulator is written, added into gt and cleared for the next district.
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, "Total")
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 1, Val(j))
            gt(1) = gt(1) + j
            j = 0

            'add to grand total
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 2, Format(t_sale, "########0.00"))
            gt(2) = gt(2) + t_sale  'pry sale
            t_sale = 0
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 3, Format(t_op, "########0.00"))
            gt(3) = gt(3) + t_op    'stock on hold
            t_op = 0
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 4, Format(s_sale, "########0.00"))
            gt(4) = gt(4) + s_sale  'sec sale
            s_sale = 0


            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 5, Format(cr_note, "########0.00"))
            gt(5) = gt(5) + cr_note

            cr_note = 0
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 6, Format(t_rec, "########0.00"))
            gt(6) = gt(6) + t_rec
            t_bal = 0

            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 7, Format(f_close, "########0.00"))
            gt(7) = gt(7) + f_close
            f_close = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rowcnt = rowcnt + 1

            rscustomer.MoveNext()

        End While


        ' Adding two leaves two blank rows before the grand total; for example, a last district
        ' total on row 9 puts the grand total on row 12.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        rowcnt = rowcnt + 2
        myform.MSHFlexGrid1.Row = rowcnt
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(rowcnt, 0, "G Total")


        i = 0
        i = 1
        ' gt(1..7) map onto columns 1..7, with each cell selected first so it can be painted
        ' yellow. The wider mask keeps the same two-decimal style with room for more digits.
        For i = 1 To 7
            myform.MSHFlexGrid1.Row = rowcnt
            myform.MSHFlexGrid1.Col = i
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcnt, i, Format(gt(i), "##########0.00"))

        Next i


        pmsCloseProcess(sta)
        ' rscustomer has reached EOF but is still open, so it is closed together with the
        ' connection.
        rscustomer.Close()
        book.Close()
    End Sub


End Class

' Builds an outstanding-dues report for one MSR on a form's grid, splitting each open amount into
' four age buckets whose limits come from the parameter table. The MSR number is read from the end
' of the form's combo text. Each partysharedetail row for that MSR inside the date range names a
' party, and each such party with at least one open document gets two things: an information block
' down column 0, and one detail row per document in columns 1 to 11. Opening-balance documents are
' listed first, then sales, transfer-outs, credits, money receipts and journals are written day by
' day from cdt1 to cdt2. Per-party totals close each block and running grand totals fill the last
' row, while one ADODB connection serves every query and a True answer from the progress-bar check
' ends the run early.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' cdt1 and cdt2 bound the day-by-day document scan and the opening and closing balance
    ''' lookups, constring opens the one connection used throughout, and loginoperator goes to the
    ''' user log at the end. myform is late bound under Option Strict Off, so Combo1, Label3, Text
    ''' and MSHFlexGrid1 with the grid members used below are only resolved at run time.
    ''' </summary>
    Public Sub AgeOutMsrMgt(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal loginoperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' With On Error Resume Next, any statement that raises an error is skipped and the next
        ' line runs. A missing field or a failed query therefore leaves blank or partial cells
        ' instead of stopping the report, and code added here cannot expect exceptions to reach
        ' the caller.
        On Error Resume Next
        Dim i As Object
        Dim ErrorTrail As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        ' This single connection is used by every recordset, by ReturnBalance and by
        ' AsmOpenStaticRecordset. It is closed before each early exit and again after the grand
        ' total is written.
        cn1.Open(constring)
        Dim Y As Integer
        Dim Msrno As Long
        Dim A, a2Srno, a1Srno As Integer
        Dim Amount11, Pending, Amount12, Amount13, FinalAmount, coamt As Double
        Dim pname1, Narr As String
        Dim i5, l, n, D, C, m As Integer
        Dim DrTot, Tpdamt, tpdamt1, bsvartamt, bsvartamt1, Nopbal, TotCRT, amount1, opposcr As Double
        Dim msno, OutstandingAge1, OutstandingAge2, OutstandingAge3 As String
        Dim myRs10, myRs12, myRs3, myRs15, myRs18, myRs11, myRs14, myRs21, myRs22, myRs4, myRs5, myRs7, myRs1, myRs13 As New ADODB.Recordset
        Dim newd As Date
        Dim SMR As Integer
        Dim mdate1 As Date
        Dim WDate, WDate1 As Object
        Dim Fields(12) As String
        Dim tmsrno As Integer
        Dim BFOPTotal As Double
        Dim z1 As String
        Dim xdt1 As Date
        Dim Wdate2 As Date

        Dim comboText As String = myform.Combo1.Text
        Dim spacePos As Integer
        ' Scans backwards for the last space so that only the trailing word of the combo text is
        ' taken. For "RAJ KUMAR 12" the loop stops at position 10, and Mid from position 11 gives
        ' "12".
        For spacePos = Len(comboText) To 1 Step -1
            If Mid(comboText, spacePos, 1) = " " Then
                Exit For
            End If
        Next
        ' When the text has no space, the loop runs out with spacePos at 0, Mid starts at 1, and
        ' Val reads the leading digits of the whole text. Empty text gives 0, so no
        ' partysharedetail rows match and only the grand total row of zeros is drawn.
        SMR = Val(Mid(comboText, spacePos + 1, Len(comboText)))

        ' The form is shown before any data is read, so the report is built on a visible form.
        myform.Show()

        ' ReturnDate is handed a copy of cdt2 together with WDate and WDate1. Those two values
        ' then form the sdate range of the partysharedetail query, so the set of parties listed
        ' depends on what ReturnDate puts in them, not directly on cdt1.
        Wdate2 = cdt2
        ReturnDate(Wdate2, WDate, WDate1)

        Pending = 0
        ' Row 0 is the fixed header row. The first party block starts at row 2, and rows are added
        ' one at a time as lines are written.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(12)
        myform.MSHFlexGrid1.Fixedrows = 1
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| MSR Wise Age Wise Outstanding ||"

        myform.Label3.Text = "MSR Wise Age Wise OutStanding "

        myRs21 = Nothing
        myRs21 = New ADODB.Recordset
        ' Only the row the recordset opens on is read. Its three age limits and its toutreportword
        ' field are used for the whole run, so myRs21 must stay open until the cleanup after the
        ' party loop.
        myRs21.Open("select * from parameter", cn1, ADODB.CursorTypeEnum.adOpenStatic)

        ' The age limits are kept as text and turned into numbers with Val at each comparison, so
        ' a non-numeric value compares as 0.
        OutstandingAge1 = myRs21.Fields("outstandingage1").Value.ToString
        OutstandingAge2 = myRs21.Fields("outstandingage2").Value.ToString
        OutstandingAge3 = myRs21.Fields("outstandingage3").Value.ToString

        Fields(1) = "PARTY INFO"
        Fields(2) = "NO"
        Fields(3) = "AMT"
        Fields(4) = "DATE"
        Fields(5) = "LR DATE"
        Fields(6) = "DUE DATE"
        ' With limits 30, 60 and 90 the four bucket headers read "30 DAYS", "30-60 DAYS", "60-90
        ' DAYS" and "> 90 DAYS". LTrim and RTrim remove the leading space that Str puts before a
        ' positive number.
        Fields(7) = LTrim(RTrim(Str(OutstandingAge1))) & " DAYS"
        Fields(8) = LTrim(RTrim(Str(OutstandingAge1))) & "-" & LTrim(RTrim(Str(OutstandingAge2))) & " DAYS"
        Fields(9) = LTrim(RTrim(Str(OutstandingAge2))) & "-" & LTrim(RTrim(Str(OutstandingAge3))) & " DAYS"
        Fields(10) = "> " & LTrim(RTrim(Str(OutstandingAge3))) & " DAYS"
        Fields(11) = "TOTAL"
        Fields(12) = "NARRATION"

        ' Fields is filled from index 1, so column i takes Fields(i + 1). Column 6 gets the first
        ' bucket and column 10 the row total.
        For i = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, i, Fields(i + 1))

        Next
        ' Alignment 1 is left-centre and 7 is right-centre in the flex grid, so the amount column
        ' and the bucket and total columns line up on the right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        ' The fixed header row gets the same alignments as the data, so each header sits over its
        ' values.
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 1)

        ' Column 0 is the widest because it carries the name, HQtr, phone and balance lines.
        ' Column 11 is next widest because it carries narrations and remarks.
        myform.MSHFlexGrid1.set_ColWidth(0, 4000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)
        myform.MSHFlexGrid1.set_ColWidth(11, 3000)

        ' JK_ReSetProgressbar with the same title is polled at many points below. Each time it
        ' returns True, the connection is closed and the Sub returns at once, leaving the grid
        ' with whatever rows were already written.
        JK_ShowProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", myform, 0, 0, "")


        myRs22 = Nothing
        myRs22 = New ADODB.Recordset
        ' WDate and WDate1 are formatted as month-day-year between # signs.
        ' Cursor type 3 is a static cursor, which gives the RecordCount guards below a real count.
        myRs22.Open("select partysharedetail.* from partysharedetail where (msrno=" & LTrim(RTrim(Str(SMR))) & " and sdate between #" _
            & Format(WDate, "MM-dd-yyyy") & "# and #" & Format(WDate1, "MM-dd-yyyy") & "#)", cn1, 3)

        ' RecordCount is tested before MoveFirst because MoveFirst on an empty recordset raises an
        ' error. The same guard comes before every rewind below.
        If myRs22.RecordCount > 0 Then
            myRs22.MoveFirst()
        End If

        ' A is the next row for the party information lines in column 0, and a1Srno is the last
        ' row used by document lines in columns 1 to 11. The two advance side by side and are
        ' brought together when each party's total row is placed.
        A = 2
        a1Srno = 1
        ' These five grand totals run across all parties and are reset only here. They feed the G
        ' TOTAL row, while the per-party totals are reset for each party.
        Amount11 = 0
        Amount12 = 0
        Amount13 = 0
        FinalAmount = 0
        coamt = 0

        ' There is one pass per partysharedetail row, so a party that appears in two rows for this
        ' MSR in the range is drawn twice, and its amounts are counted twice in the grand totals.
        Do While Not myRs22.EOF

            Y = myRs22.AbsolutePosition
            Msrno = Y
            z1 = "MSR Wise Age Wise OutStanding "

            If Val(Msrno) = 1 Then
            End If

            C = 0
            ' The party code selects the party record, its district and all six document sources
            ' for this pass. It is sent as a Double to the parameterised queries.
            tmsrno = myRs22.Fields("partycode").Value
            ' The party's own row and its HQtr give the name, city, phone and HQtr lines below.
            myRs3 = AsmOpenStaticRecordset(cn1, "select * from party where pcode = ?", New List(Of Object) From {CDbl(tmsrno)})
            ' The district joined through party.partydistrict supplies the HQtr lines. A party
            ' with no matching district gets no HQtr line.
            myRs11 = AsmOpenStaticRecordset(cn1, "select district.* from district inner join party on district.districtno = party.partydistrict where party.pcode = ?", New List(Of Object) From {CDbl(tmsrno)})

            If myRs3.RecordCount > 0 Then

                myRs3.MoveFirst()
            End If

            Do While Not myRs3.EOF
                If myRs3.RecordCount > 0 Then
                    pname1 = myRs3.Fields("pname").Value
                Else
                    MsgBox("party Not Found")
                End If
                myRs3.MoveNext()
            Loop

            If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then

                cn1.Close()
                Exit Sub

            End If

            a2Srno = 0
            myRs4 = Nothing
            myRs4 = New ADODB.Recordset
            ' Opening-balance documents have no date filter, so every Distribution row with an
            ' unpaid part is listed, whatever cdt1 and cdt2 are.
            myRs4.Open("select openingbalance.* from openingbalance where paid < dramount and type = 'Distribution' and pcode = " & LTrim(Str(tmsrno)) & " order by [no1]", cn1, 3)

            If myRs4.RecordCount > 0 Then
                ' C counts how many of the six document sources have any open row for this party.
                ' It starts at 0 for each party, and only a non-zero count lets the party be
                ' drawn.
                C = C + 1

                myRs4.MoveFirst()
                Do While Not myRs4.EOF
                    a2Srno = a2Srno + 1

                    myRs4.MoveNext()
                Loop

            End If

            '--Sale
            myRs5 = Nothing
            myRs5 = New ADODB.Recordset
            ' Sales and transfer-outs are open when paid is below gross; ordering by date and
            ' number sets the order of same-day rows.
            myRs5.Open("select sale.* from sale where paid < gross  and pcode = " & LTrim(Str(tmsrno)) & " order by [invdate],[invno]", cn1, 3)
            If myRs5.RecordCount > 0 Then
                C = C + 1
                myRs5.MoveFirst()
                Do While Not myRs5.EOF
                    Pending = Pending + 1

                    myRs5.MoveNext()
                Loop

            End If

            If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                cn1.Close()
                Exit Sub

            End If

            i5 = 0
            myRs7 = Nothing
            myRs7 = New ADODB.Recordset
            ' Credits are picked when paid differs from gross, so a credit with paid above gross
            ' is also read.
            myRs7.Open("select credit.* from credit where paid <> gross and pcode = " & LTrim(Str(tmsrno)) & " order by [creditdate],[creditno]", cn1, 3)

            If myRs7.RecordCount > 0 Then
                C = C + 1
                myRs7.MoveFirst()

                Do While Not myRs7.EOF

                    i5 = i5 + 1


                    myRs7.MoveNext()
                Loop
            End If

            D = 0
            myRs1 = Nothing
            myRs1 = New ADODB.Recordset
            myRs1.Open("select transferout.* from transferout where paid < gross and pcode = " & LTrim(Str(tmsrno)) & " Order by [invdate],[invno]", cn1, 3)

            If myRs1.RecordCount > 0 Then
                C = C + 1
                myRs1.MoveFirst()
                Do While Not myRs1.EOF
                    Pending = Pending + 1
                    myRs1.MoveNext()
                Loop

            End If


            m = 0
            myRs13 = New ADODB.Recordset
            ' Money receipts are open when paid is below cramount, and each open part is later
            ' written as a negative amount.
            myRs13.Open("select moneydetail.* from moneydetail where paid < cramount and pcode = " & LTrim(Str(tmsrno)) & " order by [mdate],[mno]", cn1, 3)

            If myRs13.RecordCount > 0 Then
                C = C + 1
                myRs13.MoveFirst()
                Do While Not myRs13.EOF
                    m = m + 1
                    myRs13.MoveNext()
                Loop
            End If

            l = 0


            myRs12 = Nothing
            myRs12 = New ADODB.Recordset
            ' A journal line is picked when it has an unpaid part on either side. The amount shown
            ' later is the whole debit or credit, not the unpaid part.
            myRs12.Open("select journaldetail.* from journaldetail where (paid < dramount or paid < cramount) and pcode = " & LTrim(Str(tmsrno)) & " order by [mdate],[mno]", cn1, 3)

            If myRs12.RecordCount > 0 Then
                C = C + 1
                myRs12.MoveFirst()
                Do While Not myRs12.EOF
                    n = n + 1
                    myRs12.MoveNext()
                Loop
            End If


            If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then

                cn1.Close()
                Exit Sub

            End If
            ' A party with no open document in any source is skipped completely: no name, no
            ' balances and no total row.
            If C > 0 Then

                If myRs5.RecordCount > 0 Then

                    myRs5.MoveFirst()

                End If


                If myRs13.RecordCount > 0 Then

                    myRs13.MoveFirst()

                End If

                ' newd walks from cdt1 to cdt2. The six per-party totals start at zero here for
                ' every party.
                newd = cdt1
                DrTot = 0
                Tpdamt = 0
                tpdamt1 = 0
                bsvartamt = 0
                bsvartamt1 = 0
                Nopbal = 0

                myform.MSHFlexGrid1.Row = A
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                Narr = ""
                ' The recordset is rewound because the earlier loop left it at EOF. The name line
                ' always comes from the first party record.
                If myRs3.RecordCount > 0 Then myRs3.MoveFirst()

                Narr = "Name : " + myRs3.Fields("pname").Value

                ' The city is added only when it is not blank, giving for example "Name : SHARMA
                ' TRADERS, PUNE" or just "Name : SHARMA TRADERS".
                If Len(LTrim(RTrim((myRs3.Fields("city").Value)))) > 0 Then
                    Narr = Narr + ", " + myRs3.Fields("city").Value
                End If

                myform.MSHFlexGrid1.set_TextMatrix(A, 0, Narr)

                If myRs11.RecordCount > 0 Then
                    myRs11.MoveFirst()
                End If
                ' Each district row moves A down one and adds one grid row, so the HQtr lines sit
                ' directly below the name in yellow.
                Do While Not myRs11.EOF

                    A = A + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    If myRs11.RecordCount > 0 Then
                        myform.MSHFlexGrid1.Row = A
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        myform.MSHFlexGrid1.set_TextMatrix(A, 0, "HQtr : " + myRs11.Fields("districtname").Value)
                    End If
                    myRs11.MoveNext()

                Loop

                If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                    cn1.Close()
                    Exit Sub

                End If

                A = A + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                myform.MSHFlexGrid1.Row = A
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                ' Both phone fields are joined with a comma; an empty second number leaves a
                ' trailing comma.
                myform.MSHFlexGrid1.set_TextMatrix(A, 0, "PH :" + myRs3.Fields("phone1").Value + "," + myRs3.Fields("phone2").Value)

                ' The opening balance is taken from ReturnBalance at cdt1 and shown only as text.
                ' It is not added to any column total.
                BFOPTotal = ReturnBalance(tmsrno, cdt1, cn1, "")

                A = A + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                myform.MSHFlexGrid1.Row = A
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(A, 0, "OP BALANCE : " & Format(BFOPTotal, "########0.00"))

                BFOPTotal = 0
                ' The closing figure is asked for at the day after cdt2, so that the last day of
                ' the range is inside it.
                BFOPTotal = ReturnBalance(tmsrno, cdt2.AddDays(1), cn1, "")

                A = A + 1

                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                myform.MSHFlexGrid1.Row = A
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(A, 0, "CL BALANCE : " & Format(BFOPTotal, "########0.00"))

                If myRs4.RecordCount > 0 Then
                    myRs4.MoveFirst()
                End If
                ' Opening-balance documents are written before the day loop, so they always come
                ' first in a party's list, whatever their dates. Each one adds a grid row.
                Do While Not myRs4.EOF
                    a1Srno = a1Srno + 1

                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 1, "Opn. - " + LTrim(myRs4.Fields("no1").Value))
                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(myRs4.Fields("dramount").Value, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 3, Format(myRs4.Fields("date").Value, "dd/MM/yy"))
                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 5, Format(myRs4.Fields("duedate").Value, "dd/MM/yy"))


                    ' The document date is only copied when the field has text; the result feeds
                    ' the age test below.
                    If (myRs4.Fields("date").Value.ToString <> "") Then
                        xdt1 = myRs4.Fields("date").Value
                    Else
                        xdt1 = Nothing
                    End If

                    ' DateDiff counts days from the document date to now, so a document dated 45
                    ' days before today is 45 days old and goes to the second bucket.
                    ' Age is taken from the clock at run time, not from cdt2, so the same data can
                    ' fall into other buckets on a later day.
                    If DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge1) Then

                        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format(myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value, "########0.00"))

                        Tpdamt = Tpdamt + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                        Amount11 = Amount11 + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                    ElseIf DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge2) Then
                        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 7, Format(myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value, "########0.00"))
                        tpdamt1 = tpdamt1 + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                        Amount12 = Amount12 + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)

                    ElseIf DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge3) Then
                        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 8, Format(myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value, "########0.00"))
                        bsvartamt = bsvartamt + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                        Amount13 = Amount13 + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                    Else
                        ' With limits 30, 60 and 90, a document 100 days old with dramount 500 and
                        ' paid 200 puts 300.00 in column 9. That 300 is also added to bsvartamt1
                        ' and FinalAmount.
                        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 9, Format(myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value, "########0.00"))

                        bsvartamt1 = bsvartamt1 + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                        FinalAmount = FinalAmount + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                    End If

                    ' Column 10 repeats the unpaid amount of the row, so for each row the four
                    ' bucket columns add up to column 10.
                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format(myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value, "########0.00"))

                    ' Nopbal is the party's total of column 10 and coamt is the running total
                    ' across all parties. Every document kind adds to or subtracts from both.
                    Nopbal = Nopbal + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)
                    coamt = coamt + (myRs4.Fields("dramount").Value - myRs4.Fields("paid").Value)


                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 11, myRs4.Fields("narration").Value)

                    myRs4.MoveNext()
                Loop

                If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                    cn1.Close()
                    Exit Sub

                End If

                ' The range is inclusive. cdt1 on the 1st and cdt2 on the 3rd gives three passes,
                ' and on each pass every source is scanned in full. A 31-day range with 40 open
                ' sales therefore makes 1240 sale checks. Documents dated outside the range are
                ' never written.
                Do While Not newd > cdt2

                    If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                        cn1.Close()
                        Exit Sub

                    End If

                    ' Each source is rewound on every day, because the previous day's scan left it
                    ' at EOF.
                    If myRs5.RecordCount > 0 Then
                        myRs5.MoveFirst()
                    End If

                    Do While Not myRs5.EOF

                        If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                            cn1.Close()
                            Exit Sub

                        End If

                        ' A row is written only on the day its date equals newd exactly. Within a
                        ' day, the order of rows is sales, transfer-outs, credits, money receipts,
                        ' then journals.
                        If myRs5.Fields("invdate").Value = newd Then
                            ' A new grid row is added only once the document lines have caught up
                            ' with the information lines. For example, with A at 6 and a1Srno at
                            ' 3, row 4 already exists and is reused.
                            If a1Srno >= A Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                            a1Srno = a1Srno + 1
                            ' The number is prefixed with "Dist. - " to mark the row as a sale.
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 1, "Dist. - " + LTrim(myRs5.Fields("invno").Value))

                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(myRs5.Fields("gross").Value, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 3, Format(myRs5.Fields("invdate").Value, "dd/MM/yy"))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 4, Format(myRs5.Fields("lrdate").Value, "dd/MM/yy"))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 5, Format(myRs5.Fields("duedate").Value, "dd/MM/yy"))
                            If (myRs5.Fields("invdate").Value.ToString <> "") Then
                                xdt1 = myRs5.Fields("invdate").Value
                            Else
                                xdt1 = Nothing
                            End If
                            ' Sales are aged by invoice date against the same three limits,
                            ' counting days to the current clock.
                            If DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge1) Then
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format(myRs5.Fields("gross").Value - myRs5.Fields("paid").Value, "########0.00"))
                                Tpdamt = Tpdamt + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                                Amount11 = Amount11 + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value

                            ElseIf (Not (DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge1))) And CBool(OutstandingAge1) And (DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge2)) Then
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 7, Format(myRs5.Fields("gross").Value - myRs5.Fields("paid").Value, "########0.00"))
                                tpdamt1 = tpdamt1 + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                                Amount12 = Amount12 + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                            ElseIf DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge3) Then
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 8, Format(myRs5.Fields("gross").Value - myRs5.Fields("paid").Value, "########0.00"))
                                bsvartamt = bsvartamt + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                                Amount13 = Amount13 + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 9, Format(myRs5.Fields("gross").Value - myRs5.Fields("paid").Value, "########0.00"))

                                bsvartamt1 = bsvartamt1 + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                                FinalAmount = FinalAmount + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value

                            End If

                            ' The sale's unpaid part goes into column 10 and the party and grand
                            ' totals, just as for opening balances.
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format(myRs5.Fields("gross").Value - myRs5.Fields("paid").Value, "########0.00"))

                            Nopbal = Nopbal + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                            coamt = coamt + myRs5.Fields("gross").Value - myRs5.Fields("paid").Value
                            ' Sales and transfer-outs take column 11 from their own remarks field.
                            ' Credits, money receipts and journals look up a narration in another
                            ' table.
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 11, myRs5.Fields("remarks").Value)


                        End If
                        myRs5.MoveNext()
                    Loop

                    If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                        cn1.Close()
                        Exit Sub
                    End If

                    If myRs1.RecordCount > 0 Then
                        myRs1.MoveFirst()
                    End If

                    Do While Not myRs1.EOF


                        If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                            cn1.Close()
                            Exit Sub

                        End If


                        If myRs1.Fields("invdate").Value = newd Then
                            If a1Srno >= A Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                            a1Srno = a1Srno + 1
                            ' The label word for transfer-out rows comes from the parameter row
                            ' read at the start.
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 1, myRs21.Fields("toutreportword").Value + "-" + LTrim(myRs1.Fields("invno").Value))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(myRs1.Fields("gross").Value, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 3, Format(myRs1.Fields("invdate").Value, "dd/MM/yy"))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 4, Format(myRs1.Fields("lrdate").Value, "dd/MM/yy"))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 5, Format(myRs1.Fields("duedate").Value, "dd/MM/yy"))

                            If (myRs1.Fields("invdate").Value.ToString <> "") Then
                                xdt1 = myRs1.Fields("invdate").Value
                            Else
                                xdt1 = Nothing
                            End If
                            ' Transfer-outs use the plain three-step age test on invoice date.
                            If DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge1) Then
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format(myRs1.Fields("gross").Value - myRs1.Fields("paid").Value, "########0.00"))
                                Tpdamt = Tpdamt + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                                Amount11 = Amount11 + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                            ElseIf DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge2) Then
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 7, Format(myRs1.Fields("gross").Value - myRs1.Fields("paid").Value, "########0.00"))

                                tpdamt1 = tpdamt1 + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                                Amount12 = Amount12 + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                            ElseIf DateDiff("d", xdt1, Date.Now) <= Val(OutstandingAge3) Then
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 8, Format(myRs1.Fields("gross").Value - myRs1.Fields("paid").Value, "########0.00"))
                                bsvartamt = bsvartamt + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                                Amount13 = Amount13 + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 9, Format(myRs1.Fields("gross").Value - myRs1.Fields("paid").Value, "########0.00"))
                                bsvartamt1 = bsvartamt1 + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                                FinalAmount = FinalAmount + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format(myRs1.Fields("gross").Value - myRs1.Fields("paid").Value, "########0.00"))

                            Nopbal = Nopbal + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                            coamt = coamt + myRs1.Fields("gross").Value - myRs1.Fields("paid").Value
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 11, myRs1.Fields("remarks").Value)

                        End If
                        myRs1.MoveNext()
                    Loop
                    If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                        cn1.Close()
                        Exit Sub

                    End If

                    If myRs7.RecordCount > 0 Then
                        myRs7.MoveFirst()
                    End If

                    Do While Not myRs7.EOF


                        If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                            cn1.Close()
                            Exit Sub

                        End If

                        ' Credits match on creditdate and, unlike sales, are never aged.
                        If myRs7.Fields("creditdate").Value = newd Then

                            If a1Srno >= A Then
                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            End If
                            a1Srno = a1Srno + 1
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 1, "Credit - " + LTrim(RTrim(Str(myRs7.Fields("creditno").Value))))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(myRs7.Fields("gross").Value, "########0.00"))
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 3, Format(myRs7.Fields("creditdate").Value, "dd/MM/yy"))
                            ' The unpaid part of a credit is always shown negative in the first
                            ' bucket, whatever its age. With gross 1000 and paid 250, columns 6
                            ' and 10 show -750.00 and 750 is taken off Tpdamt, Amount11, Nopbal
                            ' and coamt.
                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format((myRs7.Fields("gross").Value - myRs7.Fields("paid").Value) * (-1), "########0.00"))
                            Tpdamt = Tpdamt - (myRs7.Fields("gross").Value - myRs7.Fields("paid").Value)
                            Amount11 = Amount11 - (myRs7.Fields("gross").Value - myRs7.Fields("paid").Value)

                            myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format((myRs7.Fields("gross").Value - myRs7.Fields("paid").Value) * (-1), "########0.00"))

                            Nopbal = Nopbal - (myRs7.Fields("gross").Value - myRs7.Fields("paid").Value)
                            coamt = coamt - (myRs7.Fields("gross").Value - myRs7.Fields("paid").Value)

                            ' The narration is looked up by credit number alone. If several credit
                            ' rows share that number, the last one read fills column 11.
                            myRs14 = AsmOpenStaticRecordset(cn1, "select narration from credit where creditno = ?", New List(Of Object) From {CDbl(myRs7.Fields("creditno").Value)})
                            If myRs14.RecordCount > 0 Then
                                myRs14.MoveFirst()
                            End If
                            Do While Not myRs14.EOF
                                If myRs14.RecordCount > 0 Then
                                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 11, myRs14.Fields("narration").Value)

                                End If
                                myRs14.MoveNext()
                            Loop
                        End If

                        myRs7.MoveNext()
                    Loop

                    If myRs13.RecordCount > 0 Then
                        myRs13.MoveFirst()
                    End If

                    Do While Not myRs13.EOF

                        If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then


                            cn1.Close()
                            Exit Sub

                        End If

                        ' Money receipts are matched by mdate. pcode is compared with tmsrno again
                        ' before a row is written.
                        If myRs13.Fields("mdate").Value = newd Then

                            If myRs13.Fields("pcode").Value = tmsrno Then

                                If a1Srno >= A Then
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If

                                a1Srno = a1Srno + 1

                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 1, "Money - " + LTrim(myRs13.Fields("mno").Value))

                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(myRs13.Fields("cramount").Value, "########0.00"))
                                ' The date column shows newd, which at this point equals the
                                ' receipt's mdate.
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 3, Format(newd, "dd/MM/yy"))
                                ' Like credits, a receipt always lands in the first bucket as a
                                ' negative unpaid amount. With cramount 400 and paid 100, -300.00
                                ' is shown and 300 is subtracted.
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format(((myRs13.Fields("cramount").Value - myRs13.Fields("paid").Value) * (-1)), "########0.00"))
                                Tpdamt = Tpdamt - (myRs13.Fields("cramount").Value - myRs13.Fields("paid").Value)
                                Amount11 = Amount11 - (myRs13.Fields("cramount").Value - myRs13.Fields("paid").Value)

                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format(((myRs13.Fields("cramount").Value - myRs13.Fields("paid").Value) * (-1)), "########0.00"))

                                Nopbal = Nopbal - (myRs13.Fields("cramount").Value - myRs13.Fields("paid").Value)
                                coamt = coamt - (myRs13.Fields("cramount").Value - myRs13.Fields("paid").Value)

                                ' The receipt narration comes from the money table by mno; the
                                ' last matching row is the one kept.
                                myRs14 = AsmOpenStaticRecordset(cn1, "select narration from [money] where mno = ?", New List(Of Object) From {CDbl(myRs13.Fields("mno").Value)})
                                If myRs14.RecordCount > 0 Then
                                    myRs14.MoveFirst()
                                End If

                                Do While Not myRs14.EOF
                                    If myRs14.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 11, myRs14.Fields("narration").Value)

                                    End If

                                    myRs14.MoveNext()
                                Loop
                            End If

                        End If
                        myRs13.MoveNext()

                    Loop


                    If JK_ReSetProgressbar("MSR Wise Age Wise Outstanding Report", "Preparing...", 0, 0, "", -1) = True Then
                        cn1.Close()
                        Exit Sub
                    End If

                    opposcr = 0

                    If myRs12.RecordCount > 0 Then
                        myRs12.MoveFirst()

                    End If


                    Do While Not myRs12.EOF


                        mdate1 = myRs12.Fields("mdate").Value
                        ' Journal lines are matched by mdate and pcode, in the same way as money
                        ' receipts.
                        If myRs12.Fields("mdate").Value = newd Then

                            If myRs12.Fields("pcode").Value = tmsrno Then

                                If a1Srno >= A Then
                                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                End If
                                a1Srno = a1Srno + 1
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(newd, "dd/MM/yy"))
                                msno = myRs12.Fields("mno").Value
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 1, "Journal - " + LTrim(myRs12.Fields("mno").Value))

                                ' A positive cramount makes the line a credit shown as a negative.
                                ' Otherwise the dramount is used as positive. For example,
                                ' cramount 400 gives -400.00, and cramount 0 with dramount 250
                                ' gives 250.00.
                                If Val(myRs12.Fields("cramount").Value) > 0 Then
                                    amount1 = myRs12.Fields("cramount").Value * (-1)

                                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(amount1, "########0.00"))

                                Else

                                    amount1 = myRs12.Fields("dramount").Value
                                    myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 2, Format(amount1, "########0.00"))

                                End If


                                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                                TotCRT = 0
                                TotCRT = TotCRT + amount1
                                ' Journal amounts always go to the first bucket and are added to
                                ' Tpdamt, Amount11, Nopbal and coamt with their sign.
                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format(amount1, "########0.00"))

                                Tpdamt = Tpdamt + amount1
                                Amount11 = Amount11 + amount1

                                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format(amount1, "########0.00"))

                                Nopbal = Nopbal + amount1
                                coamt = coamt + amount1

                                ' The journal narration is fetched by mno, and the last row read
                                ' fills column 11.
                                myRs18 = AsmOpenStaticRecordset(cn1, "select narration from journal where mno = ?", New List(Of Object) From {CDbl(myRs12.Fields("mno").Value)})
                                If myRs18.RecordCount > 0 Then
                                    myRs18.MoveFirst()
                                End If

                                Do While Not myRs18.EOF
                                    If myRs18.RecordCount > 0 Then
                                        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 11, myRs18.Fields("narration").Value)

                                    End If

                                    myRs18.MoveNext()
                                Loop

                            End If

                        End If
                        myRs12.MoveNext()

                    Loop

                    ' The day moves forward only after all six sources have been scanned for newd.
                    newd = newd.AddDays(1)
                Loop


                ' The total row goes below both the information block and the document lines. For
                ' example, with A at 6 and three documents in rows 2 to 4, a1Srno becomes 5, is
                ' raised to 6, and the TOTAL row is row 6.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                a1Srno = a1Srno + 1

                If a1Srno < A Then
                    a1Srno = A

                Else

                    A = a1Srno

                End If

                ' Cell formatting applies to the current cell, so Row and Col are set before each
                ' cellfontbold.
                myform.MSHFlexGrid1.row = a1Srno
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 3, "TOTAL : ")

                myform.MSHFlexGrid1.row = a1Srno
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.cellfontbold = True
                ' Columns 6 to 9 get the party's four bucket totals and column 10 gets Nopbal. For
                ' each party these add up the same way as each detail row.
                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format(Tpdamt, "########0.00"))

                myform.MSHFlexGrid1.row = a1Srno
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 7, Format(tpdamt1, "########0.00"))

                myform.MSHFlexGrid1.row = a1Srno
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 8, Format(bsvartamt, "########0.00"))

                myform.MSHFlexGrid1.row = a1Srno
                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 9, Format(bsvartamt1, "########0.00"))

                myform.MSHFlexGrid1.row = a1Srno
                myform.MSHFlexGrid1.col = 10
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format(Nopbal, "########0.00"))

                ' Two rows are added: the row after the total gets a blue cell in column 0 as a
                ' separator, and the one after it is kept for the next party.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                myform.MSHFlexGrid1.Row = a1Srno + 1
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Blue

                ' Both counters jump past the separator. In the trace above the next party's name
                ' goes on row 8, and its first document goes on row 9.
                a1Srno = a1Srno + 2
                A = a1Srno

            End If

            myRs22.MoveNext()
        Loop

        ' One more row is added for the grand total, which goes on the row after the last a1Srno.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        a1Srno = a1Srno + 1

        ' Each open recordset is closed and released before the grand total is written. myRs21 is
        ' only closed here because the transfer-out labels read it during the loop.
        If Not IsNothing(myRs21) Then
            If myRs21.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs21.Close()
            End If
            myRs21 = Nothing
        End If
        If Not IsNothing(myRs18) Then
            If myRs18.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs18.Close()
            End If
            myRs18 = Nothing
        End If
        If Not IsNothing(myRs13) Then
            If myRs13.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs13.Close()
            End If
            myRs13 = Nothing
        End If
        If Not IsNothing(myRs7) Then
            If myRs7.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs7.Close()
            End If
            myRs7 = Nothing
        End If
        If Not IsNothing(myRs1) Then
            If myRs1.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs1.Close()
            End If
            myRs1 = Nothing
        End If
        If Not IsNothing(myRs5) Then
            If myRs5.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs5.Close()
            End If
            myRs5 = Nothing
        End If
        If Not IsNothing(myRs12) Then
            If myRs12.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs12.Close()
            End If
            myRs12 = Nothing
        End If
        If Not IsNothing(myRs4) Then
            If myRs4.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs4.Close()
            End If
            myRs4 = Nothing
        End If
        If Not IsNothing(myRs22) Then
            If myRs22.State = ADODB.ObjectStateEnum.adStateOpen Then
                myRs22.Close()
            End If
            myRs22 = Nothing
        End If

        ' The G TOTAL cells are coloured yellow by selecting each cell before setting
        ' cellbackcolor.
        myform.MSHFlexGrid1.row = a1Srno
        myform.MSHFlexGrid1.col = 3
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 3, "G TOTAL : ")
        myform.MSHFlexGrid1.row = a1Srno
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        ' The grand totals add up the per-party bucket totals. A party drawn twice because of
        ' duplicate share rows is counted twice here too.
        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 6, Format(Amount11, "########0.00"))
        myform.MSHFlexGrid1.row = a1Srno
        myform.MSHFlexGrid1.col = 7
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 7, Format(Amount12, "########0.00"))
        myform.MSHFlexGrid1.row = a1Srno
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 8, Format(Amount13, "########0.00"))
        myform.MSHFlexGrid1.row = a1Srno
        myform.MSHFlexGrid1.col = 9
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 9, Format(FinalAmount, "########0.00"))
        myform.MSHFlexGrid1.Row = a1Srno
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(a1Srno, 10, Format(coamt, "########0.00"))

        ' The progress bar is closed only on this normal path; the early exits above return
        ' without reaching this call.
        JK_CloseProgressbar()
        ' The form caption and at most the first 200 characters of the label text are logged along
        ' with the operator.
        WriteUserlog(myform.Text, Mid((myform.Label3.Text), 1, 200), constring, loginoperator)
        ' myform is passed ByVal, so this clears only the local reference; the caller's form and
        ' the filled grid are left as they are.
        myform = Nothing
        ' The connection is closed only after the log call, which is given the connection string
        ' rather than this connection.
        cn1.Close()


        myRs21 = Nothing
        myRs18 = Nothing
        myRs13 = Nothing
        myRs7 = Nothing
        myRs1 = Nothing
        myRs4 = Nothing
        myRs22 = Nothing
        myRs12 = Nothing
        myRs5 = Nothing
        ' Forces a collection after the ADODB objects have been released.
        GC.Collect()
    End Sub

End Class

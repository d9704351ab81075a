' Builds a salary-and-expense report for each sales representative, month by month, into the flex
' grid of the form passed in, reading from an ADODB connection. The representative names, numbers
' and accounts arrive as comma-separated lists that are matched by position, with the names list
' driving the loop. For each representative it writes header rows, then one row per month and a
' TOTAL row. Salary is summed from voucher and journal credits posted against the representative's
' account. Expense is each district's spending scaled by its head percentage, for the districts of
' the parties shared to the representative that month. Running totals feed a GRAND TOTAL row, and
' the method ends by closing the connection, titling the form and writing a user log entry.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4
	
    ''' <summary>
    ''' P_TSalaryGroup is pasted as-is into an SQL IN list, so it must already be a comma list of
    ''' quoted account names. P_Rt = 1 rounds amounts to whole numbers; any other value shows two
    ''' decimals. Val(P_ARt) &gt; 0 adds an ASM row, and P_HRt = 1 adds an HQR row. expensePer is a
    ''' percentage added on top of each month's expense.
    ''' </summary>
    Public Sub Sk_MSRSALEXP_100210(ByVal Form11 As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TSalaryGroup As Object, ByVal P_TMSRMGT As Object, ByVal P_TMsrno As Object, ByVal P_TMSR As Object, ByVal P_Rt As Object, ByVal P_ARt As Object, ByVal P_HRt As Object, ByVal LoginOperator As String, Optional ByVal expensePer As Object = 0)
        ' With On Error Resume Next, any statement that raises an error is skipped and execution
        ' goes on with the next line. A failed query therefore leaves its variables holding their
        ' previous values.
        On Error Resume Next
        Dim msrIndex As Object
        Dim hqrName As Object
        Dim districtList As Object
        Dim grandSalary, grandExpense As Object
        Dim monthCount, msrCount As Object
        Dim firstDate As Object
        Dim msrNames As Object
        Dim msrNos As Object
        Dim msrAccounts As Object
        Dim msrNo, msrAccount As Object
        Dim partyCodes, msrName As Object
        Dim gridRow As Object
        Dim asmName As Object
        Dim monthSalary, monthExpense As Object
        Dim salaryAmt, expenseAmt As Object
        Dim msrSalary, msrExpense As Object
        Dim recCount As Object
        Dim pcodeList, perList As Object
        Dim district, prevDistrict As Object
        Dim pcode As Object
        Dim sharePer As Object
        Dim shareFlag As Object
        Dim salarySql, journalSql As Object
        Dim expenseSql, unionSql As Object
        Dim expenseAdd As Object

        Dim clsErrLog As New clsPmsErrorLog()
        Dim CN As New ADODB.Connection
        ' The single connection serves every query in the method and is closed only after all
        ' representatives are processed.
        CN.Open(constring)

        Dim td1, sm As Date
        Dim smH As String
        Dim rs As New Recordset
        Dim RSppt As New Recordset
        ' Form11 is late-bound, so the object must expose MSHFlexGrid1, Label3, Text and Show.
        With Form11
            .MSHFlexGrid1.Clear()
            ' Row 0 holds the headings and row 1 starts blank; every later row is appended by
            ' reading Rows and then growing it by one.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_cols(4)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "SALARY")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "EXPENSE")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)

            .MSHFlexGrid1.set_TextMatrix(0, 3, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)


            Dim curmonth, curyear As String
            Dim DD1 As Date

            curmonth = Format(cdt1, "MM")
            curyear = Format(cdt1, "yyyy")
            DD1 = DateSerial(Val(curyear), Val(curmonth), 1)
            firstDate = Format(DD1, "MM/dd/yyyy")
            msrNames = Split(P_TMSR, ",")
            msrNos = Split(P_TMsrno, ",")
            msrAccounts = Split(P_TMSRMGT, ",")

            ' The name list sets the loop bounds, so msrNos and msrAccounts need at least as many
            ' entries as msrNames.
            For msrIndex = LBound(msrNames) To UBound(msrNames)
                msrNo = msrNos(msrIndex)
                msrAccount = msrAccounts(msrIndex)
                ' partyCodes is cleared for each representative so that the direct-party fallback
                ' can run again in that representative's first month. districtList starts as '0'
                ' until share rows replace it.
                partyCodes = ""
                districtList = "'0'"
                msrName = msrNames(msrIndex)


                gridRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = gridRow + 1
                .MSHFlexGrid1.set_TextMatrix(gridRow, 0, msrNames(msrIndex))
                .MSHFlexGrid1.row = gridRow
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                If Val(P_ARt) > 0 Then
                    ' Single quotes in the name are doubled so that the name can sit inside an SQL
                    ' string literal.
                    RSppt.Open("Select asm.asmname As ASM From msr INNER JOIN asm on msr.asmno = asm.asmno Where msr.msrname = '" & Replace(msrName, "'", "''") & "'", CN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If Not RSppt.EOF AndAlso Not (IsDBNull(RSppt.Fields("ASM").Value)) Then
                        asmName = RSppt.Fields("ASM").Value
                    Else : asmName = ""
                    End If
                    RSppt.Close()
                    gridRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gridRow + 1
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 0, "ASM: " & asmName)
                    .MSHFlexGrid1.row = gridRow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                End If

                If P_HRt = 1 Then
                    hqrName = ""
                    ' Share rows are grouped by share date in ascending order, so only the first
                    ' record is read. That record is the earliest share date's group, taking the
                    ' Last district name within it.
                    RSppt.Open("SELECT Last(district.districtname) As HQR FROM (msr INNER JOIN partysharedetail ON msr.msrno = partysharedetail.msrno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON partysharedetail.partycode = party.pcode Where msr.msrname = '" & Replace(msrName, "'", "''") & "' Group By partysharedetail.sdate Order By partysharedetail.sdate", CN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If Not (RSppt.EOF) Then
                        If Not (IsDBNull(RSppt.Fields("HQR").Value)) Then
                            hqrName = RSppt.Fields("HQR").Value
                        Else : hqrName = ""
                        End If
                    End If
                    RSppt.Close()
                    ' A blank name from share details is then replaced by the district of
                    ' parties linked directly to the representative.
                    If LTrim(RTrim(hqrName)) = "" Then
                        RSppt.Open("SELECT Last(district.districtname) As HQR FROM msr INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON msr.msrno = party.msrno Where msr.msrname = '" & Replace(msrName, "'", "''") & "'", CN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                        If Not (RSppt.EOF) Then
                            If Not (IsDBNull(RSppt.Fields("HQR").Value)) Then
                                hqrName = RSppt.Fields("HQR").Value
                            Else : hqrName = ""
                            End If
                        End If
                        RSppt.Close()
                    End If
                    gridRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gridRow + 1
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 0, "HQR: " & hqrName)
                    .MSHFlexGrid1.row = gridRow
                    .MSHFlexGrid1.col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                End If

                monthSalary = 0
                monthExpense = 0
                salaryAmt = 0
                expenseAmt = 0
                msrSalary = 0
                msrExpense = 0
                ' sm walks forward month by month while td1 marks the end. Both are reset for each
                ' representative.
                sm = cdt1
                td1 = cdt2
                ' Steps one month at a time from cdt1 up to and including the month of cdt2. With
                ' cdt1 on 15 Jan and cdt2 on 10 Apr that gives Jan, Feb, Mar and Apr. If cdt1's
                ' month is after cdt2, no month rows are written.
                Do Until DateSerial(Year(sm), Month(sm), 1) > td1
                    smH = Format(sm, "MMM yy")
                    monthSalary = 0
                    monthExpense = 0
                    salaryAmt = 0
                    expenseAmt = 0
                    ' The share date is matched by its "MMM yy" text, so any day within the month
                    ' counts. Rows are ordered by district so that repeated districts sit next to
                    ' each other.
                    rs.Open("Select Party.Pcode As Pcode,Party.Partydistrict As Partydistrict,partysharedetail.msrper As Msrper From partysharedetail INNER JOIN Party On Partysharedetail.Partycode = Party.Pcode Where partysharedetail.msrno = (" & Val(msrNo) & ") And Format(partysharedetail.sdate,'MMM yy') = '" & smH & "' Order By Party.Partydistrict", CN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    recCount = rs.RecordCount

                    If recCount > 0 Then
                        ' Each month with share rows rebuilds all the lists from scratch.
                        partyCodes = "" : pcodeList = "" : perList = "" : districtList = "" : district = "" : prevDistrict = ""
                        Do While Not rs.EOF
                            pcode = rs.Fields("Pcode").Value
                            district = rs.Fields("Partydistrict").Value
                            sharePer = rs.Fields("Msrper").Value
                            If partyCodes = "" Then partyCodes = "'" & pcode & "'" Else partyCodes = partyCodes & ",'" & pcode & "'"
                            If pcodeList = "" Then pcodeList = pcode Else pcodeList = pcodeList & "," & pcode
                            If perList = "" Then perList = sharePer Else perList = perList & "," & sharePer
                            ' A district is appended only when it differs from the previous row,
                            ' and the ordering makes each district appear once. For example, rows
                            ' in districts 3, 3 and 5 give '3','5'.
                            If Not (Val(district) = Val(prevDistrict)) Then
                                If districtList = "" Then districtList = "'" & Val(district) & "'" Else districtList = districtList & ",'" & Val(district) & "'"
                            End If
                            prevDistrict = rs.Fields("Partydistrict").Value
                            rs.MoveNext()
                        Loop
                        shareFlag = 5
                    Else
                        ' The fallback runs only while partyCodes is still empty, meaning no month
                        ' so far for this representative had share rows. Once share rows have
                        ' filled the lists, a later month without shares reuses the previous
                        ' month's districtList.
                        If partyCodes = "" Then

                            rs.Close()
                            rs.Open("Select * From Party Where msrno = (" & Val(msrNo) & ")", CN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                            recCount = rs.RecordCount

                            If recCount > 0 Then
                                pcode = rs.Fields("Pcode").Value
                                district = rs.Fields("Partydistrict").Value
                                ' Only the first party linked directly to the representative is
                                ' used, and its district is not passed through Val here as it is
                                ' for share rows.
                                partyCodes = "'" & pcode & "'" : districtList = "'" & district & "'" : pcodeList = pcode : perList = 100

                            End If
                            shareFlag = 0
                        End If

                    End If


                    ' This closes whichever recordset is open at this point: the share query, or
                    ' the party query reopened by the fallback.
                    rs.Close()

                    If Trim(RTrim(partyCodes)) = "" Then partyCodes = "'0'"
                    ' Each voucher credit line is paired with a debit line of the same voucher
                    ' (mno). The credit account must be in the salary group list and the debit
                    ' account must be the representative's account. The result is the month's
                    ' credited amount. The literal Type column marks the source: 1 for vouchers, 2
                    ' for journals, 3 for expenses.
                    salarySql = "SELECT '1' As Type,Sum(Voucherdetail.Cramount) As SalaryAmt,'0' As ExpAmt,'0' As Dist,'0' As Per FROM ((((voucherdetail INNER JOIN voucherdetail AS voucherdetail_1 ON voucherdetail.mno = voucherdetail_1.mno) INNER JOIN party ON voucherdetail.pcode = party.pcode) INNER JOIN groupaccount ON party.accounttype = groupaccount.groupaccno) INNER JOIN party AS party_1 ON voucherdetail_1.pcode = party_1.pcode) INNER JOIN groupaccount AS groupaccount_1 ON party_1.accounttype = groupaccount_1.groupaccno Where Party.pname In (" & P_TSalaryGroup & ") And Voucherdetail_1.Pcode = (" & Val(msrAccount) & ") And Format(Voucherdetail.mdate,'MMM yy') = '" & smH & "' And voucherdetail.acctype ='CR' AND voucherdetail_1.acctype ='DR'"

                    journalSql = "SELECT '2' As Type,Sum(Journaldetail.Cramount) As SalaryAmt,'0' As ExpAmt,'0' As Dist,'0' As Per FROM ((((Journaldetail INNER JOIN Journaldetail AS Journaldetail_1 ON Journaldetail.mno = Journaldetail_1.mno) INNER JOIN party ON Journaldetail.pcode = party.pcode) INNER JOIN groupaccount ON party.accounttype = groupaccount.groupaccno) INNER JOIN party AS party_1 ON Journaldetail_1.pcode = party_1.pcode) INNER JOIN groupaccount AS groupaccount_1 ON party_1.accounttype = groupaccount_1.groupaccno Where Party.pname In (" & P_TSalaryGroup & ") And Journaldetail_1.Pcode = (" & Val(msrAccount) & ") And Format(Journaldetail.mdate,'MMM yy') = '" & smH & "' And Journaldetail.acctype ='CR' AND Journaldetail_1.acctype ='DR'"


                    ' Debit amounts for the month are grouped by district and head percentage,
                    ' restricted to the districts collected above. SalaryAmt is '0' on these rows.
                    expenseSql = "SELECT '3' As Type ,'0' As SalaryAmt,Sum(voucherdetail.dramount) AS ExpAmt, VoucherHeadAdj.districtno As Dist, VoucherHeadAdj.headper As Per FROM Voucherdetail INNER JOIN VoucherHeadAdj ON voucherdetail.mno = VoucherHeadAdj.mno Where Format(Voucherdetail.mdate,'MMM yy') = '" & smH & "' And Val(VoucherHeadAdj.districtno) In (" & districtList & ") And Voucherdetail.dramount > (0) GROUP BY VoucherHeadAdj.districtno,VoucherHeadAdj.headper"

                    ' UNION drops identical rows, but the distinct Type values keep the salary and
                    ' journal sums apart even when their amounts are equal.
                    unionSql = "" & salarySql & " UNION " & journalSql & " UNION " & expenseSql & ""
                    rs.Open(unionSql, CN, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    recCount = rs.RecordCount
                    If recCount > 0 Then
                        Do While Not rs.EOF
                            sharePer = rs.Fields("Per").Value
                            ' Sum over no matching rows returns Null, which is read as 0 here.
                            If Not (IsDBNull(rs.Fields("SalaryAmt").Value)) Then
                                salaryAmt = rs.Fields("SalaryAmt").Value
                            Else : salaryAmt = 0
                            End If
                            If Not (IsDBNull(rs.Fields("ExpAmt").Value)) Then
                                expenseAmt = rs.Fields("ExpAmt").Value
                            Else : expenseAmt = 0
                            End If
                            ' Only expense rows are scaled, by their head percentage. For example,
                            ' ExpAmt 2000 with Per 25 adds 500. Salary rows add their sum at the
                            ' next step, while expense rows add their SalaryAmt of 0.
                            If CInt(rs.Fields("Type").Value) = 3 Then
                                expenseAmt = Val(expenseAmt) * Val(sharePer) / 100
                                monthExpense = Val(monthExpense) + Val(expenseAmt)
                            End If
                            monthSalary = Val(monthSalary) + Val(salaryAmt)
                            rs.MoveNext()
                        Loop
                    End If
                    rs.Close()
                    ' The surcharge applies only when both values are non-zero. For example, a
                    ' monthExpense of 500 with expensePer 10 becomes 550.
                    If Not (Val(expensePer) = 0) And Not Val(monthExpense) = 0 Then
                        expenseAdd = Val(monthExpense) * Val(expensePer) / 100
                        monthExpense = Val(monthExpense) + Val(expenseAdd)
                    End If
                    gridRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gridRow + 1
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 0, UCase(smH))
                    ' Math.Round defaults to banker's rounding, so 2.5 becomes 2 and 3.5 becomes
                    ' 4.
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 1, System.Math.Round(Val(monthSalary)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 1, Format(Val(monthSalary), "########0.00"))
                    End If
                    ' The running totals add the unrounded monthly value, so a TOTAL cell can
                    ' differ from the sum of the displayed month cells.
                    msrSalary = Val(msrSalary) + Val(monthSalary)
                    grandSalary = Val(grandSalary) + Val(monthSalary)
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 2, System.Math.Round(Val(monthExpense)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 2, Format(Val(monthExpense), "########0.00"))
                    End If

                    msrExpense = Val(msrExpense) + Val(monthExpense)
                    grandExpense = Val(grandExpense) + Val(monthExpense)
                    ' The row total is worked out from the cell text already written, so in
                    ' rounded mode it adds rounded figures. For example, 100.4 and 50.4 show as
                    ' 100 and 50, giving a total of 150 rather than 151. The "########0.00" format
                    ' writes no thousands separators, so Val reads the whole number.
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 3, Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 1)) + Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 2)))

                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 3, System.Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 3))))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 3)), "########0.00"))
                    End If


                    ' DateAdd clamps the day to the target month, so 31 Jan becomes the last day
                    ' of Feb. The loop test compares first-of-month dates, so the day does not
                    ' affect how many months run.
                    sm = DateAdd("m", 1, sm)

                    ' monthCount is not reset per representative, so it counts months processed
                    ' across all representatives so far.
                    monthCount = monthCount + 1

                Loop

                ' The TOTAL row reuses the same rounding and cell-sum method as the month rows,
                ' but it starts from the representative's unrounded running sums.
                If monthCount > 0 Then

                    gridRow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = gridRow + 1
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 0, "TOTAL")
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 1, System.Math.Round(Val(msrSalary)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 1, Format(Val(msrSalary), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 2, System.Math.Round(Val(msrExpense)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 2, Format(Val(msrExpense), "########0.00"))
                    End If

                    .MSHFlexGrid1.set_TextMatrix(gridRow, 3, Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 1)) + Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 2)))
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 3, System.Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 3))))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(gridRow, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 3)), "########0.00"))
                    End If


                End If
                ' Each representative is followed by one blank spacer row, even when no month rows
                ' were written.
                msrCount = msrCount + 1
                gridRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = gridRow + 1

            Next msrIndex

            ' A GRAND TOTAL row is written only when more than one representative name was
            ' processed.
            If msrCount > 1 Then
                gridRow = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = gridRow + 1
                .MSHFlexGrid1.set_TextMatrix(gridRow, 0, "GRAND TOTAL")
                If P_Rt = 1 Then
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 1, System.Math.Round(Val(grandSalary)))
                Else
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 1, Format(Val(grandSalary), "########0.00"))
                End If
                If P_Rt = 1 Then
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 2, System.Math.Round(Val(grandExpense)))
                Else
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 2, Format(Val(grandExpense), "########0.00"))
                End If


                .MSHFlexGrid1.set_TextMatrix(gridRow, 3, Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 1)) + Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 2)))

                If P_Rt = 1 Then
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 3, System.Math.Round(Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 3))))
                Else
                    .MSHFlexGrid1.set_TextMatrix(gridRow, 3, Format(Val(.MSHFlexGrid1.get_TextMatrix(gridRow, 3)), "########0.00"))
                End If


            End If

            CN.Close()

            ' One more blank row is appended, and FixedRows = 1 keeps row 0 as the heading while
            ' the cursor is placed on the first data row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.row = 1
            .MSHFlexGrid1.col = 0
            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, System.Drawing.FontStyle.Bold)
            ' The label shows the range as month names, for example "From Jan yy To Apr yy",
            ' matching the months the loop covered.
            .Label3.text = "MSR Wise Salary & Expenses Details From " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            .text = "MSR Wise Salary & Expenses Details"
            .Show()
            ' The log entry records the form caption and at most the first 200 characters of the
            ' label text.
            SK_ModGlobal.WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With
    End Sub
End Class

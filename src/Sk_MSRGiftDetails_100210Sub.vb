' Builds a gift report in the form's flex grid for each representative named in the
' comma-separated P_TMSR list, paired by position with the numbers in P_TMsrno. Each
' representative gets a yellow heading row, an optional ASM row (sel > 0) and an optional
' headquarters row (sel1 = 1). Next comes an opening balance of gifts dated before the first of
' cdt1's month, then one row per month through cdt2 showing that month's amount and the running
' balance. When h > 0 amounts are summed from msrgiftdetail joined to msrgift by gift month;
' otherwise they come from msrgift by gift date. A total row follows when a representative has
' more than one month row, and a grand total follows when more than one representative was
' processed.
Option Strict Off
Option Explicit On
Partial Public Class PmsMGTReportNet4
    Public Sub Sk_MSRGiftDetails_100210Sub(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Sl As Object, ByVal P_TMSR As Object, ByVal P_TMsrno As Object, ByVal P_TMSRMGT As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal h As Integer = 0, Optional ByVal TwoSheet As Integer = 0, Optional ByVal sel As Integer = 0, Optional ByVal sel1 As Integer = 0)
        'PURPOSE   : MSR Wise Gift Details...
        'PARAMETERS: constring : Connection string...
        '            cdt1   Report Start date....
        '            cdt2   Report End date....
        '            LoginOperator: User Name...
        On Error Resume Next
        Dim n As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim pname As String, hno As String, str As String
        Dim msg As String
        Dim Proceed As Integer
        Dim iRecsetStatus As Integer
        Dim SumAmt As Double, Sumr As Double, gtamt As Double, gtamtr As Double, gtbal As Double
        Dim rows As Integer, letterdesign As Integer = 0
        Dim count As Object, SerialNo As Integer, i As Integer
        Dim ctr1 As Integer, ctr2 As Integer     ' Ctr1 for render only, Ctr2 for count row...
        Dim monthly As String, monthlyname As String
        Dim msrmm As String, msryy As String, startdate As Date
        Dim citem() As String, cit1 As String, empno() As String
        ' This one connection serves every query below and is closed only near the end of the
        ' method.
        cn.Open(constring)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim PrintDocumentName As String
        Dim sno As Integer
        Dim dtest As Date
        Dim rsgt As New ADODB.Recordset, rs As New ADODB.Recordset

        Dim vType As String, vName As String, totQty As Double, Soldrate As Double
        Dim BillMo As Integer, BillYr As Integer, TotalBilQty As Integer, BilNo As Long
        Dim TicketNo As String, VSerial As Integer
        ' A nonzero letterformat hides the form and also suppresses the progress window opened
        ' further down.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "MSR Wise Monthly Gift Details From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "MSR Wise Monthly Gift Details"

        With myform
            ' Adding a row before setting FixedRows keeps at least one non-fixed row, then Clear
            ' and Rows = 2 reset the grid to a header row plus one blank row.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            ' Column 0 holds the labels, column 1 the month amount and column 2 the balance;
            ' alignment 1 is left-centred and 7 is right-centred in the flex grid constants.
            .MSHFlexGrid1.set_Cols(3)
            .MSHFlexGrid1.set_TextMatrix(0, 0, " MSR / MONTH / YEAR")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)


            .MSHFlexGrid1.set_TextMatrix(0, 1, "AMT")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 7)

            .MSHFlexGrid1.set_TextMatrix(0, 2, "OP BALANCE")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 7)

        End With
        ' The year and month of cdt1 rebuild the first day of that month, so a cdt1 on the 15th of
        ' March gives the 1st of March, the cutoff for the opening balance.
        monthly = Format(cdt1, "MM")
        monthlyname = Format(cdt1, "yyyy")
        startdate = DateSerial(Val(monthlyname), Val(monthly), 1)
        startdate = Format(startdate, "MM/dd/yyyy")

        ' Names and numbers are matched by index, so empno needs at least as many entries as
        ' citem; the loop runs over citem's bounds only.
        citem = Split(P_TMSR, ",")
        empno = Split(P_TMsrno, ",")

        If letterformat = 0 Then
            str = "MSR Wise Monthly Gift Details From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            Proceed = pmsSetProcess("Please Wait !!! Preparing Report.....", str)
        End If
        ' SumAmt, Sumr, gtamt and ctr2 are reset for each representative, so ctr2 counts that
        ' representative's month rows.
        For count = LBound(citem) To UBound(citem)
            ' The number is passed through Val in the queries, so text without a leading number
            ' matches msrno 0.
            TicketNo = empno(count)
            'display header
            SumAmt = 0
            Sumr = 0
            gtamt = 0
            ctr2 = 0
            Dim TMSR As String
            TMSR = citem(count)
            With myform
                ' After this row and any ASM or HQtr rows, rows points at the last heading row,
                ' and the opening balance is written into column 2 of that row.
                rows = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = rows + 1
                .MSHFlexGrid1.set_TextMatrix(rows, 0, citem(count))
                .MSHFlexGrid1.Row = rows
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                ' The ASM name is looked up by the representative's name, with single quotes
                ' doubled so the name stays inside the SQL literal.
                If Val(sel) > 0 Then
                    rs = Nothing
                    str = ""
                    rs = New ADODB.Recordset
                    rs.Open("Select asm.asmname As ASM From msr INNER JOIN asm on msr.asmno = asm.asmno Where msr.msrname = '" & Replace(TMSR, "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs.Fields("ASM").Value) Then
                        str = rs.Fields("ASM").Value
                    Else
                        str = ""
                    End If
                    rs.Close()
                    rows = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rows + 1
                    .MSHFlexGrid1.set_TextMatrix(rows, 0, "ASM : " & str)
                    .MSHFlexGrid1.Row = rows
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                End If

                If sel1 = 1 Then
                    cit1 = ""
                    rs = Nothing
                    rs = New ADODB.Recordset
                    ' Rows are grouped by share date and ordered ascending, so the cursor sits on
                    ' the earliest date's group and HQR is the Last district name within that
                    ' group.
                    rs.Open("SELECT Last(district.districtname) As HQR FROM (msr INNER JOIN partysharedetail ON msr.msrno = partysharedetail.msrno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON partysharedetail.partycode = party.pcode Where msr.msrname = '" & Replace(TMSR, "'", "''") & "' Group By partysharedetail.sdate Order By partysharedetail.sdate", cn, ADODB.CursorTypeEnum.adOpenDynamic)
                    If rs.EOF = False Then
                        If Not IsDBNull(rs.Fields("HQR").Value) Then
                            cit1 = rs.Fields("HQR").Value
                        Else
                            cit1 = ""
                        End If
                    End If
                    ' The recordset is closed and released so the fallback query below starts with
                    ' a fresh object.
                    If Not IsNothing(rs) Then
                        If rs.State = 1 Then rs.Close()
                        rs = Nothing
                    End If

                    ' When the share detail gives no district, the lookup falls back to parties
                    ' linked to the representative directly through party.msrno.
                    If LTrim(RTrim(cit1)) = "" Then
                        rs = Nothing
                        rs = New ADODB.Recordset
                        rs.Open("SELECT Last(district.districtname) As HQR FROM msr INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON msr.msrno = party.msrno Where msr.msrname = '" & Replace(TMSR, "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                        If rs.EOF = False Then
                            If Not IsDBNull(rs.Fields("HQR").Value) Then
                                cit1 = rs.Fields("HQR").Value
                            Else
                                cit1 = ""
                            End If
                        End If
                        If Not IsNothing(rs) Then
                            If rs.State = 1 Then rs.Close()
                            rs = Nothing
                        End If
                    End If
                    rows = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = rows + 1
                    .MSHFlexGrid1.set_TextMatrix(rows, 0, "HQtr : " & cit1)
                    .MSHFlexGrid1.Row = rows
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                End If


                ' find total opbal if any
                If h > 0 Then
                    rsgt = Nothing
                    rsgt = New ADODB.Recordset
                    ' The opening balance is every detail amount before the first of cdt1's month;
                    ' a Sum over no rows returns Null, which becomes 0 below.
                    rsgt.Open("Select Sum(msrgiftdetail.Amount) As Amt From Msrgift INNER JOIN Msrgiftdetail On Msrgift.Giftno = Msrgiftdetail.Giftno Where msrgift.msrno = (" & Val(TicketNo) & ") And msrgiftdetail.Giftmonth < #" & startdate & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsgt.Fields("Amt").Value) Then
                        ' Formatting to two decimals before assigning to the Double rounds the sum
                        ' to cents.
                        gtamt = Format(rsgt.Fields("Amt").Value, "########0.00")
                    Else
                        gtamt = 0
                    End If
                    .MSHFlexGrid1.set_TextMatrix(rows, 2, Format(Val(gtamt), "########0.00"))
                    ctr1 = 12
                    ' The p_Dt1 parameter is reused as the month cursor; it holds cdt1 as text and
                    ' converts back to a date on each use, so the value passed in is discarded.
                    p_Dt1 = cdt1
                    ' Comparing the first of the cursor's month with cdt2 makes the cursor's day
                    ' irrelevant, so a cdt2 in mid-month still includes that month.
                    Do While DateSerial(Year(p_Dt1), Month(p_Dt1), 1) <= cdt2
                        Dim mmyy As Date = p_Dt1
                        msg = mmyy.ToString("MMM yy")
                        rsgt = Nothing
                        rsgt = New ADODB.Recordset
                        ' Gifts are matched by formatting Giftmonth as a month-and-year label and
                        ' comparing it with msg, so each row sums gifts whose label equals the
                        ' row's own.
                        rsgt.Open("Select Sum(msrgiftdetail.Amount) As Amt From Msrgift INNER JOIN Msrgiftdetail On Msrgift.Giftno = Msrgiftdetail.Giftno Where msrgift.msrno = (" & Val(TicketNo) & ") And Format(msrgiftdetail.Giftmonth,'MMM YY') = '" & msg & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rsgt.Fields("Amt").Value) Then
                            SumAmt = Format(rsgt.Fields("Amt").Value, "########0.00")
                        Else
                            SumAmt = 0
                        End If
                        ' The balance carries forward: an opening 500 with months of 200 and 300
                        ' shows balances 700 and 1000, a total amount of 500 and a total balance
                        ' of 1000.
                        gtamt = Val(gtamt) + Val(SumAmt)
                        rows = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rows + 1
                        .MSHFlexGrid1.set_TextMatrix(rows, 0, UCase(msg))
                        ' With TwoSheet = 1 amounts are shown as whole numbers from Math.Round,
                        ' which rounds halves to even, so 2.5 shows as 2; otherwise they show two
                        ' decimals.
                        If Val(TwoSheet) = 1 Then
                            .MSHFlexGrid1.set_TextMatrix(rows, 1, Math.Round(Val(SumAmt)))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(rows, 1, Format(Val(SumAmt), "########0.00"))
                        End If
                        Sumr = Val(Sumr) + Val(SumAmt)
                        If Val(TwoSheet) = 1 Then
                            .MSHFlexGrid1.set_TextMatrix(rows, 2, Math.Round(Val(gtamt)))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(rows, 2, Format(Val(gtamt), "########0.00"))
                        End If
                        ' DateAdd keeps cdt1's day where the month allows and clamps it to month
                        ' end otherwise, which the first-of-month test above tolerates.
                        p_Dt1 = DateAdd("m", 1, p_Dt1)
                        ctr2 = ctr2 + 1
                    Loop
                Else
                    rsgt = Nothing
                    rsgt = New ADODB.Recordset
                    ' This opening balance sums gift header amounts dated before the first of
                    ' cdt1's month.
                    rsgt.Open("Select Sum(msrgift.amount) As Amt From msrgift Where msrgift.msrno = (" & Val(TicketNo) & ") And msrgift.giftdate < #" & startdate & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rsgt.Fields("Amt").Value) Then
                        gtamt = Format(rsgt.Fields("Amt").Value, "########0.00")
                    Else
                        gtamt = 0
                    End If
                    .MSHFlexGrid1.set_TextMatrix(rows, 2, Format(Val(gtamt), "########0.00"))
                    ctr1 = 12
                    Dim mdt As Date = cdt1
                    ' One row per month up to and including the month of cdt2. From 15 January to
                    ' 10 April this gives January, February, March and April.
                    Do While DateSerial(Year(mdt), Month(mdt), 1) <= cdt2
                        msg = mdt.ToString("MMM yy")
                        ' The previous month's recordset is closed before a new one replaces it.
                        If Not IsNothing(rsgt) Then
                            If rsgt.State = 1 Then rsgt.Close()
                        End If
                        rsgt = Nothing
                        rsgt = New ADODB.Recordset
                        rsgt.Open("Select Sum(msrgift.amount) As Amt From msrgift Where msrgift.msrno = (" & Val(TicketNo) & ") And Format(msrgift.giftdate,'MMM YY') = '" & msg & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rsgt.Fields("Amt").Value) Then
                            SumAmt = Format(rsgt.Fields("Amt").Value, "########0.00")
                        Else
                            SumAmt = 0
                        End If
                        gtamt = Val(gtamt) + Val(SumAmt)
                        rows = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rows + 1
                        .MSHFlexGrid1.set_TextMatrix(rows, 0, UCase(msg))
                        If Val(TwoSheet) = 1 Then
                            .MSHFlexGrid1.set_TextMatrix(rows, 1, Math.Round(Val(SumAmt)))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(rows, 1, Format(Val(SumAmt), "########0.00"))
                        End If
                        Sumr = Val(Sumr) + Val(SumAmt)
                        If Val(TwoSheet) = 1 Then
                            .MSHFlexGrid1.set_TextMatrix(rows, 2, Math.Round(Val(gtamt)))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(rows, 2, Format(Val(gtamt), "########0.00"))
                        End If
                        mdt = DateAdd("m", 1, mdt)
                        ctr2 = ctr2 + 1
                    Loop
                End If
                ' A row is always added here; it carries the bold total only when the
                ' representative has two or more month rows, and otherwise stays blank.
                rows = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = rows + 1
                If ctr2 > 1 Then
                    ' CellFontBold applies to the current cell, so Row and Col are set before each
                    ' bold cell.
                    .MSHFlexGrid1.row = rows
                    .MSHFlexGrid1.col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    .MSHFlexGrid1.set_TextMatrix(rows, 0, "TOTAL : ")

                    .MSHFlexGrid1.row = rows
                    .MSHFlexGrid1.col = 1
                    myform.MSHFlexGrid1.CellFontBold = True
                    If Val(TwoSheet) = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(rows, 1, Math.Round(Val(Sumr)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(rows, 1, Format(Val(Sumr), "########0.00"))
                    End If
                    .MSHFlexGrid1.row = rows
                    .MSHFlexGrid1.col = 2
                    myform.MSHFlexGrid1.CellFontBold = True

                    If Val(TwoSheet) = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(rows, 2, Math.Round(Val(gtamt)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(rows, 2, Format(Val(gtamt), "########0.00"))
                    End If
                End If
                ' gtamtr adds up the amounts within the range, while gtbal adds up each
                ' representative's closing balance, opening balance included; neither is reset
                ' between representatives.
                gtamtr = Val(gtamtr) + Val(Sumr)
                gtbal = Val(gtbal) + Val(gtamt)
                ' sno counts processed representatives, and the grand total below is written only
                ' when it exceeds one.
                sno = sno + 1
                ' This blank row separates one representative's block from the next.
                rows = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = rows + 1
            End With
        Next

        If sno > 1 Then
            With myform
                rows = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = rows + 1
                myform.MSHFlexGrid1.Row = rows
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(rows, 0, "GRAND TOTAL")
                myform.MSHFlexGrid1.Row = rows
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                If Val(TwoSheet) = 1 Then
                    .MSHFlexGrid1.set_TextMatrix(rows, 1, Math.Round(Val(gtamtr)))
                Else
                    .MSHFlexGrid1.set_TextMatrix(rows, 1, Format(Val(gtamtr), "########0.00"))
                End If
                myform.MSHFlexGrid1.Row = rows
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                If Val(TwoSheet) = 1 Then
                    .MSHFlexGrid1.set_TextMatrix(rows, 2, Math.Round(Val(gtbal)))
                Else
                    .MSHFlexGrid1.set_TextMatrix(rows, 2, Format(Val(gtbal), "########0.00"))
                End If
            End With
        End If
        ' A trailing blank row follows the last block or the grand total.
        rows = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = rows + 1
        If IsNothing(rsgt) = False Then
            If rsgt.State = 1 Then rsgt.Close()
            rsgt = Nothing
        End If
        cn.Close()
        ' Proceed is still 0 when letterformat was nonzero, because no progress window was opened.
        Call SK_ModGlobal.pmsCloseProcess(Proceed)
        ' The log entry uses the form caption and the first 200 characters of the heading label.
        Call SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' myform is a ByVal parameter, so setting it to Nothing clears only this local reference
        ' and leaves the caller's form untouched.
        myform = Nothing
        rs = Nothing
        rsgt = Nothing
        GC.Collect()
    End Sub

End Class

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills the form's first grid with a party-wise, month-by-month comparison and then shows the
    ''' form. It adds a Quantity, AMT and GROSS column for each month in the period, plus three
    ''' total columns. It then joins the selected transaction queries with UNION, sorted so that
    ''' each head-quarter (HQR) group and each party inside it arrives as one unbroken run. A single
    ''' pass over the sorted rows writes an HQR heading row, a row per party, optional subtotal rows
    ''' and a grand total, keeping two parallel arrays of sums. Last, it drops whichever measure
    ''' columns the P_Rt7 to P_Rt9 flags leave unselected.
    ''' </summary>
    Public Sub Sk_MonthlyComparisonPartyWise_240310_g170318(ByVal Form11 As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_Rt1 As Integer, ByVal P_Rt2 As Integer, ByVal P_Rt3 As Integer, ByVal P_Rt4 As Integer, ByVal P_Rt5 As Integer, ByVal P_Rt6 As Integer, ByVal P_Rt7 As Integer, ByVal P_Rt8 As Integer, ByVal P_Rt9 As Integer, ByVal P_AllP As Integer, ByVal P_THQR As Object, ByVal LoginOperator As String)
        ' Errors do not stop the method; a failing step is skipped and the form is still captioned
        ' and shown at the end.
        On Error Resume Next

        Dim RepDtConstring As New ADODB.Connection
        RepDtConstring.Open(constring)
        Dim RepDtRs As New ADODB.Recordset

        ' The grid is reset to one header row, one empty data row and only the party-name column,
        ' because every later column index is worked out from get_Cols().
        Form11.MSHFlexGrid1.Clear()
        Form11.MSHFlexGrid1.Rows = 2
        Form11.MSHFlexGrid1.set_Cols(1)
        Form11.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
        Form11.MSHFlexGrid1.set_ColWidth(0, 3500)
        Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        Dim TempMonthList As Object

        Dim DtTemp9 As Object
        ' The loop starts on the first day of cdt1's month, so a period that starts mid-month
        ' still takes in that whole month. The loop runs until this date passes cdt2, so the month
        ' holding cdt2 is included as well.
        DtTemp9 = DateSerial(Year(cdt1), Month(cdt1), 1)
        Dim DtTemp10 As Object
        DtTemp10 = cdt2
        Dim MnthTemp6 As Object
        Dim Tt65 As Object

        ' Each pass adds three columns: the month label, which holds quantity, then AMT, then
        ' GROSS. For a period covering three calendar months this gives columns 1 to 9. The total
        ' columns then go at 10 to 12, for 13 columns in all.
        Do Until CDate(DtTemp9) > CDate(DtTemp10)
            MnthTemp6 = Format(DtTemp9, "MMM yy")
            ' TempMonthList starts as Nothing, which compares equal to "", so the first month is
            ' written without a leading comma. The finished list matches the 'MMM yy' strings the
            ' queries build from each document date.
            If TempMonthList = "" Then
                TempMonthList = "'" & MnthTemp6 & "'"
            Else
                TempMonthList = TempMonthList & ",'" & MnthTemp6 & "'"
            End If

            Tt65 = Form11.MSHFlexGrid1.get_Cols()
            Form11.MSHFlexGrid1.set_Cols(Tt65 + 3)
            ' The header is upper-cased here, and the month match in the read loop upper-cases
            ' both sides, so the label's case does not matter there.
            Form11.MSHFlexGrid1.set_TextMatrix(0, Tt65, UCase(MnthTemp6))
            Form11.MSHFlexGrid1.set_ColWidth(Tt65, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(Tt65, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(Tt65, 1)

            Form11.MSHFlexGrid1.set_TextMatrix(0, Tt65 + 1, "AMT")
            Form11.MSHFlexGrid1.set_ColWidth(Tt65 + 1, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(Tt65 + 1, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(Tt65 + 1, 1)
            Form11.MSHFlexGrid1.set_TextMatrix(0, Tt65 + 2, "GROSS")
            Form11.MSHFlexGrid1.set_ColWidth(Tt65 + 2, 1500)
            Form11.MSHFlexGrid1.set_ColAlignment(Tt65 + 2, 7)
            Form11.MSHFlexGrid1.set_ColAlignmentFixed(Tt65 + 2, 1)

            DtTemp9 = DateAdd("m", 1, CDate(DtTemp9))
        Loop
        ' The three total columns are always the last three, and the read loop finds TOTAL QTY as
        ' get_Cols() - 3. These headers must stay the final columns for that to hold.
        Tt65 = Form11.MSHFlexGrid1.get_Cols()
        Form11.MSHFlexGrid1.set_Cols(Tt65 + 3)
        Form11.MSHFlexGrid1.set_TextMatrix(0, Tt65, "TOTAL QTY")
        Form11.MSHFlexGrid1.set_ColWidth(Tt65, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(Tt65, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Tt65, 1)
        Form11.MSHFlexGrid1.set_TextMatrix(0, Tt65 + 1, "TOTAL AMT")
        Form11.MSHFlexGrid1.set_ColWidth(Tt65 + 1, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(Tt65 + 1, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Tt65 + 1, 1)
        Form11.MSHFlexGrid1.set_TextMatrix(0, Tt65 + 2, "TOTAL GROSS")
        Form11.MSHFlexGrid1.set_ColWidth(Tt65 + 2, 1500)
        Form11.MSHFlexGrid1.set_ColAlignment(Tt65 + 2, 7)
        Form11.MSHFlexGrid1.set_ColAlignmentFixed(Tt65 + 2, 1)

        Dim Tt1 As Object
        Dim Tt2() As Object
        Dim Tt7() As Object
        ' Tt7 holds running sums for the current HQR group and Tt2 holds sums over the whole
        ' report. Both are indexed by grid column, so one slot lines up with each grid column.
        Tt1 = Form11.MSHFlexGrid1.get_Cols() - 1
        ReDim Tt2(Tt1)
        ReDim Tt7(Tt1)

        Dim SqlStr10 As Object
        Dim SqlStr20 As Object
        Dim SqlStr30 As Object
        Dim SqlStr40 As Object
        Dim SqlStr50 As Object
        Dim SqlStr60 As Object
        Dim M1 As Object
        Dim M2 As Object
        Dim Hqr As Object
        Dim Party1 As Object
        Dim party2 As Object
        Dim Invno6 As Object
        Dim Invno7 As Object
        Dim PartyWise2 As Object
        Dim TRow As Integer
        Dim MonthNo As Object
        Dim TRow1 As Object

        Dim GotRow As Double
        Dim MonT As Object
        Dim MonT1 As Object

        Dim Qty1 As Double
        Dim Amt1 As Double
        Dim Gross1 As Double
        Dim Tt64 As Double

        ' SqlStr40 is the base query, and every selected source is appended to it with UNION. When
        ' P_AllP is 0 it is a sales query limited to district number 0 and party code 0.
        If P_AllP = 0 Then
            SqlStr40 = "SELECT '0' As Type4," & _
                       "district.districtname As HQR," & _
                       "Party.Pname As Party ," & _
                       "sale.invdate As Invdate," & _
                       "Format(sale.invdate, 'MMM yy') As Smonth," & _
                       "'SALE-'+Sale.Invno As Invno," & _
                       "Sale.Gross As Gross," & _
                       "Sum(saledetail.quantity) AS Qty," & _
                       "Sum(saledetail.quantity*Saledetail.rate-saledetail.discount) AS Amount " & _
                       "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN " & _
                       "party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = " & _
                       "district.districtno  Where Format(Sale.Invdate, 'MMM yy') In (" & TempMonthList & ") And " & _
                       "District.districtno = (0) And Sale.Pcode = (0) GROUP BY district.districtname," & _
                       "Party.Pname, sale.invdate,Sale.Gross,Sale.Invno"
        Else
            ' When P_AllP is set, every party in the chosen districts comes back with a blank
            ' month and zero values. Such a row still creates the party's grid row, but the blank
            ' month means nothing is added to it. As a result, parties with no documents in the
            ' period still appear.
            SqlStr40 = "SELECT '0' As Type4," & _
                       "district.districtname As HQR," & _
                       "Party.Pname As Party ," & _
                       "'' As Invdate," & _
                       "'' As Smonth," & _
                       "'' As Invno," & _
                       "'0' As Gross," & _
                       "'0' AS Qty," & _
                       "'0' AS Amount " & _
                       "FROM party LEFT JOIN " & _
                       "district ON party.partydistrict = " & _
                       "district.districtno  Where District.districtname In (" & P_THQR & ")"
        End If

        ' P_THQR is a ready-made, quoted list of district names that is pasted straight into the
        ' IN clause. All five source queries return the same nine columns in the same order so
        ' that UNION can combine them.
        SqlStr10 = "SELECT '1' As Type4," & _
                   "district.districtname As HQR," & _
                   "Party.Pname As Party," & _
                   "sale.invdate As Invdate," & _
                   "Format(sale.invdate, 'MMM yy') As Smonth," & _
                   "'SALE-'+Sale.Invno As Invno," & _
                   "Sale.Gross As Gross," & _
                   "Sum(saledetail.quantity) AS Qty," & _
                   "Sum(saledetail.quantity*Saledetail.rate-saledetail.discount) AS Amount " & _
                   "FROM ((sale INNER JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN " & _
                   "party ON sale.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = " & _
                   "district.districtno  Where Format(Sale.Invdate, 'MMM yy') In (" & TempMonthList & ") And " & _
                   "District.districtname In (" & P_THQR & ") GROUP BY district.districtname," & _
                   "Party.Pname, sale.invdate,Sale.Gross,Sale.Invno"


        ' Transfer-out rows are tagged Type4 '2' and get a 'TOUT-' prefix. This keeps their
        ' numbers distinct from sales numbers in the Invno check used for gross.
        SqlStr20 = "SELECT '2' As Type4," & _
                   "district.districtname As HQR," & _
                   "Party.Pname As Party," & _
                   "Transferout.invdate As Invdate," & _
                   "Format(Transferout.invdate, 'MMM yy') As Smonth," & _
                   "'TOUT-'+Transferout.Invno As Invno," & _
                   "Transferout.Gross As Gross," & _
                   "Sum(Transferoutdetail.quantity) AS Qty," & _
                   "Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
                   "FROM ((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) LEFT JOIN " & _
                   "party ON Transferout.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = " & _
                   "district.districtno  Where Format(Transferout.Invdate, 'MMM yy') In (" & TempMonthList & ") And " & _
                   "District.districtname In (" & P_THQR & ") GROUP BY district.districtname," & _
                   "Party.Pname, Transferout.invdate,Transferout.Gross,Transferout.Invno"

        ' The three credit queries differ only in the Creditdetail.status letter they keep (F, B
        ' or E) and in their Type4 tag (3, 4 or 5). The read loop negates quantity, amount and
        ' gross for all three tags.
        SqlStr30 = "SELECT '3' As Type4," & _
                   "district.districtname As HQR," & _
                   "Party.Pname As Party," & _
                   "Credit.Creditdate As Invdate," & _
                   "Format(Credit.Creditdate, 'MMM yy') As Smonth," & _
                   "'CDT-'+Credit.Creditno As Invno," & _
                   "Credit.Gross As Gross," & _
                   "Sum(Creditdetail.quantity) AS Qty," & _
                   "Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
                   "FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN " & _
                   "party ON Credit.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = " & _
                   "district.districtno  Where Format(Credit.Creditdate, 'MMM yy') In (" & TempMonthList & ") And " & _
                   "District.districtname In (" & P_THQR & ") And Creditdetail.status = 'F' " & _
                   "GROUP BY district.districtname,Party.Pname, Credit.Creditdate," & _
                   "Credit.Gross,Credit.Creditno"

        SqlStr50 = "SELECT '4' As Type4," & _
                   "district.districtname As HQR," & _
                   "Party.Pname As Party," & _
                   "Credit.Creditdate As Invdate," & _
                   "Format(Credit.Creditdate, 'MMM yy') As Smonth," & _
                   "'CDT-'+Credit.Creditno As Invno," & _
                   "Credit.Gross As Gross," & _
                   "Sum(Creditdetail.quantity) AS Qty," & _
                   "Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
                   "FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN " & _
                   "party ON Credit.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = " & _
                   "district.districtno  Where Format(Credit.Creditdate, 'MMM yy') In (" & TempMonthList & ") And " & _
                   "District.districtname In (" & P_THQR & ") And Creditdetail.status = 'B' " & _
                   "GROUP BY district.districtname,Party.Pname, Credit.Creditdate," & _
                   "Credit.Gross,Credit.Creditno"

        SqlStr60 = "SELECT '5' As Type4," & _
                   "district.districtname As HQR," & _
                   "Party.Pname As Party," & _
                   "Credit.Creditdate As Invdate," & _
                   "Format(Credit.Creditdate, 'MMM yy') As Smonth," & _
                   "'CDT-'+Credit.Creditno As Invno," & _
                   "Credit.Gross As Gross," & _
                   "Sum(Creditdetail.quantity) AS Qty," & _
                   "Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
                   "FROM ((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) LEFT JOIN " & _
                   "party ON Credit.pcode = party.pcode) LEFT JOIN district ON party.partydistrict = " & _
                   "district.districtno  Where Format(Credit.Creditdate, 'MMM yy') In (" & TempMonthList & ") And " & _
                   "District.districtname In (" & P_THQR & ") And Creditdetail.status = 'E' " & _
                   "GROUP BY district.districtname,Party.Pname, Credit.Creditdate," & _
                   "Credit.Gross,Credit.Creditno"

        ' P_Rt1 to P_Rt5 each add one source to the union when they equal 1. If all five are 0,
        ' only the base query runs.
        If P_Rt1 = 1 Then
            SqlStr40 = "" & SqlStr40 & " UNION " & SqlStr10 & ""
        End If

        If P_Rt2 = 1 Then
            SqlStr40 = "" & SqlStr40 & " UNION " & SqlStr20 & ""
        End If

        If P_Rt3 = 1 Then
            SqlStr40 = "" & SqlStr40 & " UNION " & SqlStr30 & ""
        End If

        If P_Rt4 = 1 Then
            SqlStr40 = "" & SqlStr40 & " UNION " & SqlStr50 & ""
        End If

        If P_Rt5 = 1 Then
            SqlStr40 = "" & SqlStr40 & " UNION " & SqlStr60 & ""
        End If

        ' The ORDER BY is what the control-break loop relies on. HQR and Party must arrive grouped
        ' for the heading and party rows to come out right. Invno follows Invdate so that rows for
        ' the same document sit next to each other.
        RepDtRs.Open("" & SqlStr40 & " Order By HQR,Party,Invdate,Invno", RepDtConstring, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        M1 = RepDtRs.RecordCount
        If M1 > 0 Then
            Do While Not RepDtRs.EOF
                M2 = RepDtRs("HQR").Value
                ' Hqr starts as Nothing, so the first record always opens a group. After that, a
                ' group closes only when the HQR name changes.
                If M2 <> Hqr Then
                    ' A subtotal row is written only when P_Rt6 is set and the closing group holds
                    ' more than one party, since a single party's row already shows its own
                    ' totals.
                    If (PartyWise2 > 1 And Val(P_Rt6) > 0) Then
                        TRow = Form11.MSHFlexGrid1.Rows
                        Form11.MSHFlexGrid1.Rows = TRow + 1
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, 0, "TOTAL")
                        For MonthNo = 1 To Form11.MSHFlexGrid1.get_Cols() - 1
                            If (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS") Then
                                Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, Format(Val(Tt7(MonthNo)), "########0.00"))
                            Else
                                Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, Format(Val(Tt7(MonthNo)), "########0.0###"))
                            End If
                        Next
                    End If

                    ' On the very first group, TRow and PartyWise2 are still zero. The next lines
                    ' then set Rows to 1 and back to 2, so the first heading lands in row 1, the
                    ' empty row left by the reset. Later groups instead leave one blank separator
                    ' row before the heading.
                    If PartyWise2 > 0 Then
                        TRow = Form11.MSHFlexGrid1.Rows
                    End If

                    Form11.MSHFlexGrid1.Rows = TRow + 1
                    TRow = Form11.MSHFlexGrid1.Rows
                    Form11.MSHFlexGrid1.Rows = TRow + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(TRow, 0, M2)

                    Form11.MSHFlexGrid1.Row = TRow
                    Form11.MSHFlexGrid1.Col = 0
                    Form11.MSHFlexGrid1.CellBackColor = Color.Yellow

                    Party1 = ""
                    party2 = ""
                    ' Clearing party2 and PartyWise2 makes the first party of the new group always
                    ' get its own row, and restarts the party count used for the subtotal test.
                    PartyWise2 = 0

                    ' TRow1 counts HQR groups; the grand total is written only when there are two
                    ' or more.
                    TRow1 = TRow1 + 1
                    For MonthNo = LBound(Tt7) To UBound(Tt7)
                        Tt7(MonthNo) = 0
                    Next
                End If
                Hqr = RepDtRs("HQR").Value
                Party1 = RepDtRs("Party").Value
                ' Because rows are sorted by party within each HQR, a party's documents are
                ' consecutive, and a new row is opened only when the name changes. All later
                ' additions go to row TRow.
                If Party1 <> party2 Then
                    TRow = Form11.MSHFlexGrid1.Rows
                    Form11.MSHFlexGrid1.Rows = TRow + 1
                    Form11.MSHFlexGrid1.set_TextMatrix(TRow, 0, RepDtRs("Party").Value)
                    ' Each cell is seeded as text. Money columns start as "0.00" and quantity
                    ' columns as "0.0", and these strings are what the adds below read back with
                    ' Val.
                    For MonthNo = 1 To Form11.MSHFlexGrid1.get_Cols() - 1
                        If (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS") Then
                            Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, "0.00")
                        Else
                            Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, "0.0")
                        End If
                    Next
                    PartyWise2 = PartyWise2 + 1
                End If
                party2 = RepDtRs("Party").Value

                ' A null month, quantity or amount becomes a blank or a zero. Rows from the
                ' all-party query arrive with a blank month and are passed over by the month check
                ' below.
                If Not IsDBNull(RepDtRs("SMonth").Value) Then
                    MonT = RepDtRs("SMonth").Value
                Else
                    MonT = ""
                End If
                If Not IsDBNull(RepDtRs("Qty").Value) Then
                    Qty1 = RepDtRs("Qty").Value
                Else
                    Qty1 = 0
                End If
                If Not IsDBNull(RepDtRs("Amount").Value) Then
                    Amt1 = RepDtRs("Amount").Value
                Else
                    Amt1 = 0
                End If

                ' Credit rows are subtracted from the party's totals. A credit of quantity 4
                ' against a sale of 10 in the same month leaves 6.0.
                If RepDtRs("Type4").Value = "3" Or RepDtRs("Type4").Value = "4" Or RepDtRs("Type4").Value = "5" Then
                    Qty1 = 0 - Val(Qty1)
                    Amt1 = 0 - Val(Amt1)
                End If

                If LTrim(RTrim(MonT)) <> "" Then

                    GotRow = 0

                    ' GotRow ends up as the column index of the matching month header, not a row
                    ' number. The matching column holds quantity, GotRow + 1 holds AMT and GotRow
                    ' + 2 holds GROSS.
                    For MonthNo = 1 To Form11.MSHFlexGrid1.get_Cols() - 1
                        MonT1 = Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo)
                        If UCase(MonT) = UCase(MonT1) Then
                            GotRow = MonthNo
                            Exit For
                        End If
                    Next
                    ' Each cell is summed as text and then reformatted. The formats use no
                    ' grouping separator, because Val stops reading at a comma. Quantity shows one
                    ' to four decimals, so 3 shows as 3.0 and 2.125 as 2.125. Amounts always show
                    ' two decimals.
                    If GotRow > 0 Then
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, GotRow, _
                                Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, GotRow)) + Val(Qty1))
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, GotRow, _
                                Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, GotRow)), "########0.0###"))
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, GotRow + 1, _
                                Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, GotRow + 1)) + Val(Amt1))
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, GotRow + 1, _
                                Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, GotRow + 1)), "########0.00"))

                        ' The same quantity and amount go into both the group sums (Tt7) and the
                        ' report sums (Tt2), keeping subtotals and the grand total in step with
                        ' the cells.
                        Tt7(GotRow) = Val(Tt7(GotRow)) + Val(Qty1)
                        Tt7(GotRow + 1) = Val(Tt7(GotRow + 1)) + Val(Amt1)
                        Tt2(GotRow) = Val(Tt2(GotRow)) + Val(Qty1)
                        Tt2(GotRow + 1) = Val(Tt2(GotRow + 1)) + Val(Amt1)

                        ' Tt64 is the TOTAL QTY column. Every amount is also added across into the
                        ' party's period totals.
                        Tt64 = Form11.MSHFlexGrid1.get_Cols() - 3
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, Tt64, _
                                Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, Tt64)) + Val(Qty1))
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, Tt64, _
                                Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, Tt64)), "########0.0###"))
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, Tt64 + 1, _
                                Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, Tt64 + 1)) + Val(Amt1))
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, Tt64 + 1, _
                                Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, Tt64 + 1)), "########0.00"))

                        Tt7(Tt64) = Val(Tt7(Tt64)) + Val(Qty1)
                        Tt7(Tt64 + 1) = Val(Tt7(Tt64 + 1)) + Val(Amt1)
                        Tt2(Tt64) = Val(Tt2(Tt64)) + Val(Qty1)
                        Tt2(Tt64 + 1) = Val(Tt2(Tt64 + 1)) + Val(Amt1)

                        If Not IsDBNull(RepDtRs("Invno").Value) Then
                            Invno7 = RepDtRs("Invno").Value
                        Else
                            Invno7 = ""
                        End If
                        ' Gross is stored once per document, not per line. It is added only when
                        ' this row's Invno differs from the previous row's. For example, a credit
                        ' note that has both F and B lines comes back as two rows under one CDT-
                        ' number. Both rows add their quantity and amount, but its gross is
                        ' counted once.
                        If Invno7 <> Invno6 Then
                            If Not IsDBNull(RepDtRs("Gross").Value) Then
                                Gross1 = RepDtRs("Gross").Value
                            Else
                                Gross1 = 0
                            End If
                            ' Credit gross is negated in the same way as quantity and amount, so
                            ' it reduces the month's gross.
                            If RepDtRs("Type4").Value = "3" Or RepDtRs("Type4").Value = "4" Or RepDtRs("Type4").Value = "5" Then
                                Gross1 = 0 - Val(Gross1)
                            End If
                            Form11.MSHFlexGrid1.set_TextMatrix(TRow, GotRow + 2, _
                                    Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, GotRow + 2)) + Val(Gross1))
                            Form11.MSHFlexGrid1.set_TextMatrix(TRow, GotRow + 2, _
                                    Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, GotRow + 2)), "########0.00"))

                            Tt7(GotRow + 2) = Val(Tt7(GotRow + 2)) + Val(Gross1)
                            Tt2(GotRow + 2) = Val(Tt2(GotRow + 2)) + Val(Gross1)

                            Form11.MSHFlexGrid1.set_TextMatrix(TRow, Tt64 + 2, _
                                    Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, Tt64 + 2)) + Val(Gross1))
                            Form11.MSHFlexGrid1.set_TextMatrix(TRow, Tt64 + 2, _
                                    Format(Val(Form11.MSHFlexGrid1.get_TextMatrix(TRow, Tt64 + 2)), "########0.00"))

                            Tt7(Tt64 + 2) = Val(Tt7(Tt64 + 2)) + Val(Gross1)
                            Tt2(Tt64 + 2) = Val(Tt2(Tt64 + 2)) + Val(Gross1)
                        End If

                        ' Invno6 is updated only for rows that carry a month, and it is not
                        ' cleared when the party or HQR changes.
                        If Not IsDBNull(RepDtRs("Invno").Value) Then
                            Invno6 = RepDtRs("Invno").Value
                        Else
                            Invno6 = ""
                        End If
                    End If
                End If

                RepDtRs.MoveNext()
            Loop

            ' After the loop the last group has not yet met an HQR change, so its subtotal row has
            ' to be written here under the same rule.
            If PartyWise2 > 1 And Val(P_Rt6) > 0 Then
                TRow = Form11.MSHFlexGrid1.Rows
                Form11.MSHFlexGrid1.Rows = TRow + 1
                Form11.MSHFlexGrid1.set_TextMatrix(TRow, 0, "TOTAL")
                For MonthNo = 1 To Form11.MSHFlexGrid1.get_Cols() - 1
                    If (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS") Then
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, Format(Val(Tt7(MonthNo)), "########0.00"))
                    Else
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, Format(Val(Tt7(MonthNo)), "########0.0###"))
                    End If
                Next

            End If

            ' The grand total comes after one blank row and is built from Tt2, which is never
            ' reset between groups.
            If TRow1 > 1 Then
                TRow = Form11.MSHFlexGrid1.Rows
                Form11.MSHFlexGrid1.Rows = TRow + 1
                TRow = Form11.MSHFlexGrid1.Rows
                Form11.MSHFlexGrid1.Rows = TRow + 1
                Form11.MSHFlexGrid1.set_TextMatrix(TRow, 0, "GRAND TOTAL")
                For MonthNo = 1 To Form11.MSHFlexGrid1.get_Cols() - 1
                    If (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS") Then
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, Format(Val(Tt2(MonthNo)), "########0.00"))
                    Else
                        Form11.MSHFlexGrid1.set_TextMatrix(TRow, MonthNo, Format(Val(Tt2(MonthNo)), "########0.0###"))
                    End If
                Next
            End If
        End If

        ' Both close calls sit outside the record-count check, so they run whether or not any rows
        ' came back.
        RepDtRs.Close()
        RepDtConstring.Close()

        ' P_Rt7 selects amount, P_Rt8 quantity and P_Rt9 gross, as the branches below show. When
        ' none of the three is 0, every column stays.
        If Val(P_Rt7) = 0 Or Val(P_Rt8) = 0 Or Val(P_Rt9) = 0 Then

            ' When only amount is chosen, or nothing is chosen, only the amount columns are kept.
            ' Every pass below walks from the rightmost column down to 1. Moving a column to the
            ' end and shrinking Cols then removes it without shifting any column still to be
            ' examined.
            If (Val(P_Rt7) = 0 And Val(P_Rt8) = 0 And Val(P_Rt9) = 0) Or (Val(P_Rt7) > 0 And Val(P_Rt8) = 0 And Val(P_Rt9) = 0) Then

                Tt64 = Form11.MSHFlexGrid1.get_Cols() - 1

                For MonthNo = Tt64 To 1 Step -1
                    If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT" Then
                        ' Each AMT header takes the month label from the column to its left.
                        ' Because the walk goes right to left, the month column is reached next,
                        ' and as it is neither AMT nor TOTAL AMT it is removed. The month name
                        ' ends up over the amount figures.
                        Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo - 1))
                    Else
                        If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT" Then
                            ' Resetting TOTAL AMT to itself only keeps that column out of the
                            ' removal branch.
                            Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, "TOTAL AMT")
                        Else
                            ' Any column that is not an amount column, including GROSS, TOTAL
                            ' GROSS and TOTAL QTY, is removed here.
                            Form11.MSHFlexGrid1.set_ColPosition(MonthNo, Form11.MSHFlexGrid1.get_Cols() - 1)
                            Form11.MSHFlexGrid1.set_Cols(Form11.MSHFlexGrid1.get_Cols() - 1)
                        End If
                    End If
                Next MonthNo
            Else

                ' When only gross is chosen, each GROSS header takes the month label from two
                ' columns to its left. That month column and its AMT column are removed later in
                ' the walk.
                If Val(P_Rt7) = 0 And Val(P_Rt8) = 0 And Val(P_Rt9) > 0 Then

                    Tt64 = Form11.MSHFlexGrid1.get_Cols() - 1

                    For MonthNo = Tt64 To 1 Step -1
                        If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS" Then
                            Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo - 2))
                        Else
                            If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS" Then
                                Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, "TOTAL GROSS")
                            Else
                                Form11.MSHFlexGrid1.set_ColPosition(MonthNo, Form11.MSHFlexGrid1.get_Cols() - 1)
                                Form11.MSHFlexGrid1.set_Cols(Form11.MSHFlexGrid1.get_Cols() - 1)
                            End If
                        End If
                    Next MonthNo
                Else

                    ' When only quantity is chosen, all four money headers are dropped. The
                    ' month-labelled columns, which already hold quantities, and TOTAL QTY remain.
                    If Val(P_Rt7) = 0 And Val(P_Rt8) > 0 And Val(P_Rt9) = 0 Then

                        Tt64 = Form11.MSHFlexGrid1.get_Cols() - 1

                        For MonthNo = Tt64 To 1 Step -1
                            If (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS") Then
                                Form11.MSHFlexGrid1.set_ColPosition(MonthNo, Form11.MSHFlexGrid1.get_Cols() - 1)
                                Form11.MSHFlexGrid1.set_Cols(Form11.MSHFlexGrid1.get_Cols() - 1)
                            End If
                        Next MonthNo
                    Else

                        ' When quantity and amount are chosen, only the gross columns go.
                        If Val(P_Rt8) > 0 And Val(P_Rt7) > 0 And Val(P_Rt9) = 0 Then

                            Tt64 = Form11.MSHFlexGrid1.get_Cols() - 1

                            For MonthNo = Tt64 To 1 Step -1
                                If (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS") Then
                                    Form11.MSHFlexGrid1.set_ColPosition(MonthNo, Form11.MSHFlexGrid1.get_Cols() - 1)
                                    Form11.MSHFlexGrid1.set_Cols(Form11.MSHFlexGrid1.get_Cols() - 1)
                                End If
                            Next MonthNo
                        Else

                            ' When quantity and gross are chosen, only the amount columns go, and
                            ' the month label stays over the quantity column.
                            If Val(P_Rt8) > 0 And Val(P_Rt7) = 0 And Val(P_Rt9) > 0 Then
                                Tt64 = Form11.MSHFlexGrid1.get_Cols() - 1
                                For MonthNo = Tt64 To 1 Step -1
                                    If (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT") Or (Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT") Then
                                        Form11.MSHFlexGrid1.set_ColPosition(MonthNo, Form11.MSHFlexGrid1.get_Cols() - 1)
                                        Form11.MSHFlexGrid1.set_Cols(Form11.MSHFlexGrid1.get_Cols() - 1)
                                    End If
                                Next MonthNo

                            Else
                                ' When amount and gross are chosen, each month label moves onto
                                ' its AMT column. The quantity columns and TOTAL QTY are removed,
                                ' while AMT, TOTAL AMT, GROSS and TOTAL GROSS stay.
                                If Val(P_Rt8) = 0 And Val(P_Rt7) > 0 And Val(P_Rt9) > 0 Then

                                    Tt64 = Form11.MSHFlexGrid1.get_Cols() - 1

                                    For MonthNo = Tt64 To 1 Step -1
                                        If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "AMT" Then
                                            Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo - 1))
                                        Else
                                            If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL AMT" Then
                                                Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, "TOTAL AMT")
                                            Else
                                                If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "GROSS" Then
                                                    Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, "GROSS")
                                                Else
                                                    If Form11.MSHFlexGrid1.get_TextMatrix(0, MonthNo) = "TOTAL GROSS" Then
                                                        Form11.MSHFlexGrid1.set_TextMatrix(0, MonthNo, "TOTAL GROSS")
                                                    Else
                                                        Form11.MSHFlexGrid1.set_ColPosition(MonthNo, Form11.MSHFlexGrid1.get_Cols() - 1)
                                                        Form11.MSHFlexGrid1.set_Cols(Form11.MSHFlexGrid1.get_Cols() - 1)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next MonthNo

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' One empty row is added at the bottom, and the header row is fixed. The cursor is then
        ' placed on the first data row.
        Form11.MSHFlexGrid1.Rows = Form11.MSHFlexGrid1.Rows + 1
        Form11.MSHFlexGrid1.FixedRows = 1

        Form11.MSHFlexGrid1.Row = 1
        Form11.MSHFlexGrid1.Col = 0

        ' The caption shows only the month and year of each end of the period, not the exact days.
        Form11.Label3.Text = "Party Wise Monthly Comparision From " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")

        Form11.Text = "Party Wise Monthly Comparision"
        Form11.Show()
    End Sub
End Class

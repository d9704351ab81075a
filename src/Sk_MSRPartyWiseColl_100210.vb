' Builds a party-wise collection report, grouped by MSR, into the grid of the form passed in, then
' shows that form. The flow has five stages. First the date range is settled. A selection form is
' then shown and its choices are read. Next the grid's column headers are built: months when
' parties go in rows, or party names when months go in rows, followed by three total columns. One
' UNION query is then run and its MSR-sorted rows are walked, adding heading, detail, subtotal and
' grand-total rows. Running sums live in the grid cells and, in parallel, in the arrays B2 (per
' MSR) and C2 (whole report), indexed by grid column.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' myform must expose MSHFlexGrid1, Label3, Text and Show, because all output goes there. cddt1
    ''' and cddt2 are ByVal, so the assignments to them further down never reach the caller.
    ''' </summary>
    Sub Sk_MSRPartyWiseColl_100210(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) ' Report of Party Wise SR Collection

        ' With On Error Resume Next, a failing statement is skipped and execution carries on, so a
        ' query that fails to open leaves its recordset empty rather than stopping the report.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        ' This single connection serves every query below and is closed on each exit path: the
        ' dialog cancels, the three selection-form aborts, and the normal end.
        cn1.Open(constring)
        Dim cform As Object
        cform = myform
        ' cdt1 and cdt2 are shared fields rather than locals; the date checks, the query date
        ' strings and the report titles all read them.
        cdt1 = cddt1
        cdt2 = cddt2

        ' The grid is emptied to zero rows and columns before any layout is rebuilt.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)

        ' In this branch a missing date falls back to the company's year bounds, and the date
        ' dialog is shown in every case.
        If UseReportDateUniv = False Then
            Dim a As Object
            Dim RptCompany As New ADODB.Recordset
            a = "SELECT yearfrom, yearto,prefix From company"
            RptCompany.Open(a, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' An unset Date equals the time-only value 12:00:00 AM (day one, midnight), so this
            ' comparison catches dates the caller never filled in, as well as values that are not
            ' dates at all.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                ' The year bounds come from the first row of the company table only.
                cdt1 = RptCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = RptCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                ' The shared h_cdt1 also receives the start of the company year.
                h_cdt1 = RptCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RptCompany.Close()
            ' A return value of 5 ends the report before anything is queried; the connection is
            ' closed first.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Sub
            End If
        Else
            ' In this branch the dialog appears only when a date is missing or unset; supplied
            ' dates are used as they are.
            If Not IsDate(cdt1) = True Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) = True Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn1.Close()
                    Exit Sub
                End If
            End If
        End If

        Dim e, G As Object

        ' e and G are month-first strings spliced between # delimiters in every query. The escaped
        ' slash stays a literal slash whatever the machine's date separator is.
        e = Format(cdt1, "MM\/dd\/yyyy")
        G = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim PartyRec As New ADODB.Recordset

        Dim PartyRec1 As New ADODB.Recordset

        Dim va, vb, vc, VD, ve, VF As Object
        Dim VG, vh, VI As Object
        Dim vj, vk, vl As Object

        ' These strings configure the selection form opened by Sk_LoadCusparty. VI lists five
        ' options, and rows 1 to 5 of that form's third grid are read below, in the same order, as
        ' vz, wy, xz, yz and zx.
        va = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT" 'DISTRIBUTION

        vb = "SELECT"
        vc = "3000"
        VD = "1"
        ve = "Select msrname,msrno,pcode From msr Order By msrname"
        VF = "M.S.R NAME,NO,PCODE"
        VG = "3000,1,1"
        vh = "1,1,1"
        VI = "PARTY IN ROW,USE LESS BY%,ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME"
        vj = "SELECT"
        vk = "3000"
        vl = "1"

        'va:TypeBox,vb:AllCaption,vc:AllColWidth,vd:AllDefCode,ve:LoadStr,vf:ColCaption,vg:FixColWidth,vh:FixColType,vi:ColName,vj:NMSelectCaption,vk:NMSelectColWidth,vl:NMSelectDefCode

        Call Sk_LoadCusparty(va, 1, vb, vc, VD, 1, cn1, 0, "LESS BY %", "", ve, 0, VF, VG, vh, 1, cn1, VI, 1, vj, vk, vl, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' The report stops if the reject box is ticked, or if either the first or the second grid
        ' of the selection form has only one row.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
            Exit Sub
        ElseIf SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn1.Close()
            Exit Sub
        ElseIf SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn1.Close()
            Exit Sub
        End If

        Dim A1, J1 As Object

        Dim L1, T1, U1 As Object

        Dim N1, O1 As Object

        Dim vz, wy, xz, yz, zx As Object
        Dim CheckPartyRow, CheckPartyColumn As Long
        Dim VY As Object
        Dim bv, Q1, XU, A2 As Object
        Dim B2(), C2() As Object
        Dim Wx, Wz, Md, [Me], W6, W7, W4, W5, vv As Object
        Dim W0, W1, W2, W3, W8 As Object
        Dim VR, Px1, Py1, Pz1, Pj1, Pw1 As Object
        Dim Z7, Z6, Z5, Y4, Y5, Y3 As Object
        Dim Dj1, Dk1, Dl1, Dm1, Dn1, Do1, Dq1 As Object
        Dim MonthDate, EndDate As Date
        Dim Ca1 As Object

        ' A1 chooses the invoice source from rows 1 and 2 of the first grid. Only row 1 ticked
        ' gives 1 (sale), only row 2 ticked gives 2 (Transferout), and both ticked or neither
        ' ticked give 3 (both sources).
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                A1 = 3
            Else
                A1 = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                A1 = 2
            Else
                A1 = 3
            End If
        End If

        ' J1 becomes 5 as soon as any row in the second grid is ticked. If none is ticked it stays
        ' 0, and the next loop then takes every row.
        J1 = 0

        For Ca1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 'Party or Rec
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Ca1, 1) = 1 Then
                J1 = 5
                Exit For
            End If
        Next

        ' T1 builds a quoted, comma-separated list from column 2 for the SQL IN clauses, with
        ' single quotes doubled; for example, the names A'B and C give 'A''B','C'. T1 and U1 start
        ' as Nothing, which compares equal to "", so the first item starts each list.
        For Ca1 = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1 'Party or Rec
            If J1 = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Ca1, 1) = 1 Then
                If T1 = "" Then
                    T1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Ca1, 2), "'", "''") & "'"
                Else
                    T1 = T1 & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Ca1, 2), "'", "''") & "'"
                End If
                If U1 = "" Then
                    U1 = Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Ca1, 3))
                Else
                    U1 = U1 & "," & Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(Ca1, 3))
                End If
            End If
        Next

        ' Val turns blank or non-numeric text into 0, and a value of 0 turns off the less-by
        ' percentage calculation further down.
        N1 = Val(SK_FrmCusparty.Text1.Text) 'Use LessBy%

        ' vz puts parties in rows, and wy switches the data to moneydetail credits with the
        ' less-by VAT rule. xz rounds the totals rows, yz adds an ASM row, and zx adds an HQR row
        ' under each MSR heading.
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
            vz = 1
        Else
            vz = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
            wy = 1
        Else
            wy = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
            xz = 1
        Else
            xz = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then
            yz = 1
        Else
            yz = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(5, 1) = 1 Then
            zx = 1
        Else
            zx = 0
        End If
        ' The selection form is closed only after all its values have been copied into locals; it
        ' is closed again at the end of the report.
        SK_FrmCusparty.Close()

        CheckPartyRow = 200
        CheckPartyColumn = 1

        VY = "Party Wise MSR Colletion From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Dim K, L As Object

        ' Both subqueries are correlated to the outer Msr and moneydetail rows. They match
        ' partysharedetail rows for that MSR that fall either in the same month as the money date
        ' or on or before it. K returns the month label of the newest such date; L counts the
        ' matching rows. The money queries use K to pick the share period, and L = 0 to send
        ' parties without share rows through party.msrno instead.
        K = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(moneydetail.mdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= moneydetail.mdate"
        L = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.msrno = Msr.Msrno And Format(partysharedetail.Sdate,'MMM yy') = Format(moneydetail.mdate,'MMM yy') Or partysharedetail.msrno = Msr.Msrno And partysharedetail.Sdate <= moneydetail.mdate"

        ' In the party-in-row layout, column 0 holds the party, and one column is added per
        ' calendar month from cdt1's month through cdt2.
        If vz > 0 Then '       For Party in One Row
            myform.MSHFlexGrid1.Clear()
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME")
            myform.MSHFlexGrid1.set_ColWidth(0, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            ' Starting on day 1 of cdt1's month keeps the last partial month inside the loop. For
            ' example, a range from the 15th of one month to the 10th of the month two later
            ' produces three month columns.
            MonthDate = DateSerial(Year(cdt1), Month(cdt1), 1)
            EndDate = cdt2
            Do While MonthDate <= EndDate
                bv = myform.MSHFlexGrid1.get_Cols
                myform.MSHFlexGrid1.set_Cols(bv + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, bv, UCase(Format(MonthDate, "MMM yy")))
                myform.MSHFlexGrid1.set_ColWidth(bv, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(bv, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(bv, 1)
                MonthDate = DateAdd("m", 1, MonthDate)
            Loop
        Else
            myform.MSHFlexGrid1.Clear()
            myform.MSHFlexGrid1.Rows = 2
            myform.MSHFlexGrid1.set_Cols(1)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            myform.MSHFlexGrid1.set_ColWidth(0, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            If wy = 0 Then 'Without MSR
                Wx = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= Sale.Invdate"
                Wz = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.msrno = Msr.Msrno And Format(partysharedetail.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail.msrno = Msr.Msrno And partysharedetail.Sdate <= Sale.Invdate"
                ' Md covers parties whose share record matches the invoice's period. [Me] covers
                ' parties with no share rows at all, reached through party.msrno. Only names are
                ' selected here, because only column headers are needed.
                Md = "SELECT party.pname As Party FROM ((((sale INNER JOIN Party ON sale.Pcode = Party.Pcode) INNER JOIN partysharedetail ON sale.pcode = partysharedetail.partycode) INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN adjustvalue ON Sale.Invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And Format(partysharedetail.Sdate,'MMM yy') = (" & Wx & ") GROUP BY party.pname" 'Sale
                [Me] = "SELECT party.pname As Party FROM (((sale INNER JOIN party ON sale.pcode = Party.pcode) INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And (" & Wz & ") = (0) GROUP BY party.pname" 'Sale

                W6 = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= Transferout.Invdate"
                W7 = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.msrno = Msr.Msrno And Format(partysharedetail.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail.msrno = Msr.Msrno And partysharedetail.Sdate <= Transferout.Invdate"
                W4 = "SELECT party.pname As Party FROM ((((Transferout INNER JOIN Party ON Transferout.Pcode = Party.Pcode) INNER JOIN partysharedetail ON Transferout.pcode = partysharedetail.partycode) INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN adjustvalue ON Transferout.Invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And Format(partysharedetail.Sdate,'MMM yy') = (" & W6 & ") GROUP BY party.pname"
                W5 = "SELECT party.pname As Party FROM (((Transferout INNER JOIN party ON Transferout.pcode = Party.pcode) INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And (" & W7 & ") = (0) GROUP BY party.pname"

                ' UNION also removes names that appear in more than one source, and A1 decides
                ' which sources take part.
                If A1 = 1 Then
                    vv = Md & " UNION " & [Me] & ""
                ElseIf A1 = 2 Then
                    vv = W4 & " UNION " & W5 & ""
                ElseIf A1 = 3 Then
                    vv = Md & " UNION " & [Me] & " UNION " & W4 & " UNION " & W5 & ""
                End If
            Else 'With MSR
                ' With the less-by option, names come from moneydetail rows that have a positive
                ' credit amount, instead of from invoice adjustments.
                Md = "SELECT party.pname As Party FROM ((moneydetail INNER JOIN partysharedetail ON moneydetail.pcode = partysharedetail.partycode) INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN Party on Moneydetail.Pcode = Party.Pcode Where moneydetail.cramount > (0) And moneydetail.mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And Format(Partysharedetail.Sdate,'MMM yy') = (" & K & ") GROUP BY party.pname" 'With MSR (MONEY) By Party
                [Me] = "SELECT party.pname As Party FROM (moneydetail INNER JOIN party ON moneydetail.pcode = Party.pcode) INNER JOIN msr ON Party.msrno = msr.msrno Where moneydetail.cramount > (0) And Moneydetail.mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And (" & L & ") = (0) GROUP BY party.pname" 'Without MSR By Party

                vv = Md & " UNION " & [Me] & ""
            End If
            ' Sorting by Party places repeated names next to each other, so comparing against the
            ' previous name (Q1) is enough to skip duplicates.
            PartyRec.Open(vv & " Order By Party", cn1, ADODB.CursorTypeEnum.adOpenStatic)
            XU = PartyRec.RecordCount

            If XU > 0 Then
                Do While Not PartyRec.EOF
                    O1 = PartyRec.Fields("Party").Value
                    If O1 <> Q1 Then
                        bv = myform.MSHFlexGrid1.get_Cols
                        myform.MSHFlexGrid1.set_Cols(bv + 1)
                        ' The header text is the raw party name; detail rows are matched to this
                        ' column by a case-insensitive comparison further down.
                        myform.MSHFlexGrid1.set_TextMatrix(0, bv, O1)
                        myform.MSHFlexGrid1.set_ColWidth(bv, 2000)
                        myform.MSHFlexGrid1.set_ColAlignment(bv, 7)
                        myform.MSHFlexGrid1.set_ColAlignmentFixed(bv, 1)
                    End If
                    Q1 = PartyRec.Fields("Party").Value
                    PartyRec.MoveNext()
                Loop
            End If
            PartyRec.Close()
        End If

        ' TOTAL COLL, VAT AMT and NET COLL must stay the last three columns. The code reaches them
        ' as last column minus 2, minus 1 and the last column itself, so any column added after
        ' them would shift every total.
        bv = myform.MSHFlexGrid1.get_Cols
        myform.MSHFlexGrid1.set_Cols(bv + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, bv, "TOTAL COLL")
        myform.MSHFlexGrid1.set_ColWidth(bv, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(bv, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(bv, 1)

        bv = myform.MSHFlexGrid1.get_Cols
        myform.MSHFlexGrid1.set_Cols(bv + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, bv, "VAT AMT")
        myform.MSHFlexGrid1.set_ColWidth(bv, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(bv, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(bv, 1)

        bv = myform.MSHFlexGrid1.get_Cols
        myform.MSHFlexGrid1.set_Cols(bv + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, bv, "NET COLL")
        myform.MSHFlexGrid1.set_ColWidth(bv, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(bv, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(bv, 1)

        ' B2 (per-MSR sums) and C2 (report-wide sums) hold one slot for each grid column, so a
        ' column index also serves as the array index.
        A2 = myform.MSHFlexGrid1.get_Cols - 1
        ReDim B2(0 To A2)
        ReDim C2(0 To A2)

        ' The four detail queries tag their rows Type4 1 to 4: sale with share rows, sale without,
        ' Transferout with, and Transferout without. Each row carries the MSR, party, invoice,
        ' gross and money date with its month label. It also carries the share percent (text '0'
        ' when there is no share row), the summed prodwisetax, and the summed adjusted amount as
        ' Coll.
        If wy = 0 Then
            Wx = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= Sale.Invdate"
            Wz = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.msrno = Msr.Msrno And Format(partysharedetail.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail.msrno = Msr.Msrno And partysharedetail.Sdate <= Sale.Invdate"
            W6 = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= Transferout.Invdate"
            W7 = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.msrno = Msr.Msrno And Format(partysharedetail.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail.msrno = Msr.Msrno And partysharedetail.Sdate <= Transferout.Invdate"

            W0 = "SELECT '1' As Type4,msr.msrname As MSR,party.pname As Party,Sale.Invno As Sno,Sale.Gross As Gross,[Money].mdate As Invdate,Format([Money].mdate,'MMM yy') As Smonth,partysharedetail.msrper As Per,Sum(Sale.prodwisetax) As Tax,Sum(adjustvalue.amount) As Coll FROM ((((sale INNER JOIN Party ON sale.Pcode = Party.Pcode) INNER JOIN partysharedetail ON sale.pcode = partysharedetail.partycode) INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN adjustvalue ON Sale.Invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And Format(partysharedetail.Sdate,'MMM yy') = (" & Wx & ") GROUP BY msr.msrname,party.pname,[Money].mdate,partysharedetail.msrper,Sale.Invno,Sale.Gross" 'Sale
            W1 = "SELECT '2' As Type4,msr.msrname As MSR,party.pname As Party,Sale.Invno As Sno,Sale.Gross As Gross,[Money].mdate As Invdate,Format([Money].mdate,'MMM yy') As Smonth,'0' As Per,Sum(Sale.prodwisetax) As Tax,Sum(adjustvalue.amount) As Coll FROM (((sale INNER JOIN party ON sale.pcode = Party.pcode) INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN adjustvalue ON sale.invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And (" & Wz & ") = (0) GROUP BY msr.msrname,party.pname,[Money].mdate,Sale.Invno,Sale.Gross" 'Sale
            W2 = "SELECT '3' As Type4,msr.msrname As MSR,party.pname As Party,Transferout.Invno As Sno,Transferout.Gross As Gross,[Money].mdate As Invdate,Format([Money].mdate,'MMM yy') As Smonth,partysharedetail.msrper As Per,Sum(Transferout.prodwisetax) As Tax,Sum(adjustvalue.amount) As Coll FROM ((((Transferout INNER JOIN Party ON Transferout.Pcode = Party.Pcode) INNER JOIN partysharedetail ON Transferout.pcode = partysharedetail.partycode) INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN adjustvalue ON Transferout.Invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And Format(partysharedetail.Sdate,'MMM yy') = (" & W6 & ") GROUP BY msr.msrname,party.pname,[Money].mdate,partysharedetail.msrper,Transferout.Invno,Transferout.Gross"
            W3 = "SELECT '4' As Type4,msr.msrname As MSR,party.pname As Party,Transferout.Invno As Sno,Transferout.Gross As Gross,[Money].mdate As Invdate,Format([Money].mdate,'MMM yy') As Smonth,'0' As Per,Sum(Transferout.prodwisetax) As Tax,Sum(adjustvalue.amount) As Coll FROM (((Transferout INNER JOIN party ON Transferout.pcode = Party.pcode) INNER JOIN msr ON Party.msrno = msr.msrno) INNER JOIN adjustvalue ON Transferout.invno = adjustvalue.tono) INNER JOIN [Money] On adjustvalue.fromno = [Money].mno Where [Money].mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And (" & W7 & ") = (0) GROUP BY msr.msrname,party.pname,[Money].mdate,Transferout.Invno,Transferout.Gross"

            If A1 = 1 Then
                W8 = W0 & " UNION " & W1 & ""
            ElseIf A1 = 2 Then
                W8 = W2 & " UNION " & W3 & ""
            ElseIf A1 = 3 Then
                W8 = W0 & " UNION " & W1 & " UNION " & W2 & " UNION " & W3 & ""
            End If
        Else
            ' Money-based rows carry Gross and Tax as '0', so their VAT comes only from the
            ' less-by percentage.
            W0 = "SELECT '1' As Type4,msr.msrname As MSR,party.pname As Party,moneydetail.mno As Invno,'0' As Gross,moneydetail.mdate As Invdate,Format(moneydetail.mdate,'MMM yy') As Smonth,partysharedetail.msrper As Per,'0' As Tax, Sum(moneydetail.cramount) AS Coll FROM ((moneydetail INNER JOIN partysharedetail ON moneydetail.pcode = partysharedetail.partycode) INNER JOIN msr ON partysharedetail.msrno = msr.msrno) INNER JOIN Party on Moneydetail.Pcode = Party.Pcode Where moneydetail.cramount > (0) And moneydetail.mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And Format(Partysharedetail.Sdate,'MMM yy') = (" & K & ") GROUP BY msr.msrname,party.pname,moneydetail.mno,moneydetail.mdate,partysharedetail.msrper" 'Money
            W1 = "SELECT '2' As Type4,msr.msrname As MSR,party.pname As Party,moneydetail.mno As Invno,'0' As Gross,moneydetail.mdate As Invdate,Format(moneydetail.mdate,'MMM yy') As Smonth,'0' As Per,'0' As Tax, Sum(moneydetail.cramount) AS Coll FROM (moneydetail INNER JOIN party ON moneydetail.pcode = Party.pcode) INNER JOIN msr ON Party.msrno = msr.msrno Where moneydetail.cramount > (0) And moneydetail.mdate Between #" & e & "# And #" & G & "# And Msr.msrname In (" & T1 & ") And (" & L & ") = (0) GROUP BY msr.msrname,party.pname,moneydetail.mno,moneydetail.mdate" 'Money
            W8 = W0 & " UNION " & W1 & ""
        End If

        ' MSR must be the first sort key, because a change of MSR starts a new block. The second
        ' key is Party or invdate, to match the row key, so that records sharing a party (or a
        ' month, which derives from the date) arrive together and add into one grid row.
        If vz > 0 Then
            PartyRec.Open(W8 & " Order By Msr,Party,invdate", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        Else
            PartyRec.Open(W8 & " Order By Msr,invdate,Party", cn1, ADODB.CursorTypeEnum.adOpenStatic)
        End If

        XU = PartyRec.RecordCount
        CheckPartyRow = XU + 2
        CheckPartyColumn = 1

        If XU > 0 Then
            Do While Not PartyRec.EOF
                VR = PartyRec.Fields("Msr").Value
                ' On a change of MSR, the previous block's TOTAL row is written first, then a
                ' spacer row, the yellow MSR heading and the optional ASM and HQR rows. The
                ' per-MSR counters are then reset.
                If VR <> Px1 Then
                    ' Py1 counts the detail rows under the current MSR. A block with a single row
                    ' gets no TOTAL row, and on the first record Py1 is still empty, so no TOTAL
                    ' is written.
                    If Py1 > 1 Then
                        Pz1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Pz1 + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Pz1, 0, "TOTAL")
                        For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                            ' B2 is copied into every column, including NET COLL, and the next two
                            ' lines overwrite NET COLL with TOTAL COLL minus VAT AMT.
                            myform.MSHFlexGrid1.set_TextMatrix(Pz1, Ca1, Format$(Val(B2(Ca1)), "########0.00"))
                        Next Ca1
                        Pj1 = myform.MSHFlexGrid1.get_Cols - 1
                        myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 2)) - Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 1)))
                        myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1)), "########0.00"))
                        ' Math.Round on a Double rounds halves to the even neighbour, so 2.5
                        ' becomes 2 and 3.5 becomes 4.
                        If xz = 1 Then
                            For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                                myform.MSHFlexGrid1.set_TextMatrix(Pz1, Ca1, Math.Round(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Ca1))))
                            Next Ca1
                        End If
                    End If

                    ' The spacer row appears only between MSR blocks, never before the first one.
                    If Py1 > 0 Then
                        Pz1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Pz1 + 1
                    End If

                    Pz1 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Pz1 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, 0, VR)
                    ' CellBackColor colours only the cell at the current Row and Col, so both are
                    ' set first.
                    myform.MSHFlexGrid1.Row = Pz1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                    If Val(yz) > 0 Then
                        L1 = ""
                        ' The MSR name is quoted with its single quotes doubled. If no row is
                        ' found, or the name is null, L1 stays empty and the row reads "ASM: ".
                        PartyRec1.Open("Select asm.asmname As ASM From msr INNER JOIN asm on msr.asmno = asm.asmno Where msr.msrname = '" & Replace(VR & "", "'", "''") & "'", cn1, ADODB.CursorTypeEnum.adOpenDynamic)
                        If Not PartyRec1.EOF = True Then
                            If Not IsDBNull(PartyRec1.Fields("ASM").Value) = True Then
                                L1 = PartyRec1.Fields("ASM").Value
                            Else
                                L1 = ""
                            End If
                        End If
                        PartyRec1.Close()

                        Pz1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Pz1 + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Pz1, 0, "ASM: " & L1)
                        myform.MSHFlexGrid1.Row = Pz1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If

                    If zx = 1 Then
                        Z7 = ""
                        ' Only the first result row is read. With ascending sdate order, that row
                        ' is the earliest sdate group, and Last picks a district from within that
                        ' group.
                        PartyRec1.Open("SELECT Last(district.districtname) As HQR FROM (msr INNER JOIN partysharedetail ON msr.msrno = partysharedetail.msrno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON partysharedetail.partycode = party.pcode Where msr.msrname = '" & Replace(VR & "", "'", "''") & "' Group By partysharedetail.sdate Order By partysharedetail.sdate", cn1, ADODB.CursorTypeEnum.adOpenDynamic)
                        If Not PartyRec1.EOF = True Then
                            If Not IsDBNull(PartyRec1.Fields("HQR").Value) = True Then
                                Z7 = PartyRec1.Fields("HQR").Value
                            Else
                                Z7 = ""
                            End If
                        End If
                        PartyRec1.Close()

                        ' When the share-detail lookup yields nothing, the district is taken
                        ' through party.msrno instead.
                        If LTrim(RTrim(Z7)) = "" Then
                            PartyRec1.Open("SELECT Last(district.districtname) As HQR FROM msr INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON msr.msrno = party.msrno Where msr.msrname = '" & Replace(VR & "", "'", "''") & "'", cn1, ADODB.CursorTypeEnum.adOpenDynamic)
                            If Not PartyRec1.EOF = True Then
                                If Not IsDBNull(PartyRec1.Fields("HQR").Value) = True Then
                                    Z7 = PartyRec1.Fields("HQR").Value
                                Else
                                    Z7 = ""
                                End If
                            End If
                            PartyRec1.Close()
                        End If

                        Pz1 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = Pz1 + 1
                        myform.MSHFlexGrid1.set_TextMatrix(Pz1, 0, "HQR: " & Z7)
                        myform.MSHFlexGrid1.Row = Pz1
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    End If
                    ' Clearing Z5 and Y4 makes the first record of the new MSR always open a fresh
                    ' detail row, even if it has the same party or month as the previous MSR's
                    ' last record. Z6 counts the MSR blocks, which decides the grand total.
                    Py1 = 0
                    Z6 = Z6 + 1
                    Z5 = ""
                    Y4 = ""

                    For Ca1 = LBound(B2) To UBound(B2)
                        B2(Ca1) = 0
                    Next
                End If

                Px1 = PartyRec.Fields("Msr").Value

                ' The row key is the party name in the party-in-row layout and the month label
                ' otherwise.
                If vz > 0 Then
                    Z5 = PartyRec.Fields("Party").Value
                Else
                    Z5 = PartyRec.Fields("Smonth").Value
                End If

                ' A new key opens a new detail row. Before that, when rounding is on, the previous
                ' detail row (Pw1) is rounded, because it will receive no more amounts.
                If Z5 <> Y4 Then
                    If xz = 1 And Val(Pw1) > 0 Then
                        For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                            myform.MSHFlexGrid1.set_TextMatrix(Pw1, Ca1, Math.Round(Val(myform.MSHFlexGrid1.get_TextMatrix(Pw1, Ca1))))
                        Next Ca1
                    End If
                    Pz1 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Pz1 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, 0, UCase(Z5))
                    Py1 = Py1 + 1
                    Pw1 = Pz1
                End If

                If vz > 0 Then
                    Y4 = PartyRec.Fields("Party").Value
                Else
                    Y4 = PartyRec.Fields("Smonth").Value
                End If

                ' Null Coll, Tax or Gross values count as 0, so the following arithmetic never
                ' sees DBNull.
                If IsDBNull(PartyRec.Fields("Coll").Value) = False Then
                    Dj1 = PartyRec.Fields("Coll").Value
                Else
                    Dj1 = 0
                End If

                If IsDBNull(PartyRec.Fields("Tax").Value) = False Then
                    Dk1 = PartyRec.Fields("Tax").Value
                Else
                    Dk1 = 0
                End If

                If IsDBNull(PartyRec.Fields("Gross").Value) = False Then
                    Dl1 = PartyRec.Fields("Gross").Value
                Else
                    Dl1 = 0
                End If


                ' VAT is scaled to the share of the invoice that was collected. For example, Gross
                ' 1000, Tax 100 and Coll 500 give 100 / 1000 * 500 = 50. If any of the three is
                ' zero, the VAT is 0.
                If Val(Dl1) > 0 And Val(Dj1) > 0 And Val(Dk1) > 0 Then
                    Dk1 = Val(Dk1) / Val(Dl1) * Val(Dj1)
                Else
                    Dk1 = 0
                End If


                If IsDBNull(PartyRec.Fields("Per").Value) = False Then
                    Dm1 = PartyRec.Fields("Per").Value
                Else
                    Dm1 = 0
                End If

                ' A share percent of 0 keeps the full amounts. Otherwise both amounts are scaled;
                ' for example, Per 40 with Coll 500 and VAT 50 gives 200 and 20. The text '0' from
                ' the no-share queries gives Val 0.
                If Val(Dm1) = 0 Then
                    Dn1 = Val(Dj1)
                    Do1 = Val(Dk1)
                Else
                    Dn1 = Val(Dj1) * Val(Dm1) / 100
                    Do1 = Val(Dk1) * Val(Dm1) / 100
                End If

                ' The less-by option replaces the VAT with N1 percent of the share collection; for
                ' example, N1 = 5 and Dn1 = 200 give 10. When either is zero, the VAT is 0.
                If Val(wy) > 0 Then
                    If Val(N1) > 0 And Val(Dn1) > 0 Then
                        Do1 = Val(Dn1) * Val(N1) / 100
                    Else
                        Do1 = 0
                    End If
                End If

                Dq1 = 0

                ' The column key is the opposite of the row key: the month label when parties are
                ' in rows, and the party name when months are in rows.
                If vz > 0 Then
                    If Not IsDBNull(PartyRec.Fields("Smonth").Value) = True Then
                        Y5 = PartyRec.Fields("Smonth").Value
                    Else
                        Y5 = ""
                    End If
                Else
                    If Not IsDBNull(PartyRec.Fields("Party").Value) = True Then
                        Y5 = PartyRec.Fields("Party").Value
                    Else
                        Y5 = ""
                    End If
                End If

                ' Only data columns are searched; the last three total columns are excluded by
                ' stopping at Cols - 4. A record whose key matches no header leaves Dq1 at 0 and
                ' adds nothing, not even to the totals.
                For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 4
                    Y3 = myform.MSHFlexGrid1.get_TextMatrix(0, Ca1)
                    If UCase(Y5) = UCase(Y3) Then
                        Dq1 = Ca1
                        Exit For
                    End If
                Next

                If Dq1 > 0 Then
                    ' Running sums are kept as formatted text in the grid: each amount is added to
                    ' the Val of the cell and written back with two decimals. B2 and C2 collect
                    ' the same amounts as plain numbers for the TOTAL and GRAND TOTAL rows.
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Dq1, Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Dq1)) + Val(Dn1)) 'COLL
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Dq1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Dq1)), "########0.00"))
                    B2(Dq1) = Val(B2(Dq1)) + Val(Dn1)
                    C2(Dq1) = Val(C2(Dq1)) + Val(Dn1)

                    Pj1 = myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1 - 2, Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 2)) + Val(Dn1))
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1 - 2, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 2)), "########0.00"))
                    B2(Pj1 - 2) = Val(B2(Pj1 - 2)) + Val(Dn1)
                    C2(Pj1 - 2) = Val(C2(Pj1 - 2)) + Val(Dn1)

                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1 - 1, Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 1)) + Val(Do1))
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1 - 1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 1)), "########0.00"))
                    B2(Pj1 - 1) = Val(B2(Pj1 - 1)) + Val(Do1)
                    C2(Pj1 - 1) = Val(C2(Pj1 - 1)) + Val(Do1)

                    ' NET COLL is recomputed after every record as TOTAL COLL minus VAT AMT in the
                    ' same row.
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 2)) - Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 1)))
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1)), "########0.00"))
                End If

                PartyRec.MoveNext()
            Loop

            ' The last detail row is rounded here, because no later change of key exists to
            ' trigger the rounding inside the loop.
            If xz = 1 And Val(Pw1) > 0 Then
                For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.set_TextMatrix(Pw1, Ca1, Math.Round(Val(myform.MSHFlexGrid1.get_TextMatrix(Pw1, Ca1))))
                Next Ca1
            End If

            ' This writes the final MSR's TOTAL row, using the same rule that a block needs more
            ' than one detail row. When only one MSR block exists, a spacer row is added before
            ' it. B2 fills the columns up to VAT AMT, and NET COLL is then derived.
            If Py1 > 1 Then
                If Z6 = 1 Then
                    Pz1 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = Pz1 + 1
                End If
                Pz1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Pz1 + 1
                myform.MSHFlexGrid1.set_TextMatrix(Pz1, 0, "TOTAL")
                For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 2
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Ca1, Format$(Val(B2(Ca1)), "########0.00"))
                Next Ca1
                Pj1 = myform.MSHFlexGrid1.get_Cols - 1
                myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 2)) - Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 1)))
                myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1)), "########0.00"))
                If xz = 1 Then
                    For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                        myform.MSHFlexGrid1.set_TextMatrix(Pz1, Ca1, Math.Round(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Ca1))))
                    Next Ca1
                End If
            End If

            ' The GRAND TOTAL, built from C2 after a blank row, appears only when the report holds
            ' more than one MSR block.
            If Z6 > 1 Then
                Pz1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Pz1 + 1
                Pz1 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = Pz1 + 1
                myform.MSHFlexGrid1.set_TextMatrix(Pz1, 0, "GRAND TOTAL")
                For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 2
                    myform.MSHFlexGrid1.set_TextMatrix(Pz1, Ca1, Format(Val(C2(Ca1)), "########0.00"))
                Next Ca1
                Pj1 = myform.MSHFlexGrid1.get_Cols - 1
                myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 2)) - Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1 - 1)))
                myform.MSHFlexGrid1.set_TextMatrix(Pz1, Pj1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Pj1)), "########0.00"))
                If xz = 1 Then
                    For Ca1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                        myform.MSHFlexGrid1.set_TextMatrix(Pz1, Ca1, Math.Round(Val(myform.MSHFlexGrid1.get_TextMatrix(Pz1, Ca1))))
                    Next Ca1
                End If
            End If

        End If

        ' Both the recordset and the connection are closed before the form is shown; the grid
        ' keeps every value that the report needs.
        PartyRec.Close()
        cn1.Close()

        SK_FrmCusparty.Close()

        ' One empty row is added at the bottom of the grid.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        ' With one fixed row, the header stays in view while scrolling, and the selection starts
        ' at the first data cell.
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        myform.Label3.Text = "Party Wise MSR Colletion From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        cform.Text = "Party Wise MSR Colletion"
        myform.Show()
        ' The user log receives the window title and at most the first 200 characters of the
        ' report caption.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cform = Nothing
    End Sub


End Class

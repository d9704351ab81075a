' Builds a statement of gifts per MSR, month by month, on a form passed in by the caller, using
' one ADODB connection opened at the start. The report period comes from the passed dates, from
' the company year, or from a date dialog. A selection dialog then picks the MSRs and four print
' options. For each MSR it writes a yellow name row, optional ASM and HQR rows, an opening
' balance, and one row per month with that month's gift sum and a running balance, followed by a
' TOTAL row. With two or more MSRs it adds a GRAND TOTAL. Finally it shows the form, closes the
' progress window and writes the run to the user log.
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' form11 is late-bound and must expose MSHFlexGrid1, Label3, Text and Show. A letterformat
    ''' other than 0 suppresses the progress window in the HQR step. cdt1, cdt2 and h_cdt1 are not
    ''' declared here, so the period chosen below is held outside this method.
    ''' </summary>
    Public Sub Sk_MSRGiftDetails_100210_g23072019(ByVal form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, _
        ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a statement that raises an error is skipped and the next one
        ' runs, so a failing query or grid call does not stop the report.
        On Error Resume Next
        Dim cn10 As New ADODB.Connection
        cn10.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2

        Dim prevdate, cfrom, cSelect, t1, CrptName, Rj As String
        Dim n As Object
        Dim rs As ADODB.Recordset
        ' When the universal report date is off, the company record supplies the financial year as
        ' the default for an unset period.
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            prevdate = "SELECT yearfrom, yearto,prefix " _
                & "From company"
            rs.Open(prevdate, cn10, ADODB.CursorTypeEnum.adOpenStatic)
            ' Comparing a Date with "12:00:00 AM" converts the text to the default Date value, so
            ' this test catches a period the caller left unset; the first company row then fills
            ' both ends.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                h_cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 closes the connection and ends the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn10.Close() : Exit Sub
        Else
            ' With the universal date on, the dialog appears only when a date is still unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn10.Close() : Exit Sub
            End If
        End If
        Dim com As String
        com = Format(cdt1, "MM/dd/yyyy")
        Dim ccom As String
        ccom = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then Exit Sub
        If Not IsDate(cdt2) Then Exit Sub
        Dim frc As Object


        frc = form11

        Dim i As Object
        com = Format(cdt1, "MM/dd/yyyy")
        ccom = Format(cdt2, "MM/dd/yyyy")

        Dim crec As ADODB.Recordset
        Dim ddcno, dcno1, drno1 As String
        Dim msrname, partyhqr As String
        Dim msrgift As Double
        Dim tot, tot1 As Double
        Dim nmonth As Integer
        Dim msrasm As String
        Dim montho As String
        Dim comm, msrgift1 As Double
        Dim rs1 As ADODB.Recordset
        Dim t2, t3, t4 As String
        Dim Ltxt, ctxt As String

        Dim r1, m1 As Integer
        Dim cHideHQR, cshowamt, cshowasm, cshowhqr As Integer
        crec = New ADODB.Recordset
        rs1 = New ADODB.Recordset
        ' Configures the picker with the MSR list (name, number and party code columns), and Rj
        ' names the four option rows that are read back from MSHFlexGrid2 after it closes.
        cSelect = "Select msrname,msrno,pcode From msr Order By msrname"
        CrptName = "M.S.R NAME,NO,PCODE"
        t1 = "3500,1,1"
        cfrom = "1,1,1"
        Rj = "MONTHLY BREAK-UP GIFT AMT,ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME"


        ddcno = "SELECT"
        dcno1 = "3500"
        drno1 = "1"


        ' Sk_LoadCusparty shows SK_FrmCusparty, and the code below reads that form's grids
        ' directly, so the user's choices must still be there when the call returns.
        Sk_LoadCusparty(cSelect, 0, CrptName, t1, cfrom, 1, cn10, 0, "", "", Rj, 1, ddcno, dcno1, drno1, 1, cn10, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A ticked reject box, or a list holding only its header row, ends the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn10.Close()
            Exit Sub
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn10.Close() : Exit Sub
            ' m1 becomes 5 when any row is ticked in column 1. If none is ticked, every listed MSR
            ' is reported; otherwise only the ticked ones.
            m1 = 0
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    m1 = 5
                    Exit For
                End If
            Next i
            ' Builds parallel comma lists: t2 holds names, t3 numbers through Val, and t4 party
            ' codes. The MSR loop pairs t2 and t3 by index, so names "A,B" with numbers "7,9" give
            ' A with 7 and B with 9.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If m1 = 0 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If t2 = "" Then
                        t2 = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                    Else
                        t2 = t2 & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 2)
                    End If
                    If t3 = "" Then
                        t3 = Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    Else
                        t3 = t3 & "," & Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3))
                    End If
                    If t4 = "" Then
                        t4 = Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4))
                    Else
                        t4 = t4 & "," & Val(SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 4))
                    End If
                End If
            Next i
            ' Option rows follow the order in Rj. Row 1 selects the monthly break-up source, row 2
            ' rounds every shown amount with Math.Round, row 3 adds the ASM row and row 4 adds the
            ' HQR row.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                cshowamt = 1
            Else
                cshowamt = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                cshowasm = 1
            Else
                cshowasm = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(3, 1) = 1 Then
                cshowhqr = 1
            Else
                cshowhqr = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(4, 1) = 1 Then
                cHideHQR = 1
            Else
                cHideHQR = 0
            End If
            ' Row 0 is the header and Rows = 2 leaves row 1 blank, so the first MSR block starts
            ' at row 2.
            SK_FrmCusparty.Close()
            frc.MSHFlexGrid1.Clear()
            frc.MSHFlexGrid1.Rows = 2
            frc.MSHFlexGrid1.set_Cols(3)
            frc.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            frc.MSHFlexGrid1.set_ColWidth(0, 3000)
            frc.MSHFlexGrid1.set_ColAlignment(0, 1)
            frc.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            frc.MSHFlexGrid1.set_TextMatrix(0, 1, "AMOUNT")
            frc.MSHFlexGrid1.set_ColWidth(1, 1500)
            frc.MSHFlexGrid1.set_ColAlignment(1, 7)
            frc.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            frc.MSHFlexGrid1.set_TextMatrix(0, 2, "OP BALANCE")
            frc.MSHFlexGrid1.set_ColWidth(2, 1500)
            frc.MSHFlexGrid1.set_ColAlignment(2, 7)
            frc.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)


            Dim j As Integer

            Dim rrec() As String
            Dim rrec1() As String
            Dim iGroup, m2 As String
            Dim ndate As Date
            Dim ssplit, esplit As String
            Dim tcnt, cntr As Integer

            ' ndate is the first day of cdt1's month, and gifts before it form the opening
            ' balance. A period starting 15/04/2019 counts gifts dated before 01/04/2019.
            ssplit = Format(cdt1, "MM")
            esplit = Format(cdt1, "yyyy")

            ndate = DateSerial(Val(esplit), Val(ssplit), 1)
            ndate = Format(ndate, "MM/dd/yyyy")
            rrec = Split(t2, ",")
            rrec1 = Split(t3, ",")
            ' One block is written per selected MSR. rrec1(i) is the MSR number used by the gift
            ' queries, while the ASM and HQR lookups match on the name.
            For i = LBound(rrec) To UBound(rrec)

                iGroup = rrec1(i)
                ' The per-MSR sums are reset here, but tcnt is not, so it counts month rows across
                ' all MSRs so far.
                tot = 0
                msrgift = 0
                tot1 = 0
                msrname = rrec(i)
                j = frc.MSHFlexGrid1.Rows
                frc.MSHFlexGrid1.Rows = j + 1
                frc.MSHFlexGrid1.set_TextMatrix(j, 0, rrec(i))
                frc.MSHFlexGrid1.Row = j
                frc.MSHFlexGrid1.Col = 0
                frc.MSHFlexGrid1.CellBackColor = Color.Yellow


                '******asm ******start
                If Val(cshowhqr) > 0 Then
                    msrasm = ""
                    ' Single quotes in the name are doubled for the SQL literal. The first
                    ' matching row gives the ASM name, which is left blank when it is null.
                    rs1.Open("Select asm.asmname As ASM From msr INNER JOIN asm on msr.asmno = asm.asmno Where msr.msrname = '" & Replace(msrname, "'", "''") & "'", cn10, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(rs1.Fields("ASM").Value) Then
                        msrasm = rs1.Fields("ASM").Value
                    Else
                        msrasm = ""
                    End If
                    rs1.Close()
                    j = frc.MSHFlexGrid1.Rows
                    frc.MSHFlexGrid1.Rows = j + 1
                    frc.MSHFlexGrid1.set_TextMatrix(j, 0, "ASM : " & msrasm)
                    frc.MSHFlexGrid1.Row = j
                    frc.MSHFlexGrid1.Col = 0
                    frc.MSHFlexGrid1.CellBackColor = Color.Yellow
                End If
                '******asm *****  end

                '******HQR ******start
                If cHideHQR = 1 Then
                    partyhqr = ""
                    ' Groups share details by sdate in ascending order and reads only the first
                    ' group, so the HQR comes from the group with the earliest share date.
                    rs1.Open("SELECT Last(district.districtname) As HQR FROM (msr INNER JOIN partysharedetail ON msr.msrno = partysharedetail.msrno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON partysharedetail.partycode = party.pcode Where msr.msrname = '" & Replace(msrname, "'", "''") & "' Group By partysharedetail.sdate Order By partysharedetail.sdate", cn10, ADODB.CursorTypeEnum.adOpenDynamic)
                    If rs1.EOF = False Then
                        ' Only when letterformat is 0: at record position 1 the progress window is
                        ' created; otherwise pmsProcessStatus is polled, and a true result closes
                        ' the connection and abandons the report.
                        If letterformat = 0 Then
                            m2 = rs1.AbsolutePosition
                            cntr = m2
                            Ltxt = "MSR Wise Monthly Gift Details" & " from  " & cdt1 & " To " & cdt2
                            If Val(cntr) = 1 Then
                                n = pmsSetProcess("Please Wait !!! Preparing Report.....", Ltxt)
                            Else
                                If pmsProcessStatus(n, "") Then
                                    cn10.Close()
                                    Exit Sub
                                End If
                            End If
                            ctxt = "Gathering Information....."

                        End If
                        If Not IsDBNull(rs1.Fields("HQR").Value) Then
                            partyhqr = rs1.Fields("HQR").Value
                        Else
                            partyhqr = ""
                        End If
                    End If
                    rs1.Close()
                    ' When the share details give no HQR, it falls back to the district of parties
                    ' linked to the MSR through party.msrno.
                    If LTrim(RTrim(partyhqr)) = "" Then
                        If rs1.State = 1 Then
                            rs1.Close()
                        End If
                        rs1.Open("SELECT Last(district.districtname) As HQR FROM msr INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON msr.msrno = party.msrno Where msr.msrname = '" & Replace(msrname, "'", "''") & "'", cn10, ADODB.CursorTypeEnum.adOpenStatic)
                        If rs1.EOF = False Then
                            If Not IsDBNull(rs1.Fields("HQR").Value) Then
                                partyhqr = rs1.Fields("HQR").Value
                            Else
                                partyhqr = ""
                            End If
                        End If
                        rs1.Close()
                    End If
                    j = frc.MSHFlexGrid1.Rows
                    frc.MSHFlexGrid1.Rows = j + 1
                    frc.MSHFlexGrid1.set_TextMatrix(j, 0, "HQR : " & partyhqr)
                    frc.MSHFlexGrid1.Row = j
                    frc.MSHFlexGrid1.Col = 0
                    frc.MSHFlexGrid1.CellBackColor = Color.Yellow    '***HQR *****end
                End If 'HQR
                ' For either source, the opening balance goes into column 2 of row j, which is the
                ' last header row written for this MSR (the name, ASM or HQR row).
                If cshowamt > 0 Then


                    If crec.State = 1 Then
                        crec.Close()
                    End If
                    ' Opening balance: the sum of all detail amounts whose Giftmonth falls before
                    ' ndate.
                    crec.Open("Select Sum(msrgiftdetail.Amount) As Amt From Msrgift INNER JOIN Msrgiftdetail On Msrgift.Giftno = Msrgiftdetail.Giftno Where msrgift.msrno = (" & Val(iGroup) & ") And msrgiftdetail.Giftmonth < #" & ndate & "#", cn10, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(crec.Fields("Amt").Value) Then
                        msrgift = Format(crec.Fields("Amt").Value, "########0.00")
                    Else
                        msrgift = 0.0
                    End If
                    frc.MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(msrgift), "########0.00"))

                    nmonth = 12
                    ' A month is listed up to and including the month of cdt2. Example: 15/04/2019
                    ' to 31/03/2020 gives 12 rows, and so does an end of 10/03/2020.
                    com = cdt1
                    ' com keeps cdt1's day, and DateAdd clamps at month end, so 31/01/2020 steps
                    ' to 29/02/2020 and then 29/03/2020, still giving one row per month.
                    Do While DateSerial(Year(CDate(com)), Month(CDate(com)), 1) <= cdt2
                        Dim msrg As Date
                        msrg = com
                        montho = msrg.ToString("MMM yy")

                        If crec.State = 1 Then
                            crec.Close()
                        End If
                        ' A month is matched by comparing the database's Format(...,'MMM YY') text
                        ' with the .NET "MMM yy" text, for example "Apr 19", so both must spell
                        ' month names the same way.
                        crec.Open("Select Sum(msrgiftdetail.Amount) As Amt From Msrgift INNER JOIN Msrgiftdetail On Msrgift.Giftno = Msrgiftdetail.Giftno Where msrgift.msrno = (" & Val(iGroup) & ")" & " And Format(msrgiftdetail.Giftmonth,'MMM YY') = '" & montho & "'", cn10, ADODB.CursorTypeEnum.adOpenStatic)

                        If Not IsDBNull(crec.Fields("Amt").Value) Then
                            tot = Format(crec.Fields("Amt").Value, "########0.00")
                        Else
                            tot = 0.0
                        End If
                        ' msrgift becomes the running balance: an opening 500 with months of 200,
                        ' 0 and 300 shows 700, 700 and 1000 under OP BALANCE.
                        msrgift = Val(msrgift) + Val(tot)
                        j = frc.MSHFlexGrid1.Rows
                        frc.MSHFlexGrid1.Rows = j + 1
                        frc.MSHFlexGrid1.set_TextMatrix(j, 0, UCase(montho))

                        If Val(cshowasm) = 1 Then
                            frc.MSHFlexGrid1.set_TextMatrix(j, 1, Math.Round(Val(tot)))
                        Else
                            frc.MSHFlexGrid1.set_TextMatrix(j, 1, Format(Val(tot), "########0.00"))
                        End If
                        ' tot1 sums only the months inside the period, without the opening
                        ' balance.
                        tot1 = Val(tot1) + Val(tot)
                        If Val(cshowasm) = 1 Then
                            frc.MSHFlexGrid1.set_TextMatrix(j, 2, Math.Round(Val(msrgift)))
                        Else
                            frc.MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(msrgift), "########0.00"))
                        End If

                        com = DateAdd("m", 1, CDate(com))
                        tcnt = tcnt + 1
                    Loop

                Else
                    ' Without the break-up option, the same opening-balance and monthly scheme
                    ' runs on msrgift amounts by giftdate instead of detail rows by gift month.
                    If crec.State = 1 Then
                        crec.Close()
                    End If
                    crec.Open("Select Sum(msrgift.amount) As Amt From msrgift Where msrgift.msrno = (" & Val(iGroup) & ") And msrgift.giftdate < #" & ndate & "#", cn10, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(crec.Fields("Amt").Value) Then
                        msrgift = Format(crec.Fields("Amt").Value, "########0.00")
                    Else
                        msrgift = 0.0
                    End If
                    frc.MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(msrgift), "########0.00"))
                    nmonth = 12
                    Dim mdt As Date = cdt1
                    ' Only month starts are compared, so a cdt2 of 01/03/2020 still includes MAR
                    ' 20.
                    Do While DateSerial(Year(mdt), Month(mdt), 1) <= cdt2
                        montho = mdt.ToString("MMM yy")
                        If crec.State = 1 Then
                            crec.Close()
                        End If
                        crec.Open("Select Sum(msrgift.amount) As Amt From msrgift Where msrgift.msrno = (" & Val(iGroup) & ")" & " And Format(msrgift.giftdate,'MMM YY') = '" & montho & "'", cn10, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(crec.Fields("Amt").Value) Then
                            tot = Format(crec.Fields("Amt").Value, "########0.00")
                        Else
                            tot = 0.0
                        End If
                        msrgift = Val(msrgift) + Val(tot)
                        j = frc.MSHFlexGrid1.Rows
                        frc.MSHFlexGrid1.Rows = j + 1
                        frc.MSHFlexGrid1.set_TextMatrix(j, 0, UCase(montho))
                        If Val(cshowasm) = 1 Then
                            frc.MSHFlexGrid1.set_TextMatrix(j, 1, Math.Round(Val(tot)))
                        Else
                            frc.MSHFlexGrid1.set_TextMatrix(j, 1, Format(Val(tot), "########0.00"))
                        End If
                        tot1 = Val(tot1) + Val(tot)

                        If Val(cshowasm) = 1 Then
                            frc.MSHFlexGrid1.set_TextMatrix(j, 2, Math.Round(Val(msrgift)))
                        Else
                            frc.MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(msrgift), "########0.00"))
                        End If

                        mdt = DateAdd("m", 1, mdt)

                        tcnt = tcnt + 1
                    Loop
                End If ' for showamt
                ' In the TOTAL row, column 1 is the period sum and column 2 the closing balance;
                ' the example above gives 500 and 1000.
                If tcnt > 1 Then
                    j = frc.MSHFlexGrid1.Rows
                    frc.MSHFlexGrid1.Rows = j + 1
                    frc.MSHFlexGrid1.set_TextMatrix(j, 0, "TOTAL")
                    If Val(cshowasm) = 1 Then
                        frc.MSHFlexGrid1.set_TextMatrix(j, 1, Math.Round(Val(tot1)))
                    Else
                        frc.MSHFlexGrid1.set_TextMatrix(j, 1, Format(Val(tot1), "########0.00"))
                    End If
                    If Val(cshowasm) = 1 Then
                        frc.MSHFlexGrid1.set_TextMatrix(j, 2, Math.Round(Val(msrgift)))
                    Else
                        frc.MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(msrgift), "########0.00"))
                    End If


                End If
                ' comm sums the period totals and msrgift1 sums the closing balances across MSRs
                ' for the grand total. The added row leaves a blank line between blocks.
                comm = Val(comm) + Val(tot1)
                msrgift1 = Val(msrgift1) + Val(msrgift)
                r1 = r1 + 1
                j = frc.MSHFlexGrid1.Rows
                frc.MSHFlexGrid1.Rows = j + 1
            Next
            ' The grand total appears only for two or more MSRs, placed after one more blank row.
            If r1 > 1 Then


                j = frc.MSHFlexGrid1.Rows
                frc.MSHFlexGrid1.Rows = j + 1
                j = frc.MSHFlexGrid1.Rows
                frc.MSHFlexGrid1.Rows = j + 1
                frc.MSHFlexGrid1.set_TextMatrix(j, 0, "GRAND TOTAL")
                If Val(cshowasm) = 1 Then
                    frc.MSHFlexGrid1.set_TextMatrix(j, 1, Math.Round(Val(comm)))
                Else
                    frc.MSHFlexGrid1.set_TextMatrix(j, 1, Format(Val(comm), "########0.00"))
                End If
                If Val(cshowasm) = 1 Then
                    frc.MSHFlexGrid1.set_TextMatrix(j, 2, Math.Round(Val(msrgift1)))
                Else
                    frc.MSHFlexGrid1.set_TextMatrix(j, 2, Format(Val(msrgift1), "########0.00"))
                End If


            End If
            crec.Close()
            cn10.Close()


            ' One trailing blank row is added, and FixedRows = 1 keeps only the header row fixed.
            frc.MSHFlexGrid1.Rows = frc.MSHFlexGrid1.Rows + 1


            frc.MSHFlexGrid1.FixedRows = 1
            frc.MSHFlexGrid1.Row = 1
            frc.MSHFlexGrid1.Col = 0
            frc.Label3.Text = "MSR Wise Monthly Gift Details" & " From " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            frc.Text = "MSR Wise Monthly Gift Details"
            frc.Show()
            Call pmsCloseProcess(n)
            ' The log entry receives at most the first 200 characters of the report caption.
            WriteUserlog(frc.Text, Mid(frc.Label3.Text, 1, 200), constring, LoginOperator)
            frc = Nothing

        End If
    End Sub

End Class

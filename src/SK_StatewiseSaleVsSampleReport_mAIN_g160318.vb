' Builds the state-wise sale versus sample report for a month range. It settles the date range,
' lists each month in it, and lets the user pick from the states that had sales or samples in
' those months. It then records the run on the display stack and passes the chosen states and
' months to SK_StatewiseSaleVsSampleReport_g160318. cdt1 and cdt2 are not declared here, so the
' range lives in state shared with Sk_CallDateDialog. Sk_FrmCusparty is read only after
' Sk_LoadCusparty returns.
Partial Public Class PmsMGTReportNet4

    Public Sub SK_StatewiseSaleVsSampleReport_mAIN_g160318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped and execution carries on with the next one.
        On Error Resume Next
        Dim Sk1, Sk2, rstdate1, rstdate2, rstcount, counter, n, TempStmt, stmt1, stmt2, ColumnCount
        Dim ColumnHead, Colhead, PartUsed, Party, FinalStmt As Object
        Dim Selectionstmt, notinstmt, OtherHeadWanted, PeriodWanted As Object
        Dim strstmt, StrStmt2, NoParts, PartCount
        Dim fromdate, todate
        Dim strheading As String

        Dim cn As New ADODB.Connection
        Dim Yearfrom, Yearto As Date
        Dim vOperator
        ADOStrcnn = constring

        cn.Open(constring)
        cdt1 = cddt1
        cdt2 = cddt2
        Dim rstdate As ADODB.Recordset


        ' If the report date is not shared, unusable dates fall back to the company's yearfrom and
        ' yearto before the date dialog is always shown. Otherwise the dialog appears only when
        ' the dates are unusable.
        If UseReportDateUniv = False Then

            rstdate = New ADODB.Recordset
            Sk1 = "SELECT yearfrom, yearto,prefix From company"
            rstdate.Open(Sk1, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' A Date left at its default shows as 12:00:00 AM, so this comparison catches dates
            ' that were never filled in.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rstdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rstdate.Fields("yearto").Value
                cdt1.AddDays(1)
                Yearfrom = rstdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else

                cdt1 = cddt1
                cdt2 = cddt2

            End If
            rstdate.Close()
            Sk_CallDateDialog(constring)
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                Sk_CallDateDialog(constring)
            End If
        End If


        ' fromdate and todate take the range as it stands after the dialog.
        fromdate = Format(cdt1, "MM/dd/yyyy")
        todate = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        '----------find period difference

        rstdate1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        rstdate2 = cdt2
        While CDate(rstdate1) <= CDate(rstdate2)
            rstdate1 = DateAdd("m", 1, rstdate1)
            rstcount = rstcount + 1
        End While

        '---------redim array of column head wise

        ReDim ColumnHead(rstcount - 1)
        n = 0
        rstdate1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        rstdate2 = cdt2
        While CDate(rstdate1) <= CDate(rstdate2)
            ColumnHead(n) = Format(rstdate1, "MMM yy")
            If PeriodWanted = "" Then
                PeriodWanted = "'" & Format(rstdate1, "MMMyy") & "'"
            Else
                PeriodWanted = PeriodWanted & ",'" & Format(rstdate1, "MMMyy") & "'"
            End If
            n = n + 1
            rstdate1 = DateAdd("m", 1, rstdate1)
        End While

        ' Sales reach a state through the party's district, and samples reach one through the
        ' headquarters district, each going via the area.
        strstmt = "Select Distinct State.Statename As State From District,Sale,Party,State,Area Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sale.Invdate,'MMMyy') In (" & PeriodWanted & ")"


        StrStmt2 = "Select Distinct State.Statename As State From District,Sample,State,Area Where Sample.headqtr = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Format(Sample.Invdate,'MMMyy') In (" & PeriodWanted & ")"

        ' The Union keeps one row for each state found by either query, sorted by name.
        stmt1 = "" & strstmt & " Union " & StrStmt2 & " Order By State"


        '-----------------------------Call Cus Party---------------

        TempStmt = "SELECT AREA NAME, NO"
        PartUsed = "1,1"
        NoParts = "3000,2000"
        Call Sk_LoadCusparty(stmt1, 0, TempStmt, NoParts, PartUsed, 1, cn, 0, "", "Use Conversion Factor", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        With Sk_FrmCusparty

            ' Rejecting the form ends the run, as does a grid with only its header row.
            If .cbCheckReject.Checked = True Then
                cn.Close()
                Exit Sub

            End If

            Dim ss
            ss = 0
            If .MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Sub
            End If

            For counter = 1 To .MSHFlexGrid1.Rows - 1


                ' A row whose column 1 is 1 has been ticked, and its column 2 state name is quoted
                ' into the comma-separated Party list.
                If CDbl(.MSHFlexGrid1.TextMatrix(counter, 1)) = 1 Then

                    If Party = "" Then
                        Party = "'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 2) & "'"
                    Else
                        Party = Party & ",'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 2) & "'"
                    End If
                    PartCount = PartCount + 1
                    ss = ss + 1
                End If

            Next


            ' When nothing is ticked, every listed state is taken.
            If ss = 0 Then

                For counter = 1 To .MSHFlexGrid1.Rows - 1

                    If Party = "" Then
                        Party = "'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 2) & "'"
                    Else
                        Party = Party & ",'" & Sk_FrmCusparty.MSHFlexGrid1.TextMatrix(counter, 2) & "'"
                    End If

                    PartCount = PartCount + 1

                Next

            End If

            If .Check1.Checked = True Then
                vOperator = 1
            Else
                vOperator = 0
            End If

            If Party = "" Then
                cn.Close()
                Exit Sub

            End If

            cn.Close()
            ' DispStack is ByRef, so the caller sees the new depth, and slots 0 to 8 hold this
            ' run's inputs.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "SALE VS SAMPLE REPORT STATE WISE"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(fromdate)
            DispRecord(DispStack, 4) = CStr(todate)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(Party)
            DispRecord(DispStack, 8) = CStr(PeriodWanted)

            ' Passes the month headings and their count along with the quoted state and month
            ' lists.
            Call SK_StatewiseSaleVsSampleReport_g160318(myform, constring, fromdate, todate, cdt1, cdt2, Party, PeriodWanted, vOperator, ColumnHead, rstcount, LoginOperator, RptMenuPath, RptLegend, 0)

        End With

        Exit Sub
MyErr:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub

End Class

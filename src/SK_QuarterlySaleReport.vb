' Builds a month-by-district report of targets, sales, credit notes, net sales, collections or
' samples in the MSHFlexGrid1 of the form passed in as myform, reading the figures over an ADODB
' connection. SK_QuarterlySaleReport first runs the SK_FrmCusparty selection dialog through
' Sk_LoadCusparty to pick a report kind, then settles the date range with Sk_CallDateDialog. It
' runs the dialog again to pick districts, invoice types, months per subtotal and layout. It then
' lays out the grid with districts as columns or as rows, and for each month and each chosen
' district runs a sum query, writes the cell and feeds three running totals: per month, per
' subtotal block and over the whole period. The shared dates cdt1 and cdt2 and the dialog's grids
' carry the choices between these steps, so each dialog must be filled before its grids are read.
Option Strict Off
Option Explicit On
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.ObjectStateEnum
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Only cddt1, cddt2 and UseReportDateUniv shape the report among the optional inputs. When
    ''' UseReportDateUniv is False, missing dates fall back to the company year and the date dialog
    ''' is always shown; when True, the dialog appears only if a date is missing. The method returns
    ''' early, with the grid already cleared, when the user rejects a dialog, the date dialog
    ''' returns 5 or progress reports a stop.
    ''' </summary>
    Public Sub SK_QuarterlySaleReport(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error, such as a failed query or a field read on an empty recordset, goes
        ' straight on to the next statement, so a value keeps whatever it held from the previous
        ' step.
        On Error Resume Next
        Dim msg As New clsPmsErrorLog
        Dim xcn As New ADODB.Connection
        ' ADOStrcnn is not declared in this method, so the connection text set here stays visible
        ' outside it after the call.
        ADOStrcnn = constring
        xcn.Open(ADOStrcnn)
        ' The grid is emptied before any dialog opens, so a rejected selection leaves the form
        ' with a blank grid.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0) ' clear mshflexgrid1 again


        ' The caption and title are rebuilt only at the very end, so an early exit leaves both
        ' blank.
        myform.label3.text = "" : myform.text = ""
        Dim s1 As String
        Dim s3 As String
        Dim s6 As String
        Dim s7 As String
        Dim s8 As String

        Dim sdistrict As String
        Dim cm As String
        Dim cy As String

        Dim datevalue As String
        Dim edatevalue As String
        Dim tempcol As String
        Dim tempval As Double
        Dim tempval1 As Double


        Dim i As Object
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer

        Dim tarr() As Object

        Dim xrow As Integer

        Dim col1 As Integer
        Dim l2 As Integer


        Dim distno As Double
        Dim grandtotal As Double
        Dim dtArr() As Object
        Dim ubnd As Integer
        Dim k1 As Integer
        Dim datestr As String
        Dim objrs As ADODB.Recordset
        Dim cmdDistrict As ADODB.Command
        Dim qrytype As Integer, temptype As Integer
        Dim qtrtxt As String, x As Long
        ' invtype is Object because it holds a number in the sale branch and a quoted list of
        ' status letters in the credit branch.
        Dim invtype As Object, invtypetxt As String, rptname As String
        Dim qrtflg As String, hqflg As Integer
        Dim qtr As String, qtr1 As Integer, recno As Integer
        Dim tempsql As String, qtr3 As String, procid As Integer

        invtypetxt = "Select Invoice Type Report"
        ' First dialog: one list of six report kinds, whose order in the list string is the order
        ' of grid rows 1 to 6 read below.
        Sk_LoadCusparty("|SL|TARGET,SALE,CREDIT NOTE,NET SALE,COLLECTION,SAMPLE", 1, "SELECT", "3000", "1", 2, xcn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, invtypetxt, "", "", False)
        ' A checked reject box means the dialog was dismissed; the connection is closed and
        ' nothing is drawn.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            xcn.Close()
            Exit Sub
        End If
        ' A grid holding only its header row offers nothing to pick, so control jumps straight to
        ' the end label past every later step.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo jj

        qrytype = 0
        ' Each later ticked row overwrites qrytype, so the last ticked row in the list wins:
        ' ticking SALE and COLLECTION gives 5. With nothing ticked, qrytype stays 0 and no report
        ' kind is chosen.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then qrytype = 1 '" TARGET"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then qrytype = 2 '" SALE"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then qrytype = 3 '" CREDIT NOTE"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then qrytype = 4 '" NET SALE"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then qrytype = 5 '" COLLECTION"
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(6, 1) = 1 Then qrytype = 6 '" SAMPLE"

        ' From here on every later step reads the range from cdt1 and cdt2, which are not local,
        ' rather than from the parameters.
        cdt1 = cddt1 : cdt2 = cddt2

        ' In VB.NET this declares both SDate and EDate as Date.
        Dim SDate, EDate As Date
        Dim mm As String
        Dim midmm, totmonth, loopcnt As Integer
        Dim datearray() As Object

        Dim mArea() As Object, testcdt1 As Date

        ' With UseReportDateUniv False, the company table supplies a fallback range and the date
        ' dialog is then shown whatever the dates were.
        If UseReportDateUniv = False Then
            objrs = New ADODB.Recordset
            tempcol = "SELECT yearfrom, yearto,prefix From company"
            objrs.Open(tempcol, xcn, adOpenStatic)
            ' A Date compared with "12:00:00 AM" matches only a value left at its default day and
            ' midnight, so this catches an unset date; if either end is unset, both ends are taken
            ' from the company year bounds.
            If (Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM") Or (Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM") Then
                cdt1 = objrs.Fields("yearfrom").Value : cdt1.AddDays(-1)
                cdt2 = objrs.Fields("yearto").Value : cdt1.AddDays(1)
                testcdt1 = objrs.Fields("yearfrom").Value : cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            objrs.Close()

            ' A return of 5 from the date dialog ends the report before any layout and closes the
            ' connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                xcn.Close()
                Exit Sub
            End If
        Else
            ' Here the dialog is needed only when a date is missing; a complete range passed in
            ' runs the report without asking.
            If (Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM") Or (Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    xcn.Close()
                    Exit Sub
                End If

            End If
        End If

        datevalue = Format(cdt1, "MM/dd/yyyy")
        edatevalue = Format(cdt2, "MM/dd/yyyy")


        ' cddt1 and cddt2 are ByVal, so this copy is seen only inside this method.
        cddt1 = cdt1 : cddt2 = cdt2


        objrs = New ADODB.Recordset

        ' Month list: start at the first day of the start month and step one month at a time while
        ' that day is not past EDate.
        SDate = DateSerial(CInt(Format(cdt1, "yyyy")), CInt(Format(cdt1, "MM")), 1)
        ' datevalue is used as scratch here and is reassigned before any query reads it.
        datevalue = DateAdd(DateInterval.Month, 1, cdt2)


        EDate = DateSerial(CInt(Format(cdt2, "yyyy")), CInt(Format(cdt2, "MM")), 1)

        ' EDate becomes the day before cdt2, replacing the previous assignment, so the end month
        ' counts only when cdt2 falls after its 1st. For 15 Apr to 30 Jun: SDate = 1 Apr, EDate =
        ' 29 Jun, the loop visits 1 Apr, 1 May and 1 Jun and stops at 1 Jul, giving 3; an end of 1
        ' Jul gives EDate = 30 Jun and still 3.
        EDate = DateAdd(DateInterval.Day, -1, cdt2)
        Do While (SDate <= EDate)
            mm = Format(SDate, "MM")

            ' midmm starts at 0, so after the loop it is the month count; a count of 0 leaves
            ' datearray empty and the month loop below never runs.
            midmm = midmm + 1
            SDate = DateAdd(DateInterval.Month, 1, SDate)
        Loop
        ReDim datearray(midmm - 1)

        SDate = DateSerial(CInt(Format(cdt1, "yyyy")), CInt(Format(cdt1, "MM")), 1)
        k = 0
        Do While (SDate <= EDate)
            ' These "MMM yy" labels are both the grid headings and the text matched by
            ' Format(...,'MMM YY') in every amount query, so the two formats must yield the same
            ' text.
            datearray(k) = Format(SDate, "MMM yy")
            k = k + 1
            SDate = DateAdd(DateInterval.Month, 1, SDate)
        Loop

        ' The month-first MM/dd/yyyy order fits the #...# date literals of the Access-style SQL
        ' below.
        datevalue = Format(cdt1, "MM/dd/yyyy")
        edatevalue = Format(cdt2, "MM/dd/yyyy")

        ' Each district query returns the distinct names of districts with at least one record of
        ' its kind between the two dates, joined through Party.Partydistrict =
        ' District.Districtno.
        s1 = "Select Distinct District.Districtname As Districtname From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.pcode = Party.Pcode Where Sale.Invdate between #" & datevalue & "# And #" & edatevalue & "#"
        cy = "Select Distinct District.Districtname As Districtname From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.pcode = Party.Pcode Where Transferout.Invdate between #" & datevalue & "# And #" & edatevalue & "#"
        ' Sale and net sale list districts found in either Sale or Transferout; UNION also drops
        ' names that appear in both.
        cm = s1 & " UNION " & cy & " Order by Districtname"


        ' Targets reach a district through the msr linked to each party, so a district is listed
        ' when any party of a targeted msr lies in it.
        s3 = "Select Distinct district.districtname As Districtname FROM Target INNER JOIN ((msr INNER JOIN party ON msr.msrno = party.msrno) INNER JOIN district ON party.partydistrict = district.districtno) ON Target.msrno = msr.msrno Where Target.targetmonth between #" & datevalue & "# And #" & edatevalue & "# Order By district.districtname"

        s6 = "Select Distinct District.Districtname As Districtname From Credit INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Credit.pcode = Party.Pcode Where Credit.Creditdate between #" & datevalue & "# And #" & edatevalue & "# Order By District.Districtname"


        s7 = "Select Distinct District.Districtname As Districtname From Moneydetail INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Moneydetail.pcode = Party.Pcode Where Moneydetail.mdate between #" & datevalue & "# And #" & edatevalue & "# Order By District.Districtname"

        s8 = "Select Distinct District.Districtname As Districtname From Sample INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sample.pcode = Party.Pcode Where Sample.Invdate between #" & datevalue & "# And #" & edatevalue & "# order By District.Districtname"


        ' The report kind picks the district query and the caption text; for qrytype 0 both stay
        ' empty.
        If qrytype = 1 Then
            sdistrict = s3
            rptname = "Quarterly Target Report"

        End If
        If qrytype = 2 Then
            sdistrict = cm

            rptname = "Quarterly Sale Report"

        End If
        If qrytype = 3 Then
            sdistrict = s6
            rptname = "Quarterly Credit Note Report"

        End If
        If qrytype = 4 Then
            sdistrict = cm
            rptname = "Quarterly Net Sale Report"

        End If
        If qrytype = 5 Then
            sdistrict = s7
            rptname = "Quarterly Collection Report"

        End If
        If qrytype = 6 Then
            sdistrict = s8
            rptname = "Quarterly Sample Report"

        End If

        ' Sale and net sale reopen the dialog with two lists, invoice source in MSHFlexGrid1 and
        ' the districts from sdistrict in MSHFlexGrid2, plus the months-per-subtotal box Text1 and
        ' the layout box Check1.
        If qrytype = 2 Or qrytype = 4 Then ' sale and net sale
            SK_FrmCusparty.Close()

            invtypetxt = "Select Invoice Type District Wise Report"

            Sk_LoadCusparty("|SL|DISTRIBUTION,Transferout", 1, "SELECT", "3000", "1", 2, xcn, 0, "No of Month For Sub Total", "HQtr In Row", sdistrict, 0, "DISTRICT", "3000", "1", 1, xcn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, invtypetxt, "", "", False)
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                xcn.Close()
                Exit Sub
            End If
            ' List1 and List2 on the report form receive the invoice sources and every district
            ' offered.
            myform.List1.Items.Add("DISTRIBUTION") : myform.List1.Items.Add("Transferout")
            objrs.Open(sdistrict, xcn, adOpenStatic)
            Do While Not objrs.EOF
                myform.List2.Items.Add(objrs.Fields("Districtname")) : objrs.MoveNext()
            Loop
            objrs.Close()
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo jj

            ' invtype is 1 for Sale only, which is also the value when nothing is ticked, 2 for
            ' Transferout only, and 3 when both are ticked, which adds the two sums.
            invtype = 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then invtype = 1 '" DISTRIBUTION"
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then invtype = 2 '" Transferout"
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then invtype = 3 '" BOTH"

            ' Ticked districts are joined with "$", for example "A$B$C"; when none is ticked,
            ' every listed district is taken.
            datevalue = "0" : qtrtxt = ""
            temptype = 0
            For l = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 1) = 1 Then
                    If qtrtxt = "" Then qtrtxt = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2) Else qtrtxt = qtrtxt & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2)
                    temptype = temptype + 1
                End If
            Next l
            If temptype = 0 Then
                For l = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If qtrtxt = "" Then qtrtxt = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2) Else qtrtxt = qtrtxt & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2)
                Next l
            End If
            ' When the joined list is exactly the text "HQtr Not available", the report stops
            ' here.
            If qtrtxt = "HQtr Not available" Then
                xcn.Close()
                Exit Sub
            End If

            ' Text1 gives the number of months per subtotal block; non-numeric text leaves qrtflg
            ' as it was in this branch, while the other branches set it to 0.
            If IsNumeric(SK_FrmCusparty.Text1.Text) Then qrtflg = Val(SK_FrmCusparty.Text1.Text)
            ' hqflg 1 puts districts in rows and months in columns; 0 puts months in rows and
            ' districts in columns.
            If SK_FrmCusparty.Check1.Checked = True Then
                hqflg = 1
            Else
                hqflg = 0
            End If

        Else

            If qrytype = 3 Then
                SK_FrmCusparty.Close()


                invtypetxt = "Select Invoice Type District Wise Report"

                ' The four credit kinds, rows 1 to 4 of MSHFlexGrid1, map to the status letters F,
                ' B, E and P below.
                Sk_LoadCusparty("|SL|SALES RETURN,BREAKAGE,EXPIRY,PRICE DIFF", 1, "SELECT", "3000", "1", 2, xcn, 0, "No of Month For Sub Total", "HQtr In Row", sdistrict, 0, "DISTRICT", "3000", "1", 1, xcn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, invtypetxt, "", "", False)
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    xcn.Close()
                    Exit Sub
                End If
                myform.List1.Items.Add("SALES RETURN") : myform.List1.Items.Add("BREAKAGE") : myform.List1.Items.Add("EXPIRY") : myform.List1.Items.Add("PRICE DIFF")

                objrs.Open(sdistrict, xcn, adOpenStatic)

                Do While Not objrs.EOF
                    myform.List2.Items.Add(objrs.Fields("Districtname").Value)
                    objrs.MoveNext()
                Loop
                ' tempcol is not cleared between rows, so an unticked row repeats the last letter:
                ' ticking rows 1 and 3 gives 'F','F','E','E', and ticking none gives four empty
                ' quoted strings. Repeated entries do not change the result of the IN test in the
                ' credit query.
                tempcol = ""

                invtype = ""
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then tempcol = "F"
                If invtype = "" Then invtype = "'" & tempcol & "'" Else invtype = invtype & "," & "'" & tempcol & "'"
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then tempcol = "B"
                If invtype = "" Then invtype = "'" & tempcol & "'" Else invtype = invtype & "," & "'" & tempcol & "'"
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then tempcol = "E"
                If invtype = "" Then invtype = "'" & tempcol & "'" Else invtype = invtype & "," & "'" & tempcol & "'"
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then tempcol = "P"
                If invtype = "" Then invtype = "'" & tempcol & "'" Else invtype = invtype & "," & "'" & tempcol & "'"

                datevalue = "0" : qtrtxt = ""
                temptype = 0
                For l = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 1) = 1 Then
                        If qtrtxt = "" Then qtrtxt = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2) Else qtrtxt = qtrtxt & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2)
                        temptype = temptype + 1
                    End If
                Next l
                If temptype = 0 Then
                    For l = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If qtrtxt = "" Then qtrtxt = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2) Else qtrtxt = qtrtxt & "$" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(l, 2)
                    Next l
                End If
                ' Unlike the sale branch, only an empty list stops the report here.
                If qtrtxt = "" Then
                    xcn.Close()
                    Exit Sub
                End If


                ' Empty or non-numeric Text1 means 0, which turns subtotal blocks off.
                If IsNumeric(SK_FrmCusparty.Text1.Text) Then qrtflg = Val(SK_FrmCusparty.Text1.Text) Else qrtflg = 0
                If SK_FrmCusparty.Check1.Checked = True Then
                    hqflg = 1
                Else
                    hqflg = 0
                End If
            Else
                ' Target, collection, sample and qrytype 0 use a district-only dialog, so the
                ' district ticks come from MSHFlexGrid1 rather than MSHFlexGrid2.
                SK_FrmCusparty.Close()
                Sk_LoadCusparty(sdistrict, 0, "DISTRICT", "3000", "1", 1, xcn, 0, "No of Month For Sub Total", "HQtr In Row", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, invtypetxt, "", "", False)
                If SK_FrmCusparty.cbCheckReject.Checked = True Then
                    xcn.Close()
                    Exit Sub
                End If
                If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then GoTo jj

                objrs = Nothing

                objrs = New ADODB.Recordset

                ' List1 receives every district the query returns, ticked or not.
                objrs.Open(sdistrict, xcn, adOpenStatic)

                Do While Not objrs.EOF
                    myform.List1.Items.Add(objrs.Fields("Districtname").Value)
                    objrs.MoveNext()
                Loop
                If IsNothing(objrs) = False Then
                    If objrs.State = adStateOpen Then objrs.Close()
                    objrs = Nothing
                End If

                datevalue = "0" : qtrtxt = ""
                temptype = 0
                For l = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(l, 1) = 1 Then
                        If qtrtxt = "" Then qtrtxt = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(l, 2) Else qtrtxt = qtrtxt & "$" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(l, 2)
                        temptype = temptype + 1
                    End If
                Next l

                If temptype = 0 Then
                    For l = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                        If qtrtxt = "" Then qtrtxt = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(l, 2) Else qtrtxt = qtrtxt & "$" & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(l, 2)
                    Next l
                End If

                If IsNumeric(SK_FrmCusparty.Text1.Text) Then qrtflg = Val(SK_FrmCusparty.Text1.Text) Else qrtflg = 0
                If SK_FrmCusparty.Check1.Checked = True Then hqflg = 1 Else hqflg = 0
            End If
        End If
        ' dtArr holds the chosen district names in dialog order; they become the row or column
        ' headings and later the keys of the Districtno lookup.
        dtArr = Split(qtrtxt, "$")


        ' ReDim with ubnd gives one slot per district plus one more, which holds the sums of the
        ' grand-total row or column: with 3 districts, slots 0 to 2 track districts and slot 3
        ' tracks the total.
        ubnd = UBound(dtArr) + 1

        ' mArea sums each district over the current subtotal block and is zeroed after each block;
        ' tarr sums over the whole period for the final totals.
        ReDim mArea(ubnd)
        ReDim tarr(ubnd)
        ' The grid is reset to a single header cell; with hqflg set it grows one row per district,
        ' otherwise one column per district.
        myform.MSHFlexGrid1.Rows = 1 : myform.MSHFlexGrid1.set_Cols(1)
        If Val(hqflg) > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr")
            myform.MSHFlexGrid1.set_ColWidth(0, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)


        Else
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            myform.MSHFlexGrid1.set_ColWidth(0, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(0, 1)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        End If

        ' Each district gets a heading, and its slot in both accumulators is zeroed.
        n = 0
        For k = LBound(dtArr) To UBound(dtArr)
            mArea(n) = 0
            tarr(n) = 0
            n = n + 1
            If Val(hqflg) > 0 Then
                xrow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = xrow + 1
                myform.MSHFlexGrid1.set_TextMatrix(xrow, 0, dtArr(k).ToString)
            Else

                col1 = myform.MSHFlexGrid1.get_Cols
                myform.MSHFlexGrid1.set_Cols(col1 + 1)

                myform.MSHFlexGrid1.set_TextMatrix(0, col1, dtArr(k).ToString)
                myform.MSHFlexGrid1.set_ColWidth(col1, 2000)
                myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)

            End If

        Next k

        ' With months in rows, column 1 holds the first district, whose name the amount loop reads.
        If qrytype = 1 And Val(hqflg) > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "TOTAL")
        End If
        If qrytype = 6 And Val(hqflg) > 0 Then
            myform.MSHFlexGrid1.set_TextMatrix(0, 1, "TOTAL")
        End If

        ' A total line follows the districts: a GRAND TOTAL row in the rows layout, a TOTAL column
        ' otherwise. With a single district (index 2 or less) it is shrunk to size 1, since it
        ' would only repeat that district's figures.
        If Val(hqflg) > 0 Then
            xrow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = xrow + 1
            myform.MSHFlexGrid1.row = xrow
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(xrow, 0, "GRAND TOTAL")
            If xrow <= 2 Then
                myform.MSHFlexGrid1.set_RowHeight(xrow, 1)
            End If

        Else


            col1 = myform.MSHFlexGrid1.get_Cols
            myform.MSHFlexGrid1.set_Cols(col1 + 1)


            myform.MSHFlexGrid1.set_TextMatrix(0, col1, "TOTAL")
            myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)
            If col1 <= 2 Then
                myform.MSHFlexGrid1.set_ColWidth(col1, 1)
            Else
                myform.MSHFlexGrid1.set_ColWidth(col1, 2000)
            End If

        End If

        ' qtr1 numbers the subtotal blocks and drives their labels.
        qtr1 = 1
        ' Month loop: one column or row per entry of datearray, filled district by district.
        For j = LBound(datearray) To UBound(datearray) ' month loop
            loopcnt = j + 1
            x = loopcnt
            tempsql = "Quarterly Sale Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' The progress window is created on the first month; on each later month a True result
            ' from pmsProcessStatus stops the report and closes the connection, leaving the grid
            ' as built so far.
            If Val(x) = 1 Then
                procid = pmsSetProcess("Please Wait !!! Preparing Report.....", tempsql)

            Else
                If pmsProcessStatus(procid, "") Then
                    xcn.Close()
                    Exit Sub
                End If
            End If


            qtr3 = "Gathering Information....."

            ' recno counts processed months; more than one month triggers the final TOTAL line
            ' after the loop.
            recno = Val(recno) + 1
            ' The month heading goes after every column added so far, including earlier subtotal
            ' columns, and col1 keeps that index for the cells written below.
            If Val(hqflg) > 0 Then
                col1 = myform.MSHFlexGrid1.get_Cols
                myform.MSHFlexGrid1.set_Cols(col1 + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col1, datearray(j))
                myform.MSHFlexGrid1.set_ColWidth(col1, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)

            Else
                ' The month goes in a new last row, and xrow keeps that index for the cells
                ' written below.
                xrow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = xrow + 1
                myform.MSHFlexGrid1.set_TextMatrix(xrow, 0, datearray(j))

            End If

            ' grandtotal sums this month across all districts.
            grandtotal = 0
            ' k1 is the district count, because the header and the total line are left out: with 3
            ' districts in rows, Rows is 5 and k1 is 3. Subtotal lines are added along the other
            ' axis, so they never change this count.
            If Val(hqflg) > 0 Then
                k1 = myform.MSHFlexGrid1.Rows - 2
            Else

                k1 = myform.MSHFlexGrid1.get_Cols - 2

            End If


            For m = 1 To k1 ' district loop
                If Val(hqflg) > 0 Then
                    ' The district name is read back from its grid heading rather than from dtArr.
                    datestr = myform.MSHFlexGrid1.get_TextMatrix(m, 0)
                Else

                    datestr = myform.MSHFlexGrid1.get_TextMatrix(0, m)
                End If

                objrs = Nothing
                objrs = New ADODB.Recordset
                ' The district name goes in as a bound parameter; the Districtno it yields is then
                ' concatenated into the sum queries.
                cmdDistrict = New ADODB.Command
                cmdDistrict.ActiveConnection = xcn
                cmdDistrict.CommandText = "Select * From District Where districtname = ?"
                cmdDistrict.Parameters.Append(cmdDistrict.CreateParameter("districtname", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, datestr))
                objrs.Open(cmdDistrict, , adOpenStatic)
                ' An empty Districtno leaves distno at its previous value, and a name with no
                ' match makes the field read fail, which On Error passes over with the same
                ' effect.
                If CStr(objrs.Fields("Districtno").Value) <> "" Then distno = objrs.Fields("Districtno").Value
                If (IsNothing(objrs) = False) Then
                    If (objrs.State = adStateOpen) Then
                        objrs.Close()
                    End If
                    objrs = Nothing
                End If
                ' Target amount is quantity times rate over Targetdetail rows of targets whose
                ' month label equals this month, for parties in the district; the LEFT JOIN keeps
                ' targets without detail rows without adding to the sum.
                If qrytype = 1 Then
                    objrs = Nothing
                    objrs = New ADODB.Recordset
                    objrs.Open("SELECT Sum(Targetdetail.quantity * Targetdetail.rate) As Amount " &
                               "FROM (Target INNER JOIN ((msr INNER JOIN party ON msr.msrno = party.msrno) INNER JOIN district ON party.partydistrict = district.districtno) ON Target.msrno = msr.msrno) " &
                               "LEFT JOIN Targetdetail ON Target.targetno = Targetdetail.targetno " &
                               "Where Val(Party.Partydistrict) = '" & distno & "' And " & "Format(Target.Targetmonth,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)

                    ' A Sum over no rows returns Null, whose ToString is empty, so the cell shows
                    ' 0.00.
                    If objrs.Fields("Amount").Value.ToString <> "" Then
                        ' Format rounds to two decimals before the text converts back to the
                        ' Double tempval: 1234.567 becomes 1234.57.
                        tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                    Else
                        tempval = "0.00"
                    End If

                    If (IsNothing(objrs) = False) Then
                        If objrs.State = adStateOpen Then
                            objrs.Close()
                        End If
                        objrs = Nothing
                    End If


                End If 'qrytype =1


                ' Sale amount is quantity times rate less discount per detail line; invtype
                ' chooses Sale, Transferout or both.
                If qrytype = 2 Then 'sale 
                    If invtype = 1 Then
                        objrs = Nothing
                        objrs = New ADODB.Recordset
                        objrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount From Saledetail" &
                                   " INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno" &
                                   " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                   "Format(Sale.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)
                        If objrs.Fields("Amount").Value.ToString <> "" Then
                            tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                        Else
                            tempval = "0.00"
                        End If

                        If (IsNothing(objrs) = False) Then
                            If objrs.State = adStateOpen Then
                                objrs.Close()
                            End If
                            objrs = Nothing
                        End If

                    Else
                        If invtype = 2 Then
                            objrs = Nothing
                            objrs = New ADODB.Recordset
                            objrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount From Transferoutdetail" &
                                       " INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno" &
                                       " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                       "Format(Transferout.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)
                            If objrs.Fields("Amount").Value.ToString <> "" Then
                                tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                            Else
                                tempval = "0.00"
                            End If

                            If (IsNothing(objrs) = False) Then
                                If objrs.State = adStateOpen Then
                                    objrs.Close()
                                End If
                                objrs = Nothing
                            End If


                        Else
                            ' For both sources, the Sale sum lands in tempval and the Transferout
                            ' sum in tempval1, and the two are added: 1000.00 + 250.50 gives
                            ' 1250.50.
                            If invtype = 3 Then
                                objrs = Nothing
                                objrs = New ADODB.Recordset
                                objrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount From Saledetail" &
                                           " INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno" &
                                           " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                           "Format(Sale.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)


                                If objrs.Fields("Amount").Value.ToString <> "" Then
                                    tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                                Else
                                    tempval = "0.00"
                                End If
                                If (IsNothing(objrs) = False) Then
                                    If objrs.State = adStateOpen Then
                                        objrs.Close()
                                    End If
                                    objrs = Nothing
                                End If


                                objrs = Nothing
                                objrs = New ADODB.Recordset
                                objrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount From Transferoutdetail" &
                                           " INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno" &
                                           " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                           "Format(Transferout.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)


                                If objrs.Fields("Amount").Value.ToString <> "" Then
                                    tempval1 = Format(objrs.Fields("Amount").Value, "########0.00")
                                Else
                                    tempval1 = "0.00"
                                End If
                                If (IsNothing(objrs) = False) Then
                                    If objrs.State = adStateOpen Then
                                        objrs.Close()
                                    End If
                                    objrs = Nothing
                                End If
                                tempval = Val(tempval) + Val(tempval1)

                            End If
                        End If
                    End If


                End If
                ' Credit note amount is AMOUNT less discount, limited to the status letters built
                ' from the credit dialog.
                If qrytype = 3 Then 'Credit Note
                    objrs = Nothing
                    objrs = New ADODB.Recordset
                    objrs.Open("Select Sum(Creditdetail.AMOUNT - Creditdetail.discount) As Amount" &
                               " From Creditdetail INNER JOIN (Credit INNER JOIN Party On Credit.Pcode = Party.Pcode)" &
                               " On Credit.Creditno = Creditdetail.Creditno" &
                               " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                "Format(Credit.Creditdate,'MMM YY') = '" & datearray(j) & "'" & " And Creditdetail.Status in (" & invtype & ")", xcn, adOpenStatic)


                    If objrs.Fields("Amount").Value.ToString <> "" Then
                        tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                    Else
                        tempval = "0.00"
                    End If

                    If (IsNothing(objrs) = False) Then
                        If objrs.State = adStateOpen Then
                            objrs.Close()
                        End If
                        objrs = Nothing
                    End If

                End If
                ' Net sale starts from the same sale sum as qrytype 2, chosen by invtype, and then
                ' subtracts credit notes.
                If qrytype = 4 Then 'Net Sale
                    If invtype = 1 Then
                        objrs = Nothing
                        objrs = New ADODB.Recordset
                        objrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount From Saledetail" &
                                   " INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno" &
                                   " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                   "Format(Sale.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)


                        If objrs.Fields("Amount").Value.ToString <> "" Then
                            tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                        Else
                            tempval = "0.00"
                        End If
                        If (IsNothing(objrs) = False) Then
                            If objrs.State = adStateOpen Then
                                objrs.Close()
                            End If
                            objrs = Nothing
                        End If


                    Else
                        If invtype = 2 Then
                            objrs = Nothing
                            objrs = New ADODB.Recordset
                            objrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount From Transferoutdetail" &
                                       " INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno" &
                                       " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                       "Format(Transferout.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)

                            If objrs.Fields("Amount").Value.ToString <> "" Then
                                tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                            Else
                                tempval = "0.00"
                            End If
                            If (IsNothing(objrs) = False) Then
                                If objrs.State = adStateOpen Then
                                    objrs.Close()
                                End If
                                objrs = Nothing
                            End If


                        Else
                            If invtype = 3 Then
                                objrs = Nothing
                                objrs = New ADODB.Recordset
                                objrs.Open("Select Sum((Saledetail.Quantity * Saledetail.Rate) - Saledetail.discount) As Amount From Saledetail" &
                                           " INNER JOIN (Sale INNER JOIN Party On Sale.Pcode = Party.Pcode) On Sale.Invno = Saledetail.Invno" &
                                           " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                           "Format(Sale.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)
                                If objrs.Fields("Amount").Value.ToString <> "" Then
                                    tempval = Format(objrs.Fields("Amount").Value, "########0.00#")
                                Else
                                    tempval = "0.00"
                                End If
                                If (IsNothing(objrs) = False) Then
                                    If objrs.State = adStateOpen Then
                                        objrs.Close()
                                    End If
                                    objrs = Nothing
                                End If


                                objrs = Nothing
                                objrs = New ADODB.Recordset
                                objrs.Open("Select Sum((Transferoutdetail.Quantity * Transferoutdetail.Rate) - Transferoutdetail.discount) As Amount From Transferoutdetail" &
                                           " INNER JOIN (Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode) On Transferout.Invno = Transferoutdetail.Invno" &
                                           " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                           "Format(Transferout.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)

                                If objrs.Fields("Amount").Value.ToString <> "" Then
                                    tempval1 = Format(objrs.Fields("Amount").Value, "########0.00")
                                Else
                                    tempval1 = "0.00"
                                End If
                                If (IsNothing(objrs) = False) Then
                                    If objrs.State = adStateOpen Then
                                        objrs.Close()
                                    End If
                                    objrs = Nothing
                                End If

                                tempval = Val(tempval) + Val(tempval1)
                            End If
                        End If

                    End If

                    objrs = Nothing
                    objrs = New ADODB.Recordset
                    ' Only credit lines with status F, the letter of the first credit kind in the
                    ' credit dialog, are subtracted: sales of 1250.50 with 200.00 of F credits
                    ' give 1050.50.
                    objrs.Open("Select Sum(Creditdetail.amount - Creditdetail.discount) As Amount" &
                               " From Creditdetail INNER JOIN (Credit INNER JOIN Party On Credit.Pcode = Party.Pcode)" &
                               " On Credit.Creditno = Creditdetail.Creditno" &
                               " Where Val(Party.Partydistrict) = '" & distno & "' And " & "Format(Credit.Creditdate,'MMM YY') = '" & datearray(j) & "'" & " And Creditdetail.Status = 'F'", xcn, adOpenStatic)

                    If objrs.Fields("Amount").Value.ToString <> "" Then
                        tempval1 = Format(objrs.Fields("Amount").Value, "########0.00")
                    Else
                        tempval1 = "0.00"
                    End If
                    If (IsNothing(objrs) = False) Then
                        If objrs.State = adStateOpen Then objrs.Close()
                        objrs = Nothing
                    End If
                    tempval = Val(tempval) - Val(tempval1)


                End If ' if qrytype = 4 'net sale

                ' Collection sums Cramount over money lines whose Dramount is 0, so lines that
                ' carry a debit are left out.
                If qrytype = 5 Then 'collection
                    objrs = Nothing
                    objrs = New ADODB.Recordset
                    objrs.Open("Select Sum(Moneydetail.Cramount) As Amount From Moneydetail" &
                               " INNER JOIN Party On Moneydetail.Pcode = Party.Pcode" &
                               " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                               "Format(Moneydetail.mdate,'MMM YY') = '" & datearray(j) & "' And Val(Moneydetail.Dramount) = '0'", xcn, adOpenStatic)

                    If objrs.Fields("Amount").Value.ToString <> "" Then
                        tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                    Else
                        tempval = "0.00"
                    End If
                    If (IsNothing(objrs) = False) Then
                        If objrs.State = adStateOpen Then
                            objrs.Close()
                        End If
                        objrs = Nothing
                    End If


                End If
                ' Sample amount is quantity times rate less discount over Sampledetail lines for
                ' the district and month.
                If qrytype = 6 Then 'sample
                    objrs = Nothing
                    objrs = New ADODB.Recordset
                    objrs.Open("Select Sum((Sampledetail.Quantity * Sampledetail.Rate) - Sampledetail.discount) As Amount" &
                               " From Sampledetail INNER JOIN (Sample INNER JOIN Party On Sample.Pcode = Party.Pcode)" &
                               " On Sample.Invno = Sampledetail.Invno" &
                               " Where Val(Party.Partydistrict) = '" & distno & "' And " &
                                "Format(Sample.Invdate,'MMM YY') = '" & datearray(j) & "'", xcn, adOpenStatic)
                    If objrs.Fields("Amount").Value.ToString <> "" Then
                        tempval = Format(objrs.Fields("Amount").Value, "########0.00")
                    Else
                        tempval = "0.00"
                    End If
                    If (IsNothing(objrs) = False) Then
                        If objrs.State = adStateOpen Then
                            objrs.Close()
                        End If
                        objrs = Nothing
                    End If
                End If

                ' The cell text, not tempval, feeds all three totals, so every total adds the
                ' two-decimal figures shown; district m uses accumulator slot m - 1.
                If Val(hqflg) > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(m, col1, Format(Val(tempval), "########0.00"))

                    grandtotal = Val(grandtotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, col1))
                    mArea(m - 1) = Val(mArea(m - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, col1))
                    tarr(m - 1) = Val(tarr(m - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, col1))


                Else

                    myform.MSHFlexGrid1.set_TextMatrix(xrow, m, Format(Val(tempval), "########0.00"))

                    grandtotal = Val(grandtotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(xrow, m))
                    mArea(m - 1) = Val(mArea(m - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(xrow, m))
                    tarr(m - 1) = Val(tarr(m - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(xrow, m))

                End If

            Next m ' end district


            ' The month's total goes in the last row (GRAND TOTAL) or the last column (TOTAL), and
            ' its accumulator slot is l2 - 1, the extra slot after the districts: with 3 districts
            ' in rows, l2 is 4 and the slot is 3.
            If Val(hqflg) > 0 Then
                l2 = myform.MSHFlexGrid1.Rows - 1
                myform.MSHFlexGrid1.set_TextMatrix(l2, col1, Format(Val(grandtotal), "########0.00"))
                mArea(l2 - 1) = Val(mArea(l2 - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(l2, col1))
                tarr(l2 - 1) = Val(tarr(l2 - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(l2, col1))
            Else


                l2 = myform.MSHFlexGrid1.get_Cols - 1
                myform.MSHFlexGrid1.set_TextMatrix(xrow, l2, Format(Val(grandtotal), "########0.00"))
                mArea(l2 - 1) = Val(mArea(l2 - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(xrow, l2))
                tarr(l2 - 1) = Val(tarr(l2 - 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(xrow, l2))

            End If


            mm = LCutting(datearray(j))

            ' totmonth counts the months since the last subtotal block.
            totmonth = Val(totmonth) + 1
            ' Blocks are cut only when Text1 asked for more than one month; with 0 or 1, totmonth
            ' keeps growing until the check after the loop.
            If Val(qrtflg) > 1 Then


                'columntotal

                If Val(totmonth) = Val(qrtflg) Then

                    ' Labels run 1st, 2nd and 3rd, then 4th, 5th and so on from qtr1.
                    If qtr1 = 1 Then
                        qtr = "1st Qtr"
                    End If

                    If qtr1 = 2 Then
                        qtr = "2nd Qtr"
                    End If

                    If qtr1 = 3 Then
                        qtr = "3rd Qtr"
                    End If
                    If qtr1 > 3 Then
                        qtr = qtr1 & "th Qtr"
                    End If

                    ' Rows layout: a subtotal column holding the block sum of each district and of
                    ' the GRAND TOTAL row, read from mArea.
                    If Val(hqflg) > 0 Then
                        col1 = myform.MSHFlexGrid1.get_Cols
                        myform.MSHFlexGrid1.set_Cols(col1 + 1)

                        myform.MSHFlexGrid1.set_TextMatrix(0, col1, qtr)
                        myform.MSHFlexGrid1.set_ColWidth(col1, 1500)
                        myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
                        myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 1)
                        ' The loop runs to Rows - 1, so the GRAND TOTAL row reads mArea's extra
                        ' slot.
                        For m = 1 To myform.MSHFlexGrid1.Rows - 1
                            myform.MSHFlexGrid1.set_TextMatrix(m, col1, Format(Val(mArea(m - 1)), "########0.00"))
                        Next m
                        qtr1 = qtr1 + 1

                        totmonth = 0

                    Else

                        ' Months-in-rows layout: a subtotal row across every district column and
                        ' the TOTAL column, followed by an empty spacer row.
                        xrow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = xrow + 1
                        myform.MSHFlexGrid1.set_TextMatrix(xrow, 0, qtr)
                        ' The loop runs to Cols - 1, so the TOTAL column reads mArea's extra slot.
                        For m = 1 To myform.MSHFlexGrid1.get_Cols - 1
                            myform.MSHFlexGrid1.set_TextMatrix(xrow, m, Format(Val(mArea(m - 1)), "########0.00"))

                        Next m
                        qtr1 = qtr1 + 1

                        totmonth = 0

                        xrow = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = xrow + 1

                    End If



                    ' mArea is zeroed for the next block, while tarr keeps running.
                    For i = LBound(mArea) To UBound(mArea)  'array reset
                        mArea(i) = 0

                    Next i


                End If


            End If

        Next j  'end month

        ' Leftover months after the last full block get their own subtotal only when there are at
        ' least two. With qrtflg 3, 8 months give blocks after months 3 and 6 and a 3rd Qtr of 2
        ' months, while 7 months leave one month without a subtotal. With qrtflg 0 or 1 and
        ' several months, one 1st Qtr line equal to the whole period is added.
        If Val(totmonth) > 1 Then

            'columntotal
            If qtr1 = 1 Then
                qtr = "1st Qtr"
            End If

            If qtr1 = 2 Then
                qtr = "2nd Qtr"
            End If

            If qtr1 = 3 Then
                qtr = "3rd Qtr"
            End If
            If qtr1 > 3 Then
                qtr = qtr1 & "th Qtr"
            End If

            If Val(hqflg) > 0 Then
                col1 = myform.MSHFlexGrid1.get_Cols
                myform.MSHFlexGrid1.set_Cols(col1 + 1)

                myform.MSHFlexGrid1.set_TextMatrix(0, col1, qtr)
                myform.MSHFlexGrid1.set_ColWidth(col1, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)
                For m = 1 To myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.set_TextMatrix(m, col1, Format(Val(mArea(m - 1)), "########0.00"))
                Next m
            Else


                xrow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = xrow + 1
                myform.MSHFlexGrid1.set_TextMatrix(xrow, 0, qtr)
                For m = 1 To myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.set_TextMatrix(xrow, m, Format(Val(mArea(m - 1)), "########0.00"))
                Next m
                xrow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = xrow + 1
            End If
        End If


        ' Final totals from tarr appear only when more than one month was processed; with a single
        ' month, that month's line already equals them.
        If Val(recno) > 1 Then

            'grand total
            If Val(hqflg) > 0 Then
                col1 = myform.MSHFlexGrid1.get_Cols
                myform.MSHFlexGrid1.set_Cols(col1 + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, col1, "TOTAL")
                myform.MSHFlexGrid1.set_ColWidth(col1, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(col1, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(col1, 7)

                For m = 1 To myform.MSHFlexGrid1.Rows - 1
                    myform.MSHFlexGrid1.set_TextMatrix(m, col1, Format(Val(tarr(m - 1)), "########0.00"))
                Next m
            Else

                ' The GRAND TOTAL row is coloured cell by cell, because cellbackcolor acts on the
                ' current row and col, which are set before each cell.
                xrow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = xrow + 1
                myform.MSHFlexGrid1.row = xrow
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(xrow, 0, "GRAND TOTAL : ")

                For m = 1 To myform.MSHFlexGrid1.get_Cols - 1
                    myform.MSHFlexGrid1.row = xrow
                    myform.MSHFlexGrid1.col = m
                    myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(xrow, m, Format(Val(tarr(m - 1)), "########0.00"))
                Next m


            End If

        End If

        ' An empty row is appended. In the rows layout, RowPosition moves the old last row, GRAND
        ' TOTAL, after it, so a blank row separates it from the districts, and one more empty row
        ' is added at the end.
        xrow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = xrow + 1
        If Val(hqflg) > 0 Then
            myform.MSHFlexGrid1.set_RowPosition(xrow - 1, xrow)
            xrow = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = xrow + 1

        End If


        ' FixedRows = 1 freezes the heading row; when the grid has only that row, a data row is
        ' added first so the fixed row is not the whole grid.
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1 ' add a row for extra consolidated total
            myform.MSHFlexGrid1.FixedRows = 1
        End If


        ' The caption keeps the font name and size of Label3 and only switches to bold.
        myform.Label3.Font = New Font(myform.Label3.Font.Name.ToString, CSng(myform.Label3.Font.Size), FontStyle.Bold)

        ' The caption shows the dates as dd/MM/yy, unlike the MM/dd/yyyy form used in the SQL.
        myform.Label3.text = rptname & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.text = rptname

        myform.Show()

        ' This closes the progress window opened on the first month; procid is still 0 when no
        ' month ran.
        Call pmsCloseProcess(procid)

        ' Setting myform to Nothing clears only the local reference, because the form was passed
        ' ByVal; the form just shown stays open.
        myform = Nothing : xcn.Close() : objrs = Nothing : GC.Collect()
' The early GoTo jumps land here, skipping the cleanup line above, so on those paths the form is
' never shown.
jj:
    End Sub


End Class

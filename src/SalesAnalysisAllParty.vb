Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds the all-party sales grid for the selected party codes, grouped as area, then
    ''' head-quarter (district), then party, with a total row after each district and each area and
    ''' a grand total at the end. P_TPROD1 is a comma-separated list of party codes spliced into
    ''' every IN clause. p_Dt1 and p_Dt2 are spliced as Access # date literals, so they must be
    ''' month/day/year text, while cdt1 and cdt2 drive the headings and the balance calls.
    ''' </summary>
    Public Sub SalesAnalysisAllParty(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal Ttx As Object, ByVal chk As Object, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, a failed query or field read is skipped. Because most amounts are
        ' reset to 0 before each read, a failing query usually shows as 0.00 rather than stopping
        ' the report.
        On Error Resume Next
        Dim i, j, K, z, p, q, l, m, oid, id, ck, bal, cramt As Object
        Dim pv1, pv2 As Double
        Dim pt1, pt2 As Double
        Dim t1, t2 As Double
        Dim ag, var, sflag, t4, t5
        Dim s As Object
        Dim pccode As Integer
        Dim tmpdate As Date
        Dim fdate, tdate As Date
        Dim varstdate As Date
        Dim PRptStartDate As Date
        Dim pn, pr, wd, al, at, bn, oldb, ns As String
        Dim procmsg As String
        Dim svdistrict, ncol As Object
        Dim mm, rsvc1, area, tpara, balf, inpop1, stkpcs, stkwsp, stkhlsldr, dibf As Object
        Dim p1, p2, p3, p4, p5, p6, p7, p8, p9, p10 As Double
        Dim tran As Double = 0
        Dim rs As ADODB.Recordset
        Dim rs1 As ADODB.Recordset
        Dim rsa As New ADODB.Recordset
        Dim rssp As New ADODB.Recordset
        Dim rst As New ADODB.Recordset
        Dim rsp As New ADODB.Recordset
        Dim rsd As New ADODB.Recordset
        Dim rsd1 As New ADODB.Recordset
        Dim rsu As New ADODB.Recordset
        Dim rsdd As New ADODB.Recordset
        Dim rszz As New ADODB.Recordset
        Dim rst1 As New ADODB.Recordset
        Dim rstk As New ADODB.Recordset
        Dim rss As New ADODB.Recordset
        Dim pop1, pop2, pop3, pop4, pop5, pop6, pop7, pop8, pop9, pop10, newrd As Object
        Dim tpop1, tpop2, tpop3, tpop4, tpop5, tpop6, tpop7, tpop8, tpop9, tpop10, tnewrd As Object
        Dim gpop1, gpop2, gpop3, gpop4, gpop5, gpop6, gpop7, gpop8, gpop9, gpop10, gnewrd As Object
        Dim tba As Object
        Dim mybal, free, prate, num1 As Object
        Dim num, tkocode, tko, tiocode As Object
        Dim arname, rs7 As Object
        Dim comon As New clsPmsErrorLog
        Dim Mainstrcnn As New ADODB.Connection
        ADOStrcnn = constring
        Mainstrcnn.Open(constring, "", "", -1)
        Dim TMPcdt1, TMPcdt2 As Date
        Dim mtax(200) As String
        Dim Total2, Total3, Total4, Total5, Total6, Total7, Total8, Total9, Total10, Total11 As Double
        Dim GT2, GT3, GT4, GT5, GT6, GT7, GT8, GT9, GT10, GT11 As Double
        Dim pc1, pc2, pc3, pc5, pc4, pc6, pc7, pc8(), pc9, pc10, pc11 As String
        Dim chal As String
        Dim chINO As Object
        Dim gop, totaldibf, totalgop As Double
        Dim upcolamt, tupcolamt, gupcolamt As Object

        ' tran converts a tax-inclusive amount to its pre-tax part. For Ttx 5 it is 100 / 105,
        ' about 0.952381, so 1050 becomes 1000.
        tran = 1
        tran = 100 / (100 + Ttx)
        If tran = 0 Then
            tran = 1
        End If
        ' Row 0 holds the captions, and rows are added one at a time as data is written, so the
        ' grid always has a row ready at rsvc1.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(11)
        myform.MSHFlexGrid1.FixedCols = 1
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), CSng(myform.Label3.Font.size), System.Drawing.FontStyle.Bold)
        myform.Text = "Sales Analysis For All Party"
        myform.Label3.Text = "Sales Analysis For All Party From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        ' With letterformat 0 the form is shown and progress is tracked per area. Any other value
        ' hides the form and skips the progress dialog.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        mtax(1) = "Party Name"
        mtax(2) = "Op. A/C"
        mtax(3) = "Op. Stock"
        mtax(4) = "Gross Sale"
        mtax(5) = "Net Sale"
        mtax(6) = "Net-Dis."
        mtax(7) = "Inventory"
        mtax(8) = "Sec.Sale"
        mtax(9) = "Credit Note"
        mtax(10) = "Collection"
        mtax(11) = "OutStanding"


        ' Column i takes caption mtax(i + 1), so "Party Name" goes to column 0 and "OutStanding"
        ' to column 10.
        For i = 0 To 11
            myform.MSHFlexGrid1.set_TextMatrix(0, i, mtax(i + 1))
        Next i
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)

        ' Column 0 (names) is left-aligned with flex alignment 1, and the amount columns are
        ' right-aligned with 7.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        ' Grand totals start at 0 once; area totals and district totals are reset inside their own
        ' loops.
        gpop1 = 0
        GT2 = 0
        GT6 = 0
        GT7 = 0
        GT3 = 0
        GT4 = 0
        GT5 = 0
        gpop8 = 0
        gpop9 = 0
        gpop2 = 0
        gpop10 = 0
        ' rsvc1 is the next grid row to write. It starts below the caption row.
        rsvc1 = 1

        rs1 = New ADODB.Recordset
        rs = New ADODB.Recordset
        ' Only areas that hold at least one of the selected parties are listed, each once, in
        ' state-number order. The static cursor (3) gives a usable RecordCount.
        s = "select distinct area.areaname,area.areano,area.stateno from (area inner join district on district.areano=area.areano) inner join party on party.partydistrict=district.districtno where party.pcode in(" & P_TPROD1 & " )order by area.stateno"
        rs1.Open(s, Mainstrcnn, 3)
        If rs1.RecordCount > 0 Then rs1.MoveFirst()
        Dim TRecords As Long
        TRecords = rs1.RecordCount
        Do While Not rs1.EOF
            If letterformat = 0 Then
                ' The first area opens the progress dialog and keeps its handle in z. For each
                ' later area the dialog's status is checked, and a true result closes the
                ' connection and ends the report with the grid half filled.
                mm = rs1.AbsolutePosition
                Dim TCnt As Long = CLng(mm)
                arname = "Sales Analysis For All Party From " & cdt1 & " To " & cdt2
                If Val(TCnt) = 1 Then
                    z = pmsSetProcess("Please Wait !!! Preparing Report.....", arname)
                ElseIf (pmsProcessStatus(z, "")) Then
                    Mainstrcnn.Close()
                    Exit Sub
                End If
                procmsg = "Gathering Information....."
            End If

            ' Area totals restart for each area and collect the district totals below.
            tpop1 = 0
            Total2 = 0
            Total6 = 0
            Total7 = 0
            Total3 = 0
            Total4 = 0
            Total5 = 0
            tpop8 = 0
            tpop9 = 0
            tpop2 = 0
            tpop10 = 0
            id = rs1.Fields("areano").Value
            s = "select district.* from district where areano=" & LTrim(RTrim(Str(id)))
            rs.Open(s, Mainstrcnn, 3)

            ' The area heading is written only when the area has districts.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 0, "Area-" & rs1.Fields("areaname").Value)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rsvc1 = rsvc1 + 1
            End If

            ' The opening-inventory window, varstdate to tmpdate, depends only on cdt1. It is the
            ' same for every district and party, though it is recomputed for each area.
            Call ReturnDate(cdt1, PRptStartDate, Date.MinValue)
            Call ReturnDate(PRptStartDate.AddDays(-1), PRptStartDate, endmth)

            varstdate = PRptStartDate
            tmpdate = endmth
            Do Until rs.EOF
                tpara = 0
                p2 = 0
                p6 = 0
                p7 = 0
                p3 = 0
                p4 = 0
                p5 = 0
                p8 = 0
                p9 = 0
                p1 = 0
                p10 = 0

                area = rs.Fields("districtno").Value
                ' With chk 0, a district lists only selected parties that have a sale dated in the
                ' period. Any other value lists every selected party in the district.
                If chk = 0 Then
                    s = "select party.* from party where party.pcode in(" & P_TPROD1 & ") and pcode in (select sale.pcode from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (pcode in (select party.pcode from party where partydistrict=" & LTrim(RTrim(Str(area))) & ")))"
                Else
                    s = "select party.* from party where party.pcode in(" & P_TPROD1 & ") and partydistrict=" & LTrim(RTrim(area))
                End If
                rst.Open(s, Mainstrcnn, 3)
                ' The head-quarter heading appears only when the district has matching parties.
                If rst.RecordCount > 0 Then
                    rst.MoveFirst()
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 0, "Head Qtr.-" + rs.Fields("districtname").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rsvc1 = rsvc1 + 1
                End If

                Do Until rst.EOF


                    pccode = rst.Fields("pcode").Value
                    ' A blank or space-only city shows the party name alone.
                    If Len(LTrim(RTrim(rst.Fields("city").Value))) > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 0, rst.Fields("pname").Value + ", " + rst.Fields("city").Value)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 0, rst.Fields("pname").Value)
                    End If
                    ' ReturnBalance ends its sums the day before the date it is given. With
                    ' cdt1.AddDays(-1) the opening column covers entries up to two days before
                    ' cdt1. For cdt1 of 1 May it sums to 29 April.
                    balf = 0
                    balf = balf + ReturnBalance(pccode, cdt1.AddDays(-1), Mainstrcnn, "")

                    tpara = tpara + balf

                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 1, Format(balf, "########0.00"))

                    ' A recordset must be closed before Open is called again. State 1 is the open
                    ' state.
                    If rsp.State = 1 Then rsp.Close()
                    inpop1 = 0
                    ' Opening stock is the inventory counted in the month before cdt1's month.
                    s = "select sum(amount) as m7 from inventory where ((dateofinventory between ? and ?  ) and pcode =" & LTrim(RTrim(Str(pccode))) & " AND PCODE IN(" & P_TPROD1 & ")) "

                    ' This query takes its two dates as parameters rather than spliced # literals.
                    ' stkwsp keeps the amount for the Sec.Sale column.
                    rsp = OpenDateRangeRecordset(Mainstrcnn, s, varstdate, tmpdate, 1)

                    stkpcs = 0
                    stkwsp = 0
                    If IsDBNull(rsp.Fields("m7").Value) = False Then
                        stkpcs = rsp.Fields("m7").Value
                        stkwsp = rsp.Fields("m7").Value
                    End If

                    ' Both branches write the cell, but only a positive amount is added to the
                    ' district total p2. The same pattern repeats for columns 3 to 6 and 9.
                    If stkpcs > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 2, Format(stkpcs, "########0.00"))
                        p2 = p2 + stkpcs
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 2, Format(stkpcs, "########0.00"))
                    End If

                    inpop1 = 0
                    rsp.Close()
                    ' Gross sale is the sale header gross plus the transfer-out gross.
                    ' Transfer-outs count here only when flagged postinginreport.
                    s = "select sum(gross) as m7 from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & ")"
                    rsp.Open(s, Mainstrcnn, 3)
                    stkpcs = 0
                    If IsDBNull(rsp.Fields("m7").Value) = False Then
                        stkpcs = rsp.Fields("m7").Value
                    End If

                    rsp.Close()
                    s = "select sum(gross) as m7 from transferout where (((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & ")) and postinginreport=true"
                    rsdd.Open(s, Mainstrcnn, 3)
                    If IsDBNull(rsdd.Fields("m7").Value) = False Then
                        stkpcs = stkpcs + rsdd.Fields("m7").Value
                    End If

                    If stkpcs > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 3, Format(stkpcs, "########0.00"))
                        p3 = p3 + stkpcs
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 3, Format(stkpcs, "########0.00"))
                    End If
                    rsdd.Close()

                    inpop1 = 0
                    ' Column 4 is built from detail lines as quantity times rate. Only the sale
                    ' lines are scaled by tran.
                    s = "select sum(quantity*rate) as m71 from saledetail where invno in (select sale.invno from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & "))"
                    rst1.Open(s, Mainstrcnn, 3)
                    stkpcs = 0
                    If IsDBNull(rst1.Fields("m71").Value) = False Then
                        stkpcs = rst1.Fields("m71").Value
                        stkpcs = stkpcs * tran
                    End If
                    rst1.Close()


                    s = "select sum(quantity*rate) as m71 from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & "))"
                    rss.Open(s, Mainstrcnn, 3)
                    If IsDBNull(rss.Fields("m71").Value) = False Then
                        ' The transfer-out line value is added unscaled. With Ttx 5, sale lines of
                        ' 1050 become 1000, and transfer lines of 200 bring the cell to 1200.
                        stkpcs = stkpcs + rss.Fields("m71").Value
                        upcolamt = upcolamt + stkpcs
                    End If

                    If stkpcs > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 4, Format(stkpcs, "########0.00"))
                        p4 = p4 + stkpcs
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 4, Format(stkpcs, "########0.00"))
                    End If

                    rss.Close()

                    inpop1 = 0
                    dibf = 0
                    ' Net sale takes each line's discount off quantity times rate over sales and
                    ' transfer-outs. dibf keeps the same sum for the Sec.Sale column.
                    s = "select sum((quantity*rate)-discount) as m711 from saledetail where invno in (select sale.invno from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & "))"
                    rsd.Open(s, Mainstrcnn, 3)
                    stkpcs = 0
                    If IsDBNull(rsd.Fields("m711").Value) = False Then
                        stkpcs = rsd.Fields("m711").Value
                        dibf = rsd.Fields("m711").Value
                    End If

                    rsd.Close()

                    s = "select sum((quantity*rate)-discount) as m711 from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & "))"
                    rsu.Open(s, Mainstrcnn, 3)

                    If IsDBNull(rsu.Fields("m711").Value) = False Then
                        stkpcs = stkpcs + rsu.Fields("m711").Value
                        dibf = dibf + rsu.Fields("m711").Value
                    End If

                    If stkpcs > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 5, Format(stkpcs, "########0.00"))
                        p5 = p5 + stkpcs
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 5, Format(stkpcs, "########0.00"))
                    End If
                    rsu.Close()

                    If rsp.State = 1 Then rsp.Close()
                    ' Column 6 is the inventory counted within the report period. stkhlsldr keeps
                    ' it as the closing figure.
                    s = "select sum(amount) as m7 from inventory where ((dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# )AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & ")"
                    rsp.Open(s, Mainstrcnn, 3)

                    stkpcs = 0
                    stkhlsldr = 0
                    If IsDBNull(rsp.Fields("m7").Value) = False Then
                        stkpcs = rsp.Fields("m7").Value
                        stkhlsldr = rsp.Fields("m7").Value
                    End If

                    If stkpcs > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 6, Format(stkpcs, "########0.00"))
                        p6 = p6 + stkpcs
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 6, Format(stkpcs, "########0.00"))
                    End If

                    ' Sec.Sale is opening inventory plus net sale less closing inventory. For 1000
                    ' + 5000 - 1500 the cell is 4500. It is added to p7 whatever its sign.
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 7, Format((stkwsp + dibf) - stkhlsldr, "########0.00"))

                    p7 = p7 + ((stkwsp + dibf) - stkhlsldr)

                    inpop1 = 0
                    rsp.Close()
                    ' Credit notes are taken net of lessdiscount. Unlike the other columns, any
                    ' non-zero amount, including a negative one, goes into the total p8.
                    s = "select sum(amount-lessdiscount) as m7 from credit where ((creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & ")"
                    rsp.Open(s, Mainstrcnn, 3)
                    stkpcs = 0
                    If IsDBNull(rsp.Fields("m7").Value) = False Then
                        stkpcs = rsp.Fields("m7").Value
                    End If

                    If stkpcs <> 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 8, Format(stkpcs, "########0.00"))
                        p8 = p8 + stkpcs
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 8, Format(stkpcs, "########0.00"))
                    End If
                    inpop1 = 0
                    rsp.Close()
                    ' Collection reads only moneydetail credits, filtered on moneydetail's own
                    ' mdate. ReturnBalance instead sums five ledgers through their headers.
                    s = "select sum(cramount) as m7 from moneydetail where ((mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) AND PCODE IN(" & P_TPROD1 & ") and pcode =" & LTrim(RTrim(Str(pccode))) & ")"
                    rsp.Open(s, Mainstrcnn, 3)
                    stkpcs = 0
                    If IsDBNull(rsp.Fields("m7").Value) = False Then
                        stkpcs = rsp.Fields("m7").Value
                    End If

                    If stkpcs > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 9, Format(stkpcs, "########0.00"))
                        p9 = p9 + stkpcs
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 9, Format(stkpcs, "########0.00"))
                    End If



                    stkpcs = 0

                    ' The outstanding figure is ReturnBalance at cdt2, so it sums entries up to
                    ' the day before cdt2. For cdt2 of 31 May the sums end on 30 May.
                    stkpcs = stkpcs + ReturnBalance(pccode, cdt2, Mainstrcnn, "")
                    p10 = p10 + stkpcs


                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 10, Format(stkpcs, "########0.00"))
                    ' The grid grows by one row per party before rsvc1 moves on, so the next write
                    ' lands on an existing row.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rsvc1 = rsvc1 + 1
                    rst.MoveNext()
                Loop

                ' The district total goes one row below the last party, with a blank row between
                ' them. Two more rows follow as a gap before the next heading.
                If rst.RecordCount > 0 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rsvc1 = rsvc1 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 0, "Total (H)")
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 1, Format(tpara, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 2, Format(p2, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 3, Format(p3, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 4, Format(p4, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 5, Format(p5, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 6, Format(p6, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 7, Format(p7, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 8, Format(p8, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 9, Format(p9, "########0.00"))
                    myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 10, Format(p10, "########0.00"))
                    ' District sums roll into the area totals. tpara feeds the opening column and
                    ' p2 to p10 feed the others.
                    tpop1 = tpop1 + tpara
                    Total2 = Total2 + p2
                    Total6 = Total6 + p6
                    Total7 = Total7 + p7
                    Total3 = Total3 + p3
                    Total4 = Total4 + p4
                    Total5 = Total5 + p5
                    tpop8 = tpop8 + p8
                    tpop9 = tpop9 + p9
                    tpop10 = tpop10 + p10
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                    rsvc1 = rsvc1 + 2
                End If

                ' rst is closed on every pass because the same recordset is reopened for the next
                ' district.
                rst.Close()
                rs.MoveNext()
            Loop

            rs.Close()
            ' The area total row is written at rsvc1, after the last district block's gap rows,
            ' and its values are added into the grand totals.
            If rs1.RecordCount > 0 Then

                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 0, "Total (A)")
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 1, Format(tpop1, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 2, Format(Total2, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 3, Format(Total3, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 4, Format(Total4, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 5, Format(Total5, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 6, Format(Total6, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 7, Format(Total7, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 8, Format(tpop8, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 9, Format(tpop9, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 10, Format(tpop10, "########0.00"))

                gpop1 = gpop1 + tpop1
                GT2 = GT2 + Total2
                GT6 = GT6 + Total6
                GT7 = GT7 + Total7
                GT3 = GT3 + Total3
                GT4 = GT4 + Total4
                GT5 = GT5 + Total5
                gpop8 = gpop8 + tpop8
                gpop9 = gpop9 + tpop9
                gpop10 = gpop10 + tpop10
                ' Two rows are added after the area total to separate it from the next area
                ' heading.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                rsvc1 = rsvc1 + 2
            End If

            rs1.MoveNext()

        Loop

        rs1.Close()

        ' The grand total sits on the row after the last area's gap. When no area matched it lands
        ' on row 1 with all zeros.
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 0, "Gross Total(A)")
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 1, Format(gpop1, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 2, Format(GT2, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 3, Format(GT3, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 4, Format(GT4, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 5, Format(GT5, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 6, Format(GT6, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 7, Format(GT7, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 8, Format(gpop8, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 9, Format(gpop9, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rsvc1, 10, Format(gpop10, "########0.00"))
        ' The log entry takes the form title and at most the first 200 characters of the heading
        ' text. The progress dialog is then closed using the handle z from the first area.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(z)
        Mainstrcnn.Close()


    End Sub

End Class

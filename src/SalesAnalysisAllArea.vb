' Builds a per-area sales summary in a six-column flex grid on the passed form. For each area,
' read in stateno order, aggregate queries fetch primary sale, net sale, credit notes and
' collections within the date range. The outstanding column is then filled by summing
' ReturnBalance for every party of that area. Column totals accumulate across areas and are
' written to a yellow total row below the data. When letterformat is 0, a progress window is
' polled for each area and can cancel the run. The run ends by closing the progress window and
' writing a user log entry.
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are spliced directly into the SQL date filters, while cdt1 and cdt2 only
    ''' feed the title and the balance date. A qtype of 1 reads sale, 2 reads transferout, and any
    ''' other value combines both.
    ''' </summary>
    Public Sub SalesAnalysisAllArea(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        'Initialise all variables
        On Error Resume Next
        Dim ix As Object
        Dim objErrlog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim rsAccount As New ADODB.Recordset
        Dim rsTemp As New ADODB.Recordset
        Dim strSql As String
        Dim i As Integer
        Dim j As Integer
        Dim totalcredit As Double
        Dim remarks As String
        Dim pcode As Integer
        Dim amount As Double
        Dim amount1 As Double
        Dim thisyrs As Double
        Dim lastyrs As Double
        Dim total As Double
        Dim cmpsize As Double
        Dim bal As Double
        Dim net As Double
        Dim strAreasg As String
        Dim PmsProcess As String
        Dim ReportTitleMsg As String
        Dim RecPos As Integer
        Dim tmpLine As String
        Dim ctr As Integer
        Dim Cust(10) As String
        '*****************************
        If letterformat = 0 Then
            ' A letterformat of 0 is the interactive mode, the only mode that shows the form and
            ' drives the progress window inside the loop.
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Sales Analysis For All Area"
        myform.Label3.Text = "Sales Analysis For All Area" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Row 0 is the fixed header, so data starts at row 1. The grid then grows by one row per
        ' area.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.fixedrows = 1
        Cust(1) = "AREA"
        Cust(2) = "PRY SALE"
        Cust(3) = "NET SALE"
        Cust(4) = "CREDIT NOTE"
        Cust(5) = "COLLECTION"
        Cust(6) = "OUTSTANDING"
        'Initilise header for flex grid(1)
        For ix = 0 To 5
            myform.MSHFlexGrid1.set_TextMatrix(0, ix, Cust(ix + 1))
        Next
        '*****************************
        'Set the width of the flex grid(1)
        myform.MSHFlexGrid1.set_ColWidth(0, 1800)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        '******************************
        'Set the alignment for the flex grid
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 7)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        '******************************
        strSql = "select area.* from area order by stateno"
        rs = Nothing
        rs = New ADODB.Recordset
        rs.Open(strSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' MoveFirst is only attempted when the area table has rows, so an empty table skips the
        ' loop and produces just a Total-0 row.
        If rs.RecordCount > 0 Then rs.MoveFirst()
        i = 1
        total = 0
        net = 0
        amount = 0
        bal = 0
        lastyrs = 0
        thisyrs = 0
        cmpsize = 0
        amount1 = 0
        '//***********************************
        RecPos = rs.RecordCount
        Do While rs.EOF = False
            If letterformat = 0 Then
                ' AbsolutePosition is 1 on the first area, and that is the only time the progress
                ' window is created. Every later area polls it instead, and a true result cancels
                ' the run, closing rs and cn and leaving without a total row or a log entry.
                tmpLine = rs.AbsolutePosition
                ctr = CInt(tmpLine)
                ReportTitleMsg = "Sales Analysis For All Area" & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If (Val(ctr) = 1) Then
                    PmsProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", ReportTitleMsg)
                Else
                    If pmsProcessStatus(PmsProcess, "") Then
                        rs.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                remarks = "Gathering Information....."
            End If
            '*********************************
            strAreasg = rs.Fields("areano").Value
            '*********************************
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, rs.Fields("areaname").Value)
            totalcredit = 0
            ' m7 is the summed gross, and m7Dis is the summed total less product-wise discount.
            ' Both cover parties whose district belongs to this area and whose invoice date falls
            ' within the range.
            If qtype = 1 Then
                strSql = "select sum(gross) as m7,sum(total-prodwisediscount) as m7Dis from (sale left join party on party.pcode=sale.pcode) left join district on district.districtno=party.partydistrict where district.areano in(" & strAreasg & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            Else
                If qtype = 2 Then
                    ' Transfer-outs only count when postinginreport is true.
                    strSql = "select sum(gross) as m7,sum(total-prodwisediscount) as m7Dis from (transferout left join party on party.pcode=transferout.pcode) left join district on district.districtno=party.partydistrict where district.areano in(" & strAreasg & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and postinginreport=true"
                Else
                    Dim strSql1 As String
                    Dim strsql2 As String
                    strSql1 = "select sum(gross) as m71,sum(total-prodwisediscount) as m7Dis1 from (sale left join party on party.pcode=sale.pcode) left join district on district.districtno=party.partydistrict where district.areano in(" & strAreasg & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    strsql2 = "select sum(gross) as m71,sum(total-prodwisediscount) as m7Dis1 from (transferout left join party on party.pcode=transferout.pcode) left join district on district.districtno=party.partydistrict where district.areano in(" & strAreasg & ") and transferout.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and postinginreport=true"
                    ' Each inner query returns one row. The outer SUM adds the sale and transfer
                    ' figures and exposes them under the same m7 and m7Dis names as the
                    ' single-source branches.
                    strSql = "SELECT SUM(M71) AS M7, SUM(M7DIS1) AS M7DIS FROM (" & strSql1 & " UNION ALL " & strsql2 & ") "
                End If
            End If
            rsTemp = Nothing
            rsTemp = New ADODB.Recordset
            rsTemp.Open(strSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            '***********************
            If Not IsDBNull(rsTemp.Fields("m7").Value) Then
                totalcredit = totalcredit + rsTemp.Fields("M7").Value
            End If
            '***********************
            If totalcredit > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(totalcredit, "########0.00"))
                total = total + totalcredit
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(0, "########0.00"))
            End If
            ' The counter is reset so the net figure starts from zero instead of adding onto the
            ' gross one.
            totalcredit = 0
            '***********************
            If Not IsDBNull(rsTemp.Fields("m7Dis").Value) Then
                totalcredit = totalcredit + rsTemp.Fields("m7Dis").Value
            End If
            '***********************
            If totalcredit > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(totalcredit, "########0.00"))
                net = net + totalcredit
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(0, "########0.00"))
            End If
            If Not IsNothing(rsTemp) Then
                If rsTemp.State = 1 Then rsTemp.Close()
                rsTemp = Nothing
            End If

            thisyrs = 0
            '*****************************************************************************************
            strSql = "select sum(amount-lessdiscount) as m7 from (credit LEFT JOIN party ON party.pcode=credit.pcode) LEFT JOIN district ON district.districtno=party.partydistrict WHERE district.areano IN(" & strAreasg & ") AND credit.creditdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            rsTemp = Nothing
            rsTemp = New ADODB.Recordset
            rsTemp.Open(strSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            totalcredit = 0
            '***************************
            If Not IsDBNull(rsTemp.Fields("m7").Value) Then
                totalcredit = rsTemp.Fields("m7").Value
            End If
            '***************************
            If totalcredit <> 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(totalcredit, "########0.00"))
                lastyrs = lastyrs + totalcredit
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(0, "########0.00"))
            End If
            If Not IsNothing(rsTemp) Then
                If rsTemp.State = 1 Then rsTemp.Close()
                rsTemp = Nothing
            End If
            '****************************
            thisyrs = 0
            '*****************************************************************************************
            strSql = "select sum(cramount) as m7 from (moneydetail LEFT JOIN party ON party.pcode=moneydetail.pcode)LEFT JOIN district ON district.districtno=party.partydistrict WHERE district.areano IN(" & strAreasg & ") AND moneydetail.mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            rsTemp = Nothing
            rsTemp = New ADODB.Recordset
            rsTemp.Open(strSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            totalcredit = 0
            '*******************************
            If Not IsDBNull(rsTemp.Fields("m7").Value) Then
                totalcredit = rsTemp.Fields("m7").Value
            End If
            If totalcredit > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(totalcredit, "########0.00"))
                amount = amount + totalcredit
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(0, "########0.00"))
            End If
            If Not IsNothing(rsTemp) Then
                If rsTemp.State = 1 Then rsTemp.Close()
                rsTemp = Nothing
            End If

            ' Str gives the area number a leading space, which the trims remove before it is
            ' embedded. The subquery selects every district of the area, and the outer query
            ' selects every party in those districts.
            strSql = "select party.* from party where partydistrict in (select district.districtno from district where areano=" & LTrim(RTrim(Str(strAreasg))) & ")"
            rsAccount = Nothing
            rsAccount = New ADODB.Recordset
            rsAccount.Open(strSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            totalcredit = 0
            If rsAccount.RecordCount > 0 Then
                rsAccount.MoveFirst()
                Do Until rsAccount.EOF
                    pcode = rsAccount.Fields("pcode").Value
                    '************************************   
                    totalcredit = totalcredit + ReturnBalance(pcode, cdt2, cn, "")
                    '**************************
                    rsAccount.MoveNext()
                Loop
            End If
            If Not IsNothing(rsAccount) Then
                If rsAccount.State = 1 Then rsAccount.Close()
                rsAccount = Nothing
            End If
            '************************************   
            If totalcredit > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(totalcredit, "########0.00"))
                bal = bal + totalcredit
            Else
                myform.MSHFlexGrid1.set_TextMatrix(i, 5, "0.00")
            End If
            ' The grid is grown ahead of the next area so that row i+1 exists before it is
            ' written.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            i = i + 1
            rs.MoveNext()
        Loop
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If
        j = i - 1
        ' The extra row together with i + 1 leaves one blank row between the data and the total.
        ' For example, with 3 areas, rows 1 to 3 hold data, row 4 stays blank, row 5 holds the
        ' total and Rows ends at 7.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        i = i + 1
        ' CellBackColor applies to the current cell, so Row and Col are set first to select each
        ' total cell before it is coloured.
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ' Because i sits two past the last area index, i - 2 equals the number of areas, so 3
        ' areas give the label Total-3.
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "Total-" & LTrim(RTrim(Str(i - 2))))
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(total, "########0.00"))

        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 2, Format(net, "########0.00"))
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 3, Format(lastyrs, "########0.00"))
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(amount, "########0.00"))
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(bal, "########0.00"))
        pmsCloseProcess(PmsProcess)
        ' The log records the form caption and at most the first 200 characters of the title
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        rs = Nothing
        rsAccount = Nothing
        rsTemp = Nothing
        ' A collection is forced after the COM recordset and connection references have been
        ' dropped.
        GC.Collect()
    End Sub
End Class

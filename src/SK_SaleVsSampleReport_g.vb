Imports MSHierarchicalFlexGridLib.AlignmentSettings
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a headquarters-wise grid comparing monthly sale quantities of saleable products with
    ''' the sample quantities issued for their mapped sample product, for each district in P_TPROD1.
    ''' The district list and dates are cleaned first, and each recordset object is reused by
    ''' closing it after every query. On Error Resume Next skips any failing statement and filling
    ''' continues.
    ''' </summary>
    Public Sub SK_SaleVsSampleReport_g(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal h_cdt1 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cn As New ADODB.Connection
        ADOStrcnn = constring
        cn.Open(constring)
        ' NumericIdList keeps only the numeric entries of the district list. The IN clauses below
        ' then receive plain comma-separated numbers.
        P_TPROD1 = NumericIdList(P_TPROD1)
        ' Any # is removed because each date is placed between # delimiters in the SQL below.
        ' Leaving one in would double the delimiter.
        p_Dt1 = p_Dt1.Replace("#", "")
        p_Dt2 = p_Dt2.Replace("#", "")
        '*************Dim Area*************"
        Dim s1, ctr, ctr1 As Integer
        Dim ptr, ptr1, ptr2 As Integer
        Dim dt As Date
        Dim strsql As String
        Dim dpno As Double
        Dim strsale, strsample, prdname, samp, prevsampno As String
        ' asample is a flag. A value of 0 means the current sample group's sample quantities still
        ' need fetching, and it is set to 1 after the group's first product row. asale and
        ' grasample collect the current row's sale and sample sums.
        Dim asample, asale, grasample As Double
        ' brdcriteria is never assigned, so it stays 0, and the sale query keeps only products
        ' with Val(saleableno) > 0.
        Dim brdcriteria As Double
        '************MSHFLEX************
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "SALE VS SAMPLE REPORT HEAD QUARTER WISE"
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(2)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "Product Name")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "Sample Product")
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, flexAlignLeftCenter)
        ' Months start from the first day of cdt1's month, so a mid-month start still gets its
        ' column pair. A range from the 15th of one month to the 10th of the month two later adds
        ' pairs at columns 2 to 7.
        dt = DateSerial(Year(cdt1), Month(cdt1), 1)
        While dt <= cdt2
            s1 = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(s1 + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, s1, UCase(Format(dt, "MMM yy")) & "(SALE)")
            myform.MSHFlexGrid1.set_ColWidth(s1, 1600)
            myform.MSHFlexGrid1.set_ColAlignment(s1, flexAlignRightCenter)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(s1, flexAlignLeftCenter)
            myform.MSHFlexGrid1.set_TextMatrix(0, s1 + 1, "SAMPLE")
            myform.MSHFlexGrid1.set_ColWidth(s1 + 1, 1600)
            myform.MSHFlexGrid1.set_ColAlignment(s1 + 1, flexAlignRightCenter)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(s1 + 1, flexAlignLeftCenter)

            dt = DateAdd("M", 1, dt)
        End While
        ' s1 is now the first column after the month pairs (8 for three months), so the two totals
        ' and the percentage go to 8, 9 and 10.
        s1 = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(s1 + 3)
        myform.MSHFlexGrid1.set_TextMatrix(0, s1, "TOTAL(SALE)")
        myform.MSHFlexGrid1.set_ColWidth(s1, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(s1, flexAlignRightCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s1, flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_TextMatrix(0, s1 + 1, "TOTAL(SAMPLE)")
        myform.MSHFlexGrid1.set_ColWidth(s1 + 1, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(s1 + 1, flexAlignRightCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s1 + 1, flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_TextMatrix(0, s1 + 2, "SALE/SAMPLE(%)")
        myform.MSHFlexGrid1.set_ColWidth(s1 + 2, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(s1 + 2, flexAlignRightCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(s1 + 2, flexAlignLeftCenter)
        '****************************
        '*-----------Dimension for GT---------*
        Dim gtrasale(0 To s1 + 3) As Double
        ' With gtrasale, these arrays span 0 to s1+3, one past the last grid column, because ptr
        ' ends there after each row. rowtotal holds the current sample group's subtotal, gtrasale
        ' the current headquarters' total and gtrsample the grand total.
        Dim gtrsample(0 To s1 + 3) As Double
        Dim rowtotal(0 To s1 + 3) As Double
        '****************************************
        Dim rssq As New ADODB.Recordset
        Dim rssq1 As New ADODB.Recordset
        Dim rspname As New ADODB.Recordset
        Dim rsqty As New ADODB.Recordset

        '**********************************************************************
        '**********************************************************************
        strsql = "Select Distinct District.Districtname As HQR,district.districtno From District " & _
                "WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") "
        ' A static cursor gives a real RecordCount. With no matching district, the body is skipped
        ' and the form is shown with headers only.
        rssq.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If rssq.RecordCount > 0 Then
            rssq.MoveFirst()
            Dim prgstep As String
            Dim prgrecc As Long
            Dim prgpos As Long


            prgrecc = rssq.RecordCount
            ctr1 = 0
            While Not rssq.EOF
                If letterformat = 0 Then
                    ctr = rssq.AbsolutePosition
                    prgpos = ctr
                    prgstep = "Gathering Information....."
                End If
                dpno = rssq.Fields("districtno").Value
                ' The UNION lists products sold to the district's parties in the date range with a
                ' sample mapping, plus saleable products whose mapped sample was issued at this
                ' headquarters in the range. Rows are sorted by product name.
                strsale = ("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno , " & _
                         "Product.saleableno As Sampno,Product.sampleconvfactor As Conv From " & _
                         "(((Product RIGHT JOIN saledetail ON saledetail.pno1=product.pno1)RIGHT JOIN sale " & _
                         "ON SALE.invno=saledetail.invno)RIGHT JOIN party ON party.pcode=SALE.pcode)" & _
                           "WHERE party.partydistrict IN(" & dpno & ") And Val(Product.saleableno) > " & brdcriteria & " And Product.saleable = true AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  ")
                strsample = ("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.saleableno As Sampno," & _
                                  "Product.sampleconvfactor As Conv From " & _
                                  "((Product RIGHT JOIN sampledetail ON Sampledetail.Pno1 = Product.saleableno)" & _
                                  "RIGHT JOIN [sample] ON [sample].invno=sampledetail.invno) WHERE [sample].headqtr IN(" & dpno & ") AND [sample].INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Product.saleable = true ")
                strsql = (strsale & " UNION " & strsample & " ORDER BY product")
                ' rssq1 is closed at the end of each district, which lets the same object be
                ' opened again here.
                rssq1.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' The district name row is added only when the district has products, highlighted
                ' yellow in column 0.
                If rssq1.RecordCount > 0 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ptr1 = ptr1 + 1
                    myform.MSHFlexGrid1.Row = ptr1
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(ptr1, 0, rssq.Fields("hqr").Value)
                    rssq1.MoveFirst()
                End If

                While rssq1.EOF <> True
                    prdname = rssq1.Fields("Prdno").Value
                    samp = rssq1.Fields("SAMPNO").Value
                    ' prevsampno starts as Nothing, which VB string comparison treats as empty, so
                    ' the first product opens a group. A "TOTAL :" subtotal for the previous group
                    ' is written only when ctr1 shows more than one product row in it.
                    If samp <> prevsampno Then
                        If ctr1 > 1 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            ptr1 = ptr1 + 1
                            myform.MSHFlexGrid1.set_TextMatrix(ptr1, 1, "TOTAL :")
                            ' This loop writes every column from 2 to ptr2. The percentage slot
                            ' never receives additions in rowtotal, so it shows 0.00 there.
                            For ptr = 2 To ptr2
                                myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, Format(rowtotal(ptr), "########0.00"))
                                rowtotal(ptr) = 0
                            Next
                        End If
                        strsql = ("select product.pname from product where product.pno1 in (" & samp & ")")
                        rspname.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        ' The sample name is written into column 1 of the next row, which the
                        ' product line below is about to take.
                        myform.MSHFlexGrid1.set_TextMatrix(ptr1 + 1, 1, rspname.Fields("PNAME").Value)

                        ' Resetting asample makes the first product of the new group fetch the
                        ' sample quantities. rspname is closed straight after reading the name so
                        ' it can be reopened for the next group.
                        asample = 0
                        rspname.Close()
                        ctr1 = 0
                        For ptr = 2 To ptr2
                            rowtotal(ptr) = 0
                        Next
                    End If

                    prevsampno = rssq1.Fields("SAMPNO").Value
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ptr1 = ptr1 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(ptr1, 0, rssq1.Fields("Product").Value)
                    ptr = 2
                    dt = DateSerial(Year(cdt1), Month(cdt1), 1)
                    ' ptr walks the row's columns: sale at ptr, then the sample at ptr+1 when
                    ' asample is 0.
                    While dt <= cdt2
                        ' The yyMM literal is built here from dt, so it is compared directly with
                        ' the formatted invoice date. The BETWEEN clause still clips the first and
                        ' last months to p_Dt1..p_Dt2.
                        strsql = ("Select Sum(Saledetail.Quantity) As Qty From " & _
                                  "((Saledetail left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode) " & _
                                   "where party.partydistrict in(" & dpno & ") and saledetail.pno1 in(" & prdname & ")" & _
                                  " and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# " & _
                                  "AND Format(SALE.INVDATE, 'yyMM')='" & Format(dt, "yyMM") & "'")
                        rsqty.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        rsqty.MoveFirst()
                        ' Sum returns one row even with no matches, holding DBNull. Only non-null
                        ' values are added to the row, group, headquarters and grand sums.
                        If rsqty.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, rsqty.Fields("qty").Value)
                            If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                asale = asale + rsqty.Fields("qty").Value
                            End If
                            If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                rowtotal(ptr) = rowtotal(ptr) + rsqty.Fields("qty").Value
                            End If
                            If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                gtrasale(ptr) = gtrasale(ptr) + rsqty.Fields("qty").Value
                            End If
                            If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                gtrsample(ptr) = gtrsample(ptr) + rsqty.Fields("qty").Value
                            End If
                        End If
                        ' rsqty is closed after each query so the same object can serve the next
                        ' sale or sample query.
                        rsqty.Close()
                        ptr = ptr + 1
                        If asample = 0 Then

                            strsql = ("Select Sum(Sampledetail.Quantity) As Qty From " & _
                                     "(Sampledetail left join [sample] on [sample].invno=sampledetail.invno) " & _
                                     "where sampledetail.pno1 in(" & samp & ") and [sample].headqtr in(" & dpno & ") " & _
                                     "and [sample].invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and Format([SAMPLE].INVDATE, 'yyMM')='" & Format(dt, "yyMM") & "' ")
                            rsqty.Open(strsql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            rsqty.MoveFirst()
                            If rsqty.RecordCount > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, rsqty.Fields("qty").Value)
                                If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                    grasample = grasample + rsqty.Fields("qty").Value
                                End If
                                If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                    rowtotal(ptr) = rowtotal(ptr) + rsqty.Fields("qty").Value
                                End If
                                If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                    gtrasale(ptr) = gtrasale(ptr) + rsqty.Fields("qty").Value
                                End If
                                If IsDBNull(rsqty.Fields("qty").Value) = False Then

                                    gtrsample(ptr) = gtrsample(ptr) + rsqty.Fields("qty").Value
                                End If
                            End If
                            rsqty.Close()
                        End If
                        ' ptr advances past the sample column even when asample is 1, so every
                        ' product row keeps the same column positions.
                        ptr = ptr + 1
                        dt = DateAdd("M", 1, dt)
                    End While
                    ' After the months, ptr points at TOTAL(SALE). asale goes there and into all
                    ' three sums, then grasample goes to TOTAL(SAMPLE).
                    asample = 1
                    ctr1 = ctr1 + 1
                    rowtotal(ptr) = rowtotal(ptr) + asale
                    myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, Format(asale, "#######0.00"))
                    gtrasale(ptr) = gtrasale(ptr) + asale
                    gtrsample(ptr) = gtrsample(ptr) + asale
                    ptr = ptr + 1
                    rowtotal(ptr) = rowtotal(ptr) + grasample
                    myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, Format(grasample, "#######0.00"))
                    gtrasale(ptr) = gtrasale(ptr) + grasample
                    gtrsample(ptr) = gtrsample(ptr) + grasample
                    ptr = ptr + 1
                    ' The percentage is grasample / asale * 100; a sale of 200 with samples of 50
                    ' gives 25.00. A zero sale leaves the cell empty.
                    If asale <> 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, Format((grasample / asale * 100), "#######0.00"))
                    End If
                    ptr = ptr + 1
                    asale = 0
                    grasample = 0
                    ' ptr2 keeps the index one past the percentage column (11 for three months) as
                    ' the bound for the totals loops.
                    ptr2 = ptr

                    rssq1.MoveNext()
                End While

                ' The next district is fetched first, then this district's total row is written
                ' from gtrasale, and gtrasale is cleared for the next one.
                rssq.MoveNext()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ptr1 = ptr1 + 1
                myform.MSHFlexGrid1.set_TextMatrix(ptr1, 1, "HQTR TOTAL :")

                For ptr = 2 To ptr2
                    myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, Format(gtrasale(ptr), "########0.00"))
                    gtrasale(ptr) = 0
                Next
                rssq1.Close()
            End While

            ' Two rows are added so a blank line separates the last district total from the grand
            ' total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ptr1 = ptr1 + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ptr1 = ptr1 + 1
            myform.MSHFlexGrid1.Row = ptr1
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ptr1, 1, "GRAND TOTAL :")

            ' gtrsample is never cleared, so this row sums all districts. Each cell is coloured
            ' yellow by moving Col along with ptr.
            For ptr = 2 To ptr2
                myform.MSHFlexGrid1.Row = ptr1
                myform.MSHFlexGrid1.Col = ptr
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(ptr1, ptr, Format(gtrsample(ptr), "########0.00"))
            Next
        End If

        ' The form is shown at the end whatever letterformat holds.
        myform.Show()
        rssq.Close()
        cn.Close()
        Exit Sub
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub

    ''' <summary>
    ''' Splits ids on commas and keeps each entry that parses as a number, written back in invariant
    ''' form. For example "12, 7a, 3.0" becomes "12,3". Input with no numeric entry, including an
    ''' empty string, yields an empty string.
    ''' </summary>
    Private Function NumericIdList(ByVal ids As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each item As String In CStr(ids).Split(","c)
            Dim n As Double
            ' The invariant culture fixes "." as the decimal mark, so a parsed value is never
            ' written with a comma that would add an extra entry to the IN list.
            If Double.TryParse(item.Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, n) Then
                parts.Add(n.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", parts.ToArray())
    End Function


End Class

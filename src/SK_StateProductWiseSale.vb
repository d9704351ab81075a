#Region "State/Product Wise Sale Report"

Partial Public Class PmsMGTReportNet4
    Sub SK_StateProductWiseSale(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement is skipped and the next one runs, so a failed open or query does
        ' not stop the report.
        On Error Resume Next

        Dim g As New clsPmsErrorLog

        Dim f, sql, SqlTxt1, SqlTxt2, SqlTxt3, ProcessMsg, Period_St, PrvState, PrvArea, PrvHQR As String
        Dim NosInvoice As Integer
        ' StateTpqty counts records in the current HQR, HqrTpqty counts HQRs in the current area,
        ' AreaTpqty counts areas in the current state, and Io_Tpqty counts states; each total row
        ' below is written only when its counter is above 1.
        Dim StateTpqty, Prvqty, HqrTpqty, AreaTpqty, Io_Tpqty As Double
        Dim StateNm, AreaNm, HQRNm, prod, repnm, Partyname As String
        Dim PrvProd, MRP, prvrate As String
        Dim Io_Frm1, Io_Frm2, Io_To1, Io_To2 As Double
        ' Four sums are kept per level, in the order qty, free, replacement, amount: HQR level in
        ' I_Tot_Qty, I_Tot_Free, I_Tot_Rpl, I_Tot_Amt; area level in I_Tot_Tem_Dr, I_Tot_Pri_Dr,
        ' I_Tot_Cal1, I_Tot_Cal2; state level in Io_Frm2, Io_To1, Io_To2, I_Tot_Dr; grand level in
        ' I_No_Of_Pri_Pline, I_No_Of_Pline, Io_Frm1, I_Tot_Cal3.
        Dim I_Tot_Tem_Dr, I_Tot_Pri_Dr, I_No_Of_Pline, I_No_Of_Pri_Pline, I_Tot_Cal1, I_Tot_Cal2, I_Tot_Cal3, I_Tot_Dr, I_Tot_Qty, I_Tot_Free, I_Tot_Rpl, I_Tot_Amt As Double

        Dim d_free, d_rpl As Double

        Dim db As ADODB.Connection
        Dim myfrm
        db = New ADODB.Connection
        ADOStrcnn = constring
        db.Open(constring, "", "", -1)

        ' P_TPROD1 goes straight into the IN lists of the queries, so it has to be a comma list of
        ' state numbers such as 5,9.
        f = P_TPROD1

        Dim r1 As Integer
        Dim intProcessValue, intProcessRefno As Integer
        myfrm = myform

        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim Rs4 As New ADODB.Recordset

        myfrm.MSHFlexGrid1.Clear()
        ' Two rows give the header at row 0 and one empty row 1; the five columns are product,
        ' qty, free, replacement and amount, with the four figures right-aligned (7).
        myfrm.MSHFlexGrid1.Rows = 2
        myfrm.MSHFlexGrid1.set_Cols(5)
        myfrm.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        myfrm.MSHFlexGrid1.set_ColWidth(0, 4500)
        myfrm.MSHFlexGrid1.set_ColAlignment(0, 1)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myfrm.MSHFlexGrid1.set_TextMatrix(0, 1, "QTY")
        myfrm.MSHFlexGrid1.set_ColWidth(1, 1000)
        myfrm.MSHFlexGrid1.set_ColAlignment(1, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myfrm.MSHFlexGrid1.set_TextMatrix(0, 2, "FREE")
        myfrm.MSHFlexGrid1.set_ColWidth(2, 1000)
        myfrm.MSHFlexGrid1.set_ColAlignment(2, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myfrm.MSHFlexGrid1.set_TextMatrix(0, 3, "REPL")
        myfrm.MSHFlexGrid1.set_ColWidth(3, 1000)
        myfrm.MSHFlexGrid1.set_ColAlignment(3, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myfrm.MSHFlexGrid1.set_TextMatrix(0, 4, "AMOUNT")
        myfrm.MSHFlexGrid1.set_ColWidth(4, 1500)
        myfrm.MSHFlexGrid1.set_ColAlignment(4, 7)
        myfrm.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
        ' r1 starts at 1, the last existing row, which the blank-row step before the first state
        ' head relies on to leave the row count at 2.
        r1 = myfrm.MSHFlexGrid1.Rows - 1

        ' SqlTxt1 reads sale lines whose sale pcode is 0, with no date or state filter, and is
        ' part of every query built below; its LEFT JOINs keep lines whose party, district, area,
        ' state or product is missing, and those names come back null.
        SqlTxt1 = "SELECT state.statename As State, area.areaname As Area, " & _
                  "district.districtname As HQR, product.pname As Product, " & _
                  "Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, " & _
                  "Sum(saledetail.repqty) AS Rpl, Sum(saledetail.Quantity*Saledetail.rate-Saledetail.discount) AS Amt " & _
                  " FROM (((((sale " & _
                  "LEFT JOIN party ON sale.pcode = party.pcode) " & _
                  "LEFT JOIN district ON party.partydistrict = district.districtno) " & _
                  "LEFT JOIN area ON district.areano = area.areano) " & _
                  "LEFT JOIN state ON area.stateno = state.stateno) " & _
                  "INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                  "LEFT JOIN product ON saledetail.pno1 = product.pno1 " & _
                  "Where Sale.pcode = (0) " & _
                  "GROUP BY state.statename, area.areaname, district.districtname, product.pname"

        ' Each group sums quantity, free quantity, replacement quantity and amount, where each
        ' line's amount is quantity times rate less discount: 10 at 5 with discount 2 gives 48.
        ' The filter on State.Stateno drops lines that reach no state.
        SqlTxt2 = "SELECT state.statename As State, area.areaname As Area, " & _
                  "district.districtname As HQR, product.pname As Product, " & _
                  "Sum(saledetail.quantity) AS Qty, Sum(saledetail.freequantity) AS Free, " & _
                  "Sum(saledetail.repqty) AS Rpl, Sum(saledetail.Quantity*Saledetail.rate-Saledetail.discount) AS Amt " & _
                  " FROM (((((sale " & _
                  "LEFT JOIN party ON sale.pcode = party.pcode) " & _
                  "LEFT JOIN district ON party.partydistrict = district.districtno) " & _
                  "LEFT JOIN area ON district.areano = area.areano) " & _
                  "LEFT JOIN state ON area.stateno = state.stateno) " & _
                  "INNER JOIN saledetail ON sale.invno = saledetail.invno) " & _
                  "LEFT JOIN product ON saledetail.pno1 = product.pno1 " & _
                  "Where Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And State.Stateno In (" & f & ") " & _
                  "GROUP BY state.statename, area.areaname, district.districtname, product.pname"

        ' SqlTxt3 is the same grouping over Transferout and Transferoutdetail; in SqlTxt2 and
        ' SqlTxt3, p_Dt1 and p_Dt2 sit between # marks as date literals, so they must be text the
        ' database reads as dates.
        SqlTxt3 = "SELECT state.statename As State, area.areaname As Area, " & _
                  "district.districtname As HQR, product.pname As Product, " & _
                  "Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.freequantity) AS Free, " & _
                  "Sum(Transferoutdetail.repqty) AS Rpl, Sum(Transferoutdetail.Quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amt " & _
                  " FROM (((((Transferout " & _
                  "LEFT JOIN party ON Transferout.pcode = party.pcode) " & _
                  "LEFT JOIN district ON party.partydistrict = district.districtno) " & _
                  "LEFT JOIN area ON district.areano = area.areano) " & _
                  "LEFT JOIN state ON area.stateno = state.stateno) " & _
                  "INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno) " & _
                  "LEFT JOIN product ON Transferoutdetail.pno1 = product.pno1 " & _
                  "Where Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# And State.Stateno In (" & f & ") " & _
                  "GROUP BY state.statename, area.areaname, district.districtname, product.pname"

        ' P_RTYPE 1 adds sales, 2 transfers out and 3 both to SqlTxt1; any other value leaves sql
        ' empty.
        If P_RTYPE = 1 Then
            sql = SqlTxt1 & " UNION ALL " & SqlTxt2 & ""
        ElseIf P_RTYPE = 2 Then
            sql = SqlTxt1 & " UNION ALL " & SqlTxt3 & ""
        ElseIf P_RTYPE = 3 Then
            sql = SqlTxt1 & " UNION ALL " & SqlTxt2 & " UNION ALL " & SqlTxt3 & ""
        End If

        ' Sorting by state, area, HQR and product keeps each group's records together and puts the
        ' same product of one HQR from different parts of the union next to each other, which the
        ' row merging below needs.
        rs.Open(sql & " Order By State,Area,HQR,Product", db, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockUnspecified, -1)

        ' With no records, the loop and all totals are skipped, and only the header and the empty
        ' row remain when the form is shown.
        If Not rs.EOF Then

            ' Example: records (S1,A1,H1,P1), (S1,A1,H1,P2), (S1,A1,H2,P1), (S1,A2,H3,P1) give a
            ' state head, area A1, HQR H1, P1, P2, HQR TOTAL, HQR H2, P1, AREA TOTAL (two HQRs;
            ' H2's single record gets no HQR total), area A2, HQR H3, P1, and after the loop a
            ' STATE TOTAL (two areas) but no grand total (one state).
            While Not rs.EOF
                ' The record position drives the progress box: position 1 opens it, and at every
                ' later record a True from pmsProcessStatus closes the connection and leaves with
                ' the grid unfinished.
                NosInvoice = rs.AbsolutePosition
                intProcessRefno = NosInvoice

                ProcessMsg = "State/Product Wise Sale Report From " & cdt1 & " To " & cdt2

                If Val(intProcessRefno) = 1 Then
                    intProcessValue = pmsSetProcess("Please Wait !!! Preparing Report.....", ProcessMsg)
                Else
                    If pmsProcessStatus(intProcessValue, "") = True Then
                        db.Close()
                        Exit Sub
                    End If
                End If

                Period_St = "Gathering Information....."

                ' A null state is shown as BLANK STATE, and the same text goes into PrvState, so
                ' null-state records form one group; area, HQR and product nulls are handled the
                ' same way.
                If Not IsDBNull(rs.Fields("State").Value) Then
                    StateNm = rs.Fields("State").Value
                Else
                    StateNm = "BLANK STATE"
                End If

                ' A new state first closes the open HQR, area and state groups, each only if its
                ' counter is above 1, then writes a yellow state head.
                If StateNm <> PrvState Then
                    If StateTpqty > 1 Then
                        r1 = myfrm.MSHFlexGrid1.Rows
                        myfrm.MSHFlexGrid1.Rows = r1 + 1
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "HQR TOTAL")
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_Tot_Qty), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_Tot_Free), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(I_Tot_Rpl), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Amt), "########0.00"))
                    End If
                    If HqrTpqty > 1 Then
                        r1 = myfrm.MSHFlexGrid1.Rows
                        myfrm.MSHFlexGrid1.Rows = r1 + 1
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "AREA TOTAL")
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_Tot_Tem_Dr), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_Tot_Pri_Dr), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(I_Tot_Cal1), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Cal2), "########0.00"))
                    End If
                    If AreaTpqty > 1 Then
                        r1 = myfrm.MSHFlexGrid1.Rows
                        myfrm.MSHFlexGrid1.Rows = r1 + 1
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "STATE TOTAL")
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(Io_Frm2), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(Io_To1), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(Io_To2), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Dr), "########0.00"))
                    End If
                    ' When a state total was just written, r1 moves to the row count and Rows = r1
                    ' + 1 leaves one blank row before the next state head; otherwise r1 is the
                    ' last row already written, so the count stays as it is, and on the first
                    ' state, with r1 at 1, it stays 2.
                    If AreaTpqty > 1 Then
                        r1 = myfrm.MSHFlexGrid1.Rows
                    End If
                    myfrm.MSHFlexGrid1.Rows = r1 + 1

                    r1 = myfrm.MSHFlexGrid1.Rows
                    myfrm.MSHFlexGrid1.Rows = r1 + 1

                    myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "STATE:" & StateNm)

                    myfrm.MSHFlexGrid1.Row = r1
                    myfrm.MSHFlexGrid1.Col = 0
                    myfrm.MSHFlexGrid1.CellBackColor = Color.Yellow

                    ' Every counter and every HQR, area and state sum restarts for the new state;
                    ' PrvArea and PrvHQR are cleared so the area and HQR heads are written again
                    ' even when a name repeats from the previous state.
                    StateTpqty = 0
                    Prvqty = 0
                    HqrTpqty = 0
                    AreaTpqty = 0
                    ' Io_Tpqty is never reset, so it ends as the number of states seen and decides
                    ' whether the grand total is written.
                    Io_Tpqty = Io_Tpqty + 1
                    AreaNm = ""
                    PrvArea = ""
                    HQRNm = ""
                    PrvHQR = ""
                    MRP = ""
                    prvrate = ""
                    I_Tot_Qty = 0
                    I_Tot_Free = 0
                    I_Tot_Rpl = 0
                    I_Tot_Amt = 0
                    I_Tot_Tem_Dr = 0
                    I_Tot_Pri_Dr = 0
                    I_Tot_Cal1 = 0
                    I_Tot_Cal2 = 0
                    Io_Frm2 = 0
                    Io_To1 = 0
                    Io_To2 = 0
                    I_Tot_Dr = 0

                End If

                If Not IsDBNull(rs.Fields("State").Value) Then
                    PrvState = rs.Fields("State").Value
                Else
                    PrvState = "BLANK STATE"
                End If


                '++++++++++++++++++ START OF AREAWISE TOTAL +++++++++++++++++++++++++
                ''--------------------------------------------------------------

                If Not IsDBNull(rs.Fields("area").Value) Then
                    AreaNm = rs.Fields("area").Value
                Else
                    AreaNm = "BLANK AREA"
                End If

                ' A new area closes the open HQR and area groups, but not the state, and writes a
                ' bold area head.
                If AreaNm <> PrvArea Then
                    If StateTpqty > 1 Then
                        r1 = myfrm.MSHFlexGrid1.Rows
                        myfrm.MSHFlexGrid1.Rows = r1 + 1
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "HQR TOTAL")
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_Tot_Qty), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_Tot_Free), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(I_Tot_Rpl), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Amt), "########0.00"))
                    End If
                    If HqrTpqty > 1 Then
                        r1 = myfrm.MSHFlexGrid1.Rows
                        myfrm.MSHFlexGrid1.Rows = r1 + 1
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "AREA TOTAL")
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_Tot_Tem_Dr), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_Tot_Pri_Dr), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(I_Tot_Cal1), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Cal2), "########0.00"))
                    End If
                    r1 = myfrm.MSHFlexGrid1.Rows
                    myfrm.MSHFlexGrid1.Rows = r1 + 1

                    myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "AREA :" & AreaNm)

                    myfrm.MSHFlexGrid1.Row = r1
                    myfrm.MSHFlexGrid1.Col = 0
                    myfrm.MSHFlexGrid1.CellFontBold = True

                    ' Zeroing StateTpqty and HqrTpqty here means the HQR branch that follows on
                    ' the same record finds nothing to close and writes no second HQR total.
                    StateTpqty = 0
                    Prvqty = 0
                    HqrTpqty = 0
                    AreaTpqty = AreaTpqty + 1
                    HQRNm = ""
                    PrvHQR = ""
                    MRP = ""
                    prvrate = ""
                    I_Tot_Qty = 0
                    I_Tot_Free = 0
                    I_Tot_Rpl = 0
                    I_Tot_Amt = 0
                    I_Tot_Tem_Dr = 0
                    I_Tot_Pri_Dr = 0
                    I_Tot_Cal1 = 0
                    I_Tot_Cal2 = 0

                End If


                '++++++++++++++++++ END OF AREAWISE TOTAL ++++++++++++++++++++++++++++++++
                ''--------------------------------------------------------------


                '++++++++++++++++++ START OF HQRWISE TOTAL +++++++++++++++++++++++++
                ''--------------------------------------------------------------

                If Not IsDBNull(rs.Fields("area").Value) Then
                    PrvArea = rs.Fields("area").Value
                Else
                    PrvArea = "BLANK AREA"
                End If

                If Not IsDBNull(rs.Fields("hqr").Value) Then
                    HQRNm = rs.Fields("hqr").Value
                Else
                    HQRNm = "BLANK HQR"
                End If

                ' A new HQR closes only the open HQR group, then writes a bold HQR head and zeroes
                ' the HQR sums.
                If HQRNm <> PrvHQR Then

                    If StateTpqty > 1 Then
                        r1 = myfrm.MSHFlexGrid1.Rows
                        myfrm.MSHFlexGrid1.Rows = r1 + 1
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "HQR TOTAL")
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_Tot_Qty), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_Tot_Free), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(I_Tot_Rpl), "########0.0###"))
                        myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Amt), "########0.00"))
                    End If

                    r1 = myfrm.MSHFlexGrid1.Rows
                    myfrm.MSHFlexGrid1.Rows = r1 + 1

                    myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "HQR :" & HQRNm)

                    myfrm.MSHFlexGrid1.Row = r1
                    myfrm.MSHFlexGrid1.Col = 0
                    myfrm.MSHFlexGrid1.CellFontBold = True

                    ' StateTpqty at zero also forces the next product onto a new row, even when it
                    ' has the same name as the last product of the previous HQR.
                    StateTpqty = 0
                    Prvqty = 0
                    HqrTpqty = HqrTpqty + 1
                    MRP = ""
                    prvrate = ""
                    I_Tot_Qty = 0
                    I_Tot_Free = 0
                    I_Tot_Rpl = 0
                    I_Tot_Amt = 0

                End If

                If Not IsDBNull(rs.Fields("hqr").Value) Then
                    PrvHQR = rs.Fields("hqr").Value
                Else
                    PrvHQR = "BLANK HQR"
                End If

                If Not IsDBNull(rs.Fields("product").Value) Then
                    prod = rs.Fields("product").Value
                Else
                    prod = "BLANK PRODUCT"
                End If

                ' A record whose product matches the previous one within the same HQR reuses row
                ' r1, so its figures are added to that row; otherwise a new row is taken at the
                ' end. Setting Rows to r1 + 1 leaves the count unchanged when the row is reused.
                If prod <> PrvProd OrElse StateTpqty = 0 Then
                    r1 = myfrm.MSHFlexGrid1.Rows
                End If

                myfrm.MSHFlexGrid1.Rows = r1 + 1
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, prod)

                ' StateTpqty counts records, not rows, so two merged records of one product still
                ' count as two and bring an HQR total.
                StateTpqty = StateTpqty + 1
                PrvProd = prod
                ' Null figures become 0; repnm carries the quantity and Partyname the amount, and
                ' both are read through Val below.
                If Not IsDBNull(rs.Fields("qty").Value) Then
                    repnm = rs.Fields("qty").Value
                Else
                    repnm = 0
                End If
                If Not IsDBNull(rs.Fields("free").Value) Then
                    d_free = rs.Fields("free").Value
                Else
                    d_free = 0
                End If
                If Not IsDBNull(rs.Fields("rpl").Value) Then
                    d_rpl = rs.Fields("rpl").Value
                Else
                    d_rpl = 0
                End If

                If Not IsDBNull(rs.Fields("amt").Value) Then
                    Partyname = rs.Fields("amt").Value
                Else
                    Partyname = 0
                End If

                ' The cell's current value is added to and rewritten with up to four decimals: an
                ' empty cell counts as 0, 10.0 plus 2.5 shows 12.5, and 3 shows 3.0.
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 1)) + Val(repnm))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 1)), "########0.0###"))
                ' Each quantity goes into the HQR, area, state and grand sums at once; free,
                ' replacement and amount below follow the same pattern.
                I_Tot_Qty = Val(I_Tot_Qty) + Val(repnm)
                I_Tot_Tem_Dr = Val(I_Tot_Tem_Dr) + Val(repnm)
                Io_Frm2 = Val(Io_Frm2) + Val(repnm)
                I_No_Of_Pri_Pline = Val(I_No_Of_Pri_Pline) + Val(repnm)

                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 2)) + Val(d_free))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 2)), "########0.0###"))
                I_Tot_Free = Val(I_Tot_Free) + Val(d_free)
                I_Tot_Pri_Dr = Val(I_Tot_Pri_Dr) + Val(d_free)
                Io_To1 = Val(Io_To1) + Val(d_free)
                I_No_Of_Pline = Val(I_No_Of_Pline) + Val(d_free)

                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 3)) + Val(d_rpl))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 3)), "########0.0###"))
                I_Tot_Rpl = Val(I_Tot_Rpl) + Val(d_rpl)
                I_Tot_Cal1 = Val(I_Tot_Cal1) + Val(d_rpl)
                Io_To2 = Val(Io_To2) + Val(d_rpl)
                Io_Frm1 = Val(Io_Frm1) + Val(d_rpl)

                ' Amounts keep exactly two decimals, so 48 shows as 48.00.
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 4)) + Val(Partyname))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(myfrm.MSHFlexGrid1.get_TextMatrix(r1, 4)), "########0.00"))
                I_Tot_Amt = Val(I_Tot_Amt) + Val(Partyname)
                I_Tot_Cal2 = Val(I_Tot_Cal2) + Val(Partyname)
                I_Tot_Dr = Val(I_Tot_Dr) + Val(Partyname)
                I_Tot_Cal3 = Val(I_Tot_Cal3) + Val(Partyname)

                Prvqty = Prvqty + 1
                '++++++++++++++++++ END OF HQRWISE TOTAL ++++++++++++++++++++++++++++++++
                ''--------------------------------------------------------------

                rs.MoveNext()

            End While


            'HQRWISE TOTAL
            If StateTpqty > 1 Then
                ' After the last record, the open HQR, area and state groups are closed under the
                ' same above-1 rules as inside the loop.
                r1 = myfrm.MSHFlexGrid1.Rows
                myfrm.MSHFlexGrid1.Rows = r1 + 1
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "HQR TOTAL")
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_Tot_Qty), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_Tot_Free), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(I_Tot_Rpl), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Amt), "########0.00"))
            End If

            'AREAWISE TOTAL
            If HqrTpqty > 1 Then
                r1 = myfrm.MSHFlexGrid1.Rows
                myfrm.MSHFlexGrid1.Rows = r1 + 1
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "AREA TOTAL")
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_Tot_Tem_Dr), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_Tot_Pri_Dr), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(I_Tot_Cal1), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Cal2), "########0.00"))
            End If

            'STATEWISE TOTAL
            If AreaTpqty > 1 Then
                r1 = myfrm.MSHFlexGrid1.Rows
                myfrm.MSHFlexGrid1.Rows = r1 + 1
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "STATE TOTAL")
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(Io_Frm2), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(Io_To1), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(Io_To2), "########0.0###"))
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Dr), "########0.00"))
            End If

            'GRANDTOTAL
            If Io_Tpqty > 1 Then
                ' A blank row separates the grand total, which is written only when more than one
                ' state was seen.
                r1 = myfrm.MSHFlexGrid1.Rows
                myfrm.MSHFlexGrid1.Rows = r1 + 1
                r1 = myfrm.MSHFlexGrid1.Rows
                myfrm.MSHFlexGrid1.Rows = r1 + 1

                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 0, "GRAND TOTAL")

                myfrm.MSHFlexGrid1.Row = r1
                myfrm.MSHFlexGrid1.Col = 0
                myfrm.MSHFlexGrid1.CellBackColor = Color.Yellow

                ' The grand sums are never reset, so they hold the whole report; each of the five
                ' cells is shaded yellow.
                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 1, Format(Val(I_No_Of_Pri_Pline), "########0.0###"))
                myfrm.MSHFlexGrid1.Row = r1
                myfrm.MSHFlexGrid1.Col = 1
                myfrm.MSHFlexGrid1.CellBackColor = Color.Yellow

                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 2, Format(Val(I_No_Of_Pline), "########0.0###"))
                myfrm.MSHFlexGrid1.Row = r1
                myfrm.MSHFlexGrid1.Col = 2
                myfrm.MSHFlexGrid1.CellBackColor = Color.Yellow

                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 3, Format(Val(Io_Frm1), "########0.0###"))
                myfrm.MSHFlexGrid1.Row = r1
                myfrm.MSHFlexGrid1.Col = 3
                myfrm.MSHFlexGrid1.CellBackColor = Color.Yellow

                myfrm.MSHFlexGrid1.set_TextMatrix(r1, 4, Format(Val(I_Tot_Cal3), "########0.00"))
                myfrm.MSHFlexGrid1.Row = r1
                myfrm.MSHFlexGrid1.Col = 4
                myfrm.MSHFlexGrid1.CellBackColor = Color.Yellow

            End If

        End If

        ' One empty row is added at the end, row 0 is kept fixed as the header, and the current
        ' cell is put at the top left.
        myfrm.MSHFlexGrid1.Rows = myfrm.MSHFlexGrid1.Rows + 1
        myfrm.MSHFlexGrid1.FixedRows = 1
        myfrm.MSHFlexGrid1.Row = 1
        myfrm.MSHFlexGrid1.Col = 0
        ' The heading is set after the grid is filled, with both dates as day/month/year.
        myfrm.Label3.Font = New Drawing.Font(myfrm.Label3.Font.name.ToString, myfrm.Label3.Font.size, Drawing.FontStyle.Bold)
        myfrm.Label3.Text = "State/Product Wise Sale Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myfrm.Text = "State/Product Wise Sale Report"
        ' The form is shown whatever letterformat is.
        myfrm.Show()

        ' The user log gets the form title and up to the first 200 characters of the heading.
        WriteUserlog(myfrm.Text, Mid(myfrm.Label3.Text, 1, 200), constring, LoginOperator)

        ' When no record was read, intProcessValue is still 0 here.
        pmsCloseProcess(intProcessValue)

        myfrm = Nothing
        db.Close()

    End Sub

End Class

#End Region

Imports System.Drawing.Font
Imports System.Drawing.FontStyle
Imports System.Drawing.Color
Imports System.Math

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds the same bill-wise grid as MsrReport from the same arguments, with some differences.
    ''' Columns 0 and 1 are fixed, and one recordset object is reopened for every share lookup. The
    ''' total label is not coloured and no user log entry is written. A query is set only when
    ''' P_RTYPE is 1, 2 or 3.
    ''' </summary>
    Sub MsrReport_g(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Each failing statement is skipped and execution continues with the next one, so missing
        ' values leave cells blank.
        On Error Resume Next

        Dim SQLQuery, lrow, lrow3, lrow4, lrow5, lCaption, lttotal, Pname, Cname, gRow, garr, lrowCNT, ttvalue, gRow1 As Object, pID, pID3 As Object
        Dim cn As New ADODB.Connection
        ' The connection string is also copied into the class member ADOStrcnn before the
        ' connection opens.
        ADOStrcnn = constring
        cn.Open(constring)
        ' Each variable declared with As New gets its own Recordset. This lets rs2 be opened and
        ' closed once per invoice while rs and rs5 stay open.
        Dim rs, rs2, rs4, rs5 As New ADODB.Recordset
        Dim costperunit, ltotalprofit, ltotalmoney, ltotalcomm, ltotalbal, lrecover, ltotalunit, msrcode, lmsrno As Double
        Dim i As Integer
        Dim lhead() As String
        ' lhead(n) holds the heading for grid column n - 1; index 0 is not filled.
        ReDim lhead(10)

        ' Type 3 joins both sources with UNION, which removes duplicate rows. Types 1 and 2 use
        ' DISTINCT for the same purpose, because a party with several share details in the
        ' invoice's month matches each invoice more than once.
        If P_RTYPE = 3 Then
            SQLQuery = "SELECT type, invno, invdate, total, prodwisetax, prodwisediscount, cashdiscount, total, sale.pcode, party.pname, district.districtname FROM (((sale LEFT JOIN party ON party.pcode = sale.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=SALE.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(SALE.INVDaTE,'MMM yy')  " & _
            "union " & _
            "select type,invno,invdate,total,prodwisetax,prodwisediscount,cashdiscount,total,transferout.pcode,party.pname, district.districtname  from (((TRANSFEROUT LEFT JOIN party ON party.pcode = TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=TRANSFEROUT.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(TRANSFEROUT.INVDaTE,'MMM yy') order by invno,invdate"
        ElseIf P_RTYPE = 1 Then
            SQLQuery = "SELECT DISTINCT type, invno, invdate, total, prodwisetax, prodwisediscount, cashdiscount, total, sale.pcode, party.pname, district.districtname FROM (((sale LEFT JOIN party ON party.pcode = sale.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=SALE.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(SALE.INVDaTE,'MMM yy') order by invno,invdate"
        ElseIf P_RTYPE = 2 Then
            SQLQuery = "select distinct type,invno,invdate,total,prodwisetax,prodwisediscount,cashdiscount,total,transferout.pcode,party.pname, district.districtname  from  (((TRANSFEROUT LEFT JOIN party ON party.pcode = TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=TRANSFEROUT.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(TRANSFEROUT.INVDaTE,'MMM yy') order by invno,invdate"
        End If
        ' The static cursor supplies the RecordCount and AbsolutePosition used below.
        rs.Open(SQLQuery, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        SQLQuery = "select salereportword, toutreportword from parameter"
        rs5.Open(SQLQuery, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Four rows to start and one more per invoice, so after n invoices the grid has n + 4 rows
        ' and the total row at n + 2 still fits.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(10)
        ' Freezing the first two columns keeps invoice number and date in view while the amount
        ' columns scroll.
        myform.MSHFlexGrid1.FixedCols = 2
        If rs.RecordCount > 0 Then rs.MoveFirst()

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Bill Wise MSR Wise Sale Report"
        myform.Label3.Text = "Bill Wise MSR Wise Sale Report  From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        lhead(1) = "INV. NO."
        lhead(2) = "INV. DATE"
        lhead(3) = "PARTY NAME"
        lhead(4) = "CITY"
        lhead(5) = "SALE AMT."
        lhead(6) = "TAX. AMT."
        lhead(7) = "DIS. AMT."
        lhead(8) = "CASH DIS."
        lhead(9) = "NET AMT."
        lhead(10) = "SHARE AMT."
        '======================================
        For i = 0 To 9
            myform.MSHFlexGrid1.set_TextMatrix(0, i, lhead(i + 1))
        Next i
        '======================================
        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)

        ' Only body alignment is set for the text columns, whereas columns 4 to 9 are
        ' right-centred (7) in body and header cells alike.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        '=================================================================
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        '=================================================================
        gRow = 1
        i = 0
        ' Six running sums, one per amount column, written to the total row after the loop.
        Dim lNtotalsale, lNtotaltax, lNtotaldis, lNtotalcashdis, lNgranttotal, lNtotalshare
        lNtotalsale = 0
        lNtotaltax = 0
        lNtotaldis = 0
        lNtotalcashdis = 0
        lNgranttotal = 0
        lNtotalshare = 0
        Dim ms_Legend As String
        Dim lrecordcount As Long
        lrecordcount = rs.RecordCount
        While Not rs.EOF
            If letterformat = 0 Then
                Dim pBverp As Object
                ' Progress opens on the first record, where AbsolutePosition is 1, and later
                ' records check for cancel; both happen only when letterformat is 0.
                pBverp = rs.AbsolutePosition
                Dim pBstr
                Dim plg As Long
                plg = pBverp
                ' The dates are joined in their default text form, with no space after the title.
                pBstr = "Bill Wise MSR Wise Sale Report" & cdt1 & " To " & cdt2
                If Val(plg) = 1 Then
                    pID = pmsSetProcess("Please Wait !!! Preparing Report.....", pBstr)
                Else
                    ' On cancel only the connection is closed before leaving. The grid keeps the
                    ' rows written so far and gets no total row.
                    If pmsProcessStatus(pID, "") Then cn.Close() : Exit Sub
                End If
                ms_Legend = "Gathering Information....."
            End If
            ' Column 0 is the parameter prefix for SALE or TOUT, then " - " and the invoice number
            ' without leading spaces. Other types leave the cell empty.
            If rs("type").Value = "SALE" Then
                myform.MSHFlexGrid1.set_TextMatrix(gRow, 0, rs5("salereportword").Value + " - " + LTrim(rs("invno").Value))
            ElseIf rs("type").Value = "TOUT" Then
                myform.MSHFlexGrid1.set_TextMatrix(gRow, 0, rs5("toutreportword").Value + " - " + LTrim(rs("invno").Value))
            End If
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 1, Format(rs("invdate").Value, "dd/MM/yy"))
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 2, rs("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 3, rs("districtname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 4, Format(rs("total").Value, "#######0.00"))
            lNtotalsale = lNtotalsale + rs("total").Value
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 5, Format(rs("prodwisetax").Value, "#######0.00"))
            lNtotaltax = lNtotaltax + rs("prodwisetax").Value
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 6, Format(rs("prodwisediscount").Value, "#######0.00"))
            lNtotaldis = lNtotaldis + rs("prodwisediscount").Value
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 7, Format(rs("cashdiscount").Value, "#######0.00"))
            lNtotalcashdis = lNtotalcashdis + rs("cashdiscount").Value
            Dim lNnet, lcode
            ' Net amount is total less product and cash discount, with tax included: 1000 - 50 -
            ' 20 gives 930.
            lNnet = rs("total").Value - rs("prodwisediscount").Value - rs("cashdiscount").Value
            lcode = rs("pcode").Value
            ' Sums msrper over the selected representatives' share details for this party in the
            ' invoice's month and two-digit year.
            SQLQuery = "select sum(msrper) as msrper from partysharedetail where msrno in ( " & msrn & " ) and partycode in ( " & lcode & " ) and sno in (select partyshare.sno from partyshare where format(sdate,'MMM yy') = '" & Format(rs("invdate").Value, "MMM yy") & "' )"

            ' rs2 is opened here and closed once the share is written, so the same object is free
            ' for the next invoice.
            rs2.Open(SQLQuery, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 8, Format(lNnet, "########0.00"))
            lNgranttotal = lNgranttotal + lNnet
            ' Share is the summed percentage of the net: 15 / 100 * 930 gives 139.50, which is
            ' also added to lNtotalshare.
            myform.MSHFlexGrid1.set_TextMatrix(gRow, 9, Format(((rs2("msrper").Value) / 100) * lNnet, "########0.00"))
            lNtotalshare = lNtotalshare + ((rs2("msrper").Value) / 100) * lNnet
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            rs2.Close()
            gRow = gRow + 1
            i = i + 1
            rs.MoveNext()
        End While
        rs.Close()
        ' Skips one row, so with 3 invoices the totals land in row 5 and row 4 stays blank.
        gRow = gRow + 1
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 0, "G TOTAL")
        ' Str gives the invoice count a leading space when it is non-negative.
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 1, Str(i))
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 4, Format(lNtotalsale, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 5, Format(lNtotaltax, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 6, Format(lNtotaldis, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 7, Format(lNtotalcashdis, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 8, Format(lNgranttotal, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(gRow, 9, Format(lNtotalshare, "########0.00"))

        ' pID is only set when letterformat is 0, because the progress window opens only then.
        Call pmsCloseProcess(pID)
        rs5.Close()
        cn.Close()
        ' Exit Sub keeps the normal path from running into the Err_Sub block.
        Exit Sub
Err_Sub:
        MsgBox(Err.Description + " " + CStr(Err.Number))
        Resume Next
    End Sub

End Class

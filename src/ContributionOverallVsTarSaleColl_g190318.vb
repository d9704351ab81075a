Imports ADODB
Imports System.Data.OleDb
Imports System.Drawing.Printing
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Fills the form's grid with a contribution report for one date range: three overall total
    ''' rows (target, sales, collection), then one row per district with its target, sales and
    ''' collection sums and three ratios between them. Every figure comes from its own aggregate
    ''' query on the single connection cn7. The date strings are spliced into the SQL as #...#
    ''' literals. RS1, RS2 and RS3 are each opened and closed once per query, so each must be closed
    ''' before its next Open. qtype chooses whether sales, transfer-outs or both count as sales, and
    ''' letterformat decides at the end whether the form is shown or hidden.
    ''' </summary>
    Sub ContributionOverallVsTarSaleColl_g190318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this in force, a statement that raises an error is skipped and the next one runs,
        ' so a failed query does not stop the report.
        On Error Resume Next
        ' Any '#' is stripped because every query wraps the dates in '#' itself, so a value passed
        ' as "#01/31/2024#" and one passed as "01/31/2024" build the same filter.
        p_Dt1 = Replace(p_Dt1, "#", "")
        p_Dt2 = Replace(p_Dt2, "#", "")
        Dim rsDistrict As Recordset
        ' cnt181 holds each overall total in turn. For the current district, tarAmt, cnt207 and
        ' collAmt hold the target, sales and collection sums, and cnt170, cnt171 and cntptmm hold
        ' the T/S%, T/C% and S/C% values.
        Dim cnt8, cnt10, strsql, cnt181, cnt7a, cnt8a, cnt237, cnt236, cnt182, tarAmt, cnt207, collAmt, cnt170, cnt171, cntptmm As Object
        Dim cnt180, recCount As Long
        Dim statusText As String
        Dim cn7 As New ADODB.Connection
        Dim RS2, RS3 As ADODB.Recordset
        ADOStrcnn = constring
        cn7.Open(constring)
        Dim ddprp As Integer
        Dim ddprv As Integer = 0
        Dim var1, var2 As Double
        Dim RS1 As New ADODB.Recordset
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Contribution Analysis Overall Vs. Head Qtr. (Target/Sales/Collection)"
        myform.Label3.Text = "Contribution Analysis Overall Vs. Head Qtr. (Target/Sales/Collection), From " + Format(cdt1, "MMM. yyyy") + " To " + Format(cdt2, "MMM. yyyy")

        ' MyArray8 has indexes 0 to 8 and is filled from 1, so headers sit at 1 to 8 and cnt8
        ' doubles as the grid's column count.
        cnt8 = 8
        Dim MyArray8(cnt8) As String
        cnt10 = 1
        MyArray8(cnt10) = "Head Qtr."
        cnt10 = cnt10 + 1
        MyArray8(cnt10) = "Area Name"
        cnt10 = cnt10 + 1
        MyArray8(cnt10) = "Target"
        cnt10 = cnt10 + 1
        MyArray8(cnt10) = "Sales"
        cnt10 = cnt10 + 1
        MyArray8(cnt10) = "Collection"
        cnt10 = cnt10 + 1
        MyArray8(cnt10) = "T/S%"
        cnt10 = cnt10 + 1
        MyArray8(cnt10) = "T/C%"
        cnt10 = cnt10 + 1
        MyArray8(cnt10) = "S/C%"
        cnt10 = cnt10 + 1
        Dim my8(ddprv) As Double
        Dim my9(ddprv + 4) As Double
        ' Header k goes to column k-1. Columns 0 and 1 are fixed, 3000 wide and left-aligned (1),
        ' and columns 2 to 7 are 1500 wide and right-aligned (7).
        myform.MSHFlexGrid1.set_Cols(cnt8)
        myform.MSHFlexGrid1.FixedCols = 2

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, MyArray8(1))
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, MyArray8(2))
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)

        For ddprp = 3 To cnt8
            myform.MSHFlexGrid1.set_TextMatrix(0, ddprp - 1, MyArray8(ddprp))
            myform.MSHFlexGrid1.set_ColWidth(ddprp - 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(ddprp - 1, 7)
        Next
        rsDistrict = New ADODB.Recordset
        RS2 = New ADODB.Recordset
        RS3 = New ADODB.Recordset

        strsql = "select district.*,area.areaname from (district left join area on area.areano=district.AREANO) order by districtname"
        ' A static cursor makes RecordCount a real count, which the row sizing below depends on.
        rsDistrict.Open(strsql, cn7, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Row 0 is the header, rows 1 to 3 hold the overall totals, and districts start at row 4.
        ' With 10 districts the grid gets 15 rows, and rows 4 to 13 are filled.
        myform.MSHFlexGrid1.Rows = Val(rsDistrict.RecordCount) + 5
        cnt181 = 0
        strsql = "select sum(targetdetail.quantity*targetdetail.rate) as sss from targetdetail left join [target] on [target].targetno=targetdetail.targetno where [target].targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
        RS2.Open((strsql), cn7, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(RS2.Fields("SSS").Value) = False Then
            cnt181 = RS2.Fields("SSS").Value
        End If
        RS2.Close()
        myform.MSHFlexGrid1.set_TextMatrix(1, 1, "Total Target Value :")
        myform.MSHFlexGrid1.set_TextMatrix(1, 2, Format(cnt181, "########0.00"))
        cnt181 = 0
        ' qtype 1 sums sales only, 2 sums transfer-outs only, and any other value adds both. Each
        ' line amount is quantity times rate minus discount.
        If qtype = 1 Then
            strsql = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT" & _
                  " FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" & _
                  " WHERE  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
        ElseIf qtype = 2 Then
            strsql = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT" & _
              " FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) " & _
              " WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
        Else
            cnt7a = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1" & _
              " FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)" & _
              " WHERE  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            cnt8a = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1" & _
              " FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) " & _
              " WHERE  TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
            ' The outer SUM adds the two single-row sums. SQL SUM skips a NULL branch, so a range
            ' with sales but no transfer-outs still returns the sales total, and only when both
            ' are empty is the result NULL.
            strsql = "SELECT SUM(AMT1) AS AMT FROM(" & cnt7a & " UNION ALL " & cnt8a & ")"
        End If
        RS1.Open((strsql), cn7, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Unlike the target and collection rows, row 2 gets its label and value only when the sum
        ' is not null, so an empty range leaves it blank.
        If IsDBNull(RS1.Fields("AMT").Value) = False Then
            cnt181 = RS1.Fields("AMT").Value
            myform.MSHFlexGrid1.set_TextMatrix(2, 1, "Total Sale Value ")
            myform.MSHFlexGrid1.set_TextMatrix(2, 2, Format(cnt181, "######0.00"))
        End If
        RS1.Close()
        cnt181 = 0
        strsql = "select sum(cramount) as m7 from moneydetail where mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
        RS3.Open((strsql), cn7, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If IsDBNull(RS3.Fields("m7").Value) = False Then
            cnt181 = RS3.Fields("m7").Value
        End If
        RS3.Close()
        myform.MSHFlexGrid1.set_TextMatrix(3, 1, "Total Collection   :")
        myform.MSHFlexGrid1.set_TextMatrix(3, 2, Format(cnt181, "########0.00"))
        var1 = 0
        var2 = 0
        ddprp = 4
        ' MoveFirst is called only when there are rows, and an empty district table skips the loop
        ' and leaves only the total rows.
        If rsDistrict.RecordCount > 0 Then rsDistrict.MoveFirst()
        recCount = rsDistrict.RecordCount
        Do While Not rsDistrict.EOF
            If letterformat = 0 Then
                cnt237 = rsDistrict.AbsolutePosition
                cnt180 = CLng(cnt237)
                cnt236 = "Contribution Analysis Overall Vs. Head Qtr. (Target/Sales/Collection) From " & cdt1 & " To " & cdt2
                If Val(cnt180) = 1 Then
                Else
                End If

                statusText = "Gathering Information....."
            End If
            With rsDistrict
                ' The district number is placed unquoted inside each in(...) filter below, so
                ' every query for this row matches that key as written in the table.
                cnt182 = rsDistrict.Fields("districtno").Value

                myform.MSHFlexGrid1.set_TextMatrix(ddprp, 0, rsDistrict.Fields("districtname").Value)

                myform.MSHFlexGrid1.set_TextMatrix(ddprp, 1, rsDistrict.Fields("areaname").Value)

                tarAmt = 0
                strsql = "select sum(targetdetail.quantity*targetdetail.rate) as sss from targetdetail left join [target] on [target].targetno=targetdetail.targetno" & _
                        " where [target].targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# and [target].districtno in(" & cnt182 & ")"
                RS2.Open((strsql), cn7, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If IsDBNull(RS2.Fields("SSS").Value) = False Then
                    tarAmt = RS2.Fields("SSS").Value
                End If
                RS2.Close()
                myform.MSHFlexGrid1.set_TextMatrix(ddprp, 2, Format(tarAmt, "########0.00"))
                cnt207 = 0
                cnt181 = 0
                If qtype = 1 Then
                    ' Sales are linked to a district through the invoice party's partydistrict,
                    ' and collections below are linked through the party in the same way.
                    strsql = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT" & _
                          " FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode " & _
                          " WHERE  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.partydistrict in (" & cnt182 & ")"
                ElseIf qtype = 2 Then
                    strsql = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT" & _
                      " FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=transferout.pcode" & _
                      " WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.partydistrict in (" & cnt182 & ")"
                Else
                    cnt7a = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1" & _
                      " FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode" & _
                      " WHERE  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.partydistrict in (" & cnt182 & ")"
                    cnt8a = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1" & _
                      " FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=transferout.pcode" & _
                      " WHERE  TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.partydistrict in (" & cnt182 & ") "
                    strsql = "SELECT SUM(AMT1) AS AMT FROM(" & cnt7a & " UNION ALL " & cnt8a & ")"
                End If
                RS1.Open((strsql), cn7, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                cnt207 = 0
                ' A district with no matching lines gets a NULL sum, which stays as 0 here.
                If IsDBNull(RS1.Fields("amt").Value) = False Then
                    cnt207 = RS1.Fields("amt").Value
                End If
                RS1.Close()
                myform.MSHFlexGrid1.set_TextMatrix(ddprp, 3, Format(cnt207, "########0.00"))

                collAmt = 0
                strsql = "select sum(cramount) as m7 from (moneydetail left join party on moneydetail.pcode=party.pcode) where mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND party.partydistrict in (" & cnt182 & ") "
                RS3.Open((strsql), cn7, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If IsDBNull(RS3.Fields("m7").Value) = False Then
                    collAmt = RS3.Fields("m7").Value
                End If
                RS3.Close()
                myform.MSHFlexGrid1.set_TextMatrix(ddprp, 4, Format(collAmt, "########0.00"))
                cnt170 = 0
                ' A ratio is computed only when both values are positive, so a district without a
                ' target or sales shows 0 rather than dividing by zero. Example: target 2000 and
                ' sales 1500 give (1500 / 2000) * 100, which Format turns into the text "75.00".
                If tarAmt > 0 And cnt207 > 0 Then
                    cnt170 = Format(((cnt207 / tarAmt) * 100), "########0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(ddprp, 5, cnt170)
                Else
                    ' In the zero case the cell gets 0 with no decimals, while computed ratios
                    ' always show two decimals.
                    myform.MSHFlexGrid1.set_TextMatrix(ddprp, 5, cnt170)
                End If
                cnt171 = 0
                If tarAmt > 0 And collAmt > 0 Then
                    cnt171 = Format(((collAmt / tarAmt) * 100), "########0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(ddprp, 6, cnt171)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ddprp, 6, cnt171)
                End If
                cntptmm = 0
                If cnt207 > 0 And collAmt > 0 Then
                    ' S/C% is collection over sales. Example: sales 1500 and collection 1200 give
                    ' "80.00".
                    cntptmm = Format(((collAmt / cnt207) * 100), "########0.00")
                    myform.MSHFlexGrid1.set_TextMatrix(ddprp, 7, cntptmm)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(ddprp, 7, cntptmm)
                End If
                ' The grid row moves forward together with the recordset, so district n in name
                ' order lands on row n + 3.
                ddprp = ddprp + 1
                rsDistrict.MoveNext()
            End With

        Loop
        ' A letterformat of 0 means screen output and the form is shown. Any other value hides it,
        ' leaving only the filled grid.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        rsDistrict.Close()
        cn7.Close()
        Exit Sub
        MsgBox(Err.Description + " " + CStr(Err.Number))
        Resume Next
    End Sub

End Class

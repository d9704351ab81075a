' Builds a month-by-area comparison grid of sales and/or transfer-out values and then shows the
' form. The method counts the areas and months to size a flex grid and writes the header row. For
' each month in turn, it walks every area record and sums invoice values for parties whose
' district belongs to that area. Per-area running totals in MonthArr fill the Total column, and a
' summary row holds the month totals and the grand total. The startmth, endmth and Module1 period
' values it reads are shared with ReturnDate and SearchFdate.
Imports ADODB

Partial Public Class PmsMGTReportNet4

    Public Sub CompProductWiseSaleReportArea_All_g170318(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Object, ByVal LoginOperator As String)
        ' Any failing statement is skipped and execution carries on, so a failed query leaves the
        ' previous or empty values in place.
        On Error Resume Next
        Dim area
        Dim MonthArr, MonthHead, K, Qty3, AreaName As Object
        Dim scn As New ADODB.Connection
        scn.Open(constring)
        Dim MonthCount, I As Integer
        Dim SD, fd As Date
        Dim RS1, RS2, RS3, rs4, RS5 As New ADODB.Recordset
        Dim AREANO As Integer
        Dim Qty1, Qty2 As Double
        ' MonthArr gets one slot per area, indexed 1 to n. The grid gets n + 4 rows, which leaves
        ' room for the header, the n area rows, one blank row and the totals row.
        RS5.Open("select count(*) as aa from area", scn, 3)
        area = RS5.Fields("aa").Value
        ReDim MonthArr(area)
        area = area + 4
        RS5.Close()
        RS5.Open("select area.* from area", scn, 3)
        ' Counting starts at the first day of cdt1's month, so a partial first month still counts
        ' as a whole column.
        SD = New Date(cdt1.Year, cdt1.Month, 1)
        fd = cdt2


        myform.text = "Monthly Comparison For All Area"
        myform.Label3.text = "Monthly Comparison (All Area), From " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")

        Dim var, ed As Date
        var = SD
        ed = fd
        ' MonthCount ends as the number of months plus 3: two name columns, the month columns and
        ' Total. For Jan to Mar 2018 it is 2 + 3 + 1 = 6.
        MonthCount = 2
        Do While var <= ed

            MonthCount = MonthCount + 1
            ReturnDate(var, Nothing, Nothing)
            ' Before adding a month, var is moved by the day difference from endmth to startmth.
            var = DateAdd("m", 1, var.AddDays(DateDiff(DateInterval.Day, endmth, startmth)))
        Loop
        MonthCount = MonthCount + 1

        ReDim MonthHead(MonthCount)
        K = 1
        MonthHead(K) = "Area. Name"
        K = K + 1
        MonthHead(K) = "State Name"
        K = K + 1
        Dim aa
        aa = SD
        ' The month headers stop at K = MonthCount - 1, one per counted month, and Total takes the
        ' last slot. With 6 columns, the months fill positions 3 to 5 and Total fills 6.
        Do While K < MonthCount
            MonthHead(K) = UCase(Format(aa, "MMM yyyy"))
            ReturnDate(aa, Nothing, Nothing)
            aa = DateAdd("m", 1, aa.AddDays(DateDiff(DateInterval.Day, endmth, startmth)))
            K = K + 1
        Loop
        MonthHead(K) = "Total"
        K = K + 1

        myform.MSHFlexGrid1.Rows = area
        myform.MSHFlexGrid1.set_Cols(MonthCount)
        myform.MSHFlexGrid1.FixedCols = 2

        For I = 1 To MonthCount
            myform.MSHFlexGrid1.set_TextMatrix(0, I - 1, MonthHead(I))
            myform.MSHFlexGrid1.set_ColWidth(I - 1, 1500)
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 2500)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        ' The name columns are left-aligned (1) and the month and Total columns are right-aligned
        ' (7).
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        For I = 2 To MonthCount - 1
            myform.MSHFlexGrid1.set_ColAlignment(I, 7)
            myform.MSHFlexGrid1.set_ColWidth(I, 1500)
        Next
        Dim J
        ' J is the grid column of the current month, starting at 2, just after the area and state
        ' columns.
        J = 2
        Dim sn As Object


        Do Until SD > fd
            sn = SearchFdate(SD, scn)
            ' When SearchFdate returns 0, the month's range comes from startmth and endmth;
            ' otherwise from the period SearchFdate leaves in Module1.
            If sn = 0 Then
                ReturnDate(SD, startmth, endmth)
                ' The ByVal parameters cdt1 and cdt2 are reused as the current month's query
                ' range. The caller's values are unchanged.
                cdt1 = startmth
                cdt2 = endmth
            Else
                cdt1 = Module1.cdt1
                cdt2 = Module1.cdt2
            End If

            If RS5.RecordCount > 0 Then
                RS5.MoveFirst()
            Else
                ' With no areas, the method closes the connection and returns without showing the
                ' form.
                scn.Close()
                Exit Sub
            End If
            Qty1 = 0
            Qty2 = 0

            I = 1
            Do While RS5.EOF = False

                AREANO = RS5.Fields("areano").Value
                Qty3 = 0

                ' The value 1 selects sales, 2 transfer-out and 3 both.
                If P_RTYPE = 1 Or P_RTYPE = 3 Then
                    If RS1.State = 1 Then RS1.Close()
                    ' The date is written as mm-dd-yyyy, so 5 March 2018 becomes
                    ' #03-05-2018#.
                    RS1.Open("select sum((quantity*rate)-discount) as sss from saledetail where invno in (select sale.invno from sale where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano=" & LTrim(RTrim(Str(AREANO))) & "))))", scn, 3)
                    If IsDBNull(RS1.Fields("SSS").Value) = False Then Qty3 = RS1.Fields("SSS").Value
                End If
                If P_RTYPE = 2 Or P_RTYPE = 3 Then
                    If RS2.State = 1 Then RS2.Close()
                    RS2.Open("select sum((quantity*rate)-discount) as sss from transferoutdetail where invno in (select transferout.invno from transferout where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano=" & LTrim(RTrim(Str(AREANO))) & "))))", scn, 3)
                    If IsDBNull(RS2.Fields("SSS").Value) = False Then Qty3 = Qty3 + RS2.Fields("SSS").Value
                End If
                ' The area and state names are written only in the first month pass, since the
                ' area order stays the same in every pass.
                If J = 2 Then
                    AreaName = ""
                    AreaName = AreaName + RS5.Fields("areaname").Value
                    myform.MSHFlexGrid1.set_TextMatrix(I, J - 2, AreaName)
                    If RS3.State = 1 Then RS3.Close()
                    RS3.Open("select * from state where stateno=" & RS5.Fields("stateno").Value, scn, 3)

                    If RS3.RecordCount > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(I, J - 1, RS3.Fields("statename").Value)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(I, J - 1, "")
                    End If
                End If
                ' Only positive values go into the month total and the area's running total. Zero
                ' or negative results show as 0.
                If Qty3 > 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(I, J, Format(Qty3, "########0.00"))
                    Qty2 = Qty2 + Qty3
                    MonthArr(I) = MonthArr(I) + Qty3
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(I, J, 0)
                End If
                I = I + 1
                RS5.MoveNext()
            Loop
            myform.MSHFlexGrid1.set_TextMatrix(I + 1, J, Format(Qty2, "########0.00"))
            J = J + 1
            ReturnDate(SD, Nothing, Nothing)
            ' SD stays on the first of the month, so the loop ends once it passes cdt2's month.
            SD = SD.AddMonths(1)
        Loop

        Qty2 = 0
        K = 1
        ' Each area's sum across all months goes into the Total column, and these sums add up to
        ' the grand total.
        Do While K < I
            myform.MSHFlexGrid1.set_TextMatrix(K, MonthCount - 1, Format(MonthArr(K), "########0.00"))
            Qty2 = MonthArr(K) + Qty2
            K = K + 1
        Loop

        ' The grand total shares row n + 2 with the month totals.
        myform.MSHFlexGrid1.set_TextMatrix(K + 1, MonthCount - 1, Format(Qty2, "########0.00"))
        scn.Close()
        myform.Show()
    End Sub

End Class

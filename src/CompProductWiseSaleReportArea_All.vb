' Builds a monthly comparison grid on the passed form, with one row per area, one column per month
' between the two dates, and a total column and total row. Areas come from the area table. Each
' cell is a per-area SQL sum of line values over invoices whose party's district belongs to that
' area, taken from sales, transfers out or both. Month ranges come from SearchFdate or ReturnDate.
' Per-area running sums in dlr fill the TOTAL column once every month is written, and a progress
' window stays open while the grid is filled.
Option Strict Off
Option Explicit On
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
	
	''' <summary>
	''' Fills the form's grid with one row per area and one column per month. P_RTYPE 1 sums sale
	''' values, 2 sums transfer-out values and 3 sums both.
	''' </summary>
	Public Sub CompProductWiseSaleReportArea_All(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Object, ByVal LoginOperator As String)
        ' Each failing statement is skipped and the next one runs, so a failed query leaves that
        ' part of a cell at zero instead of stopping the report.
        On Error Resume Next
        Dim obj As clsPmsErrorLog = New clsPmsErrorLog()
        Dim CN As ADODB.Connection
        Dim SqlStr, Str_Party, Str_PG As String
        Dim StDt, Titel, ITMSTR As String
        Dim ABC(), ABC1() As Object
        Dim ms, j, k, m, p, C, RC As Integer
        Dim i, Rate, d, vac, f As Double
        Dim DFROM, DTO As Date
        Dim Ftime As String
        Dim FD As Boolean
        Dim no As Double
        Dim SR, val_code, WTSNO As Integer
        Dim Str_Area, Str_State, Str_orderby As String
        Dim Title_str As String
        Dim pchk, CTAX As Integer
        Dim obj1 As SharedClass
        Dim TK$, TKS$
        Dim pprint As String
        Dim Rs_SR, Rs_Area, Rs_SAL, Rs_CrNote, Rs_State, Rs_count As ADODB.Recordset
        CN = New ADODB.Connection
        CN.Open(constring)
        Rs_SAL = New ADODB.Recordset
        Rs_CrNote = New ADODB.Recordset
        Rs_State = New ADODB.Recordset
        Rs_Area = New ADODB.Recordset
        Rs_count = New ADODB.Recordset
        Rs_count = Nothing : Rs_count = New ADODB.Recordset
        Rs_count.Open("select count(*) as aa from area", CN, 3)
        SqlStr = CStr(Rs_count.Fields("aa").Value)
        ' dlr gets one slot per area at indices 1 to the area count, matching the grid rows; slot
        ' 0 later gathers the grand total.
        Dim dlr(SqlStr) As Double
        ' With Option Strict Off the string is added numerically, so 10 areas give 14 grid rows:
        ' the header, 10 area rows, a blank row, the total row at index 12 and one spare.
        SqlStr = SqlStr + 4
        If Not IsNothing(Rs_count) Then
            If Rs_count.State = 1 Then Rs_count.Close()
            Rs_count = Nothing
        End If
        Dim processid As Integer
        If pchk = 0 Then
            Dim str1 As String = "Monthly Comparison For All Area From : " & VB.Format(cdt1, "MMM yyyy") & " To " & VB.Format(cdt2, "MMM yyyy")
            processid = pmsSetProcess("Please Wait !!! Preparing Report.....", str1)
        End If
        Rs_count = Nothing : Rs_count = New ADODB.Recordset
        Rs_count.Open("select area.* from area", CN, 3)

        ' DFROM moves to the first of cdt1's month so month stepping lands on month starts, while
        ' DTO keeps cdt2's day; a month is included when its first day is on or before cdt2.
        DFROM = New Date(cdt1.Year, cdt1.Month, 1) : DTO = cdt2
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "|| Monthly Comparison For All Area ||"
        myform.Label3.Text = "Monthly Comparison (All Area) From : " & Format(cdt1, "MMM yyyy") & " To " & Format(cdt2, "MMM yyyy")
        Dim tmpdate, lastdatetmp, firstdatetmp As Date
        Dim tmpmonth As Object
        tmpdate = DFROM
        C = 2
        ' Counts one column per month. If ReturnDate gives a month's first and last day, adding
        ' their day difference plus one to the first lands on the next month's first. For January
        ' to March, C ends at 2 + 3 + 1 = 6.
        Do While tmpdate <= DTO
            C = C + 1
            ReturnDate(tmpdate, firstdatetmp, lastdatetmp)
            tmpdate = DateAdd("d", 1, tmpdate.AddDays(DateDiff(DateInterval.Day, firstdatetmp, lastdatetmp)))
        Loop
        C = C + 1
        ' ABC is used from index 1: slots 1 and 2 hold the name headings, 3 to C-1 the months and
        ' C the total. Header cell j-1 gets ABC(j), so the grid's TOTAL column is C-1.
        ReDim ABC(C)
        ms = 1 : ABC(ms) = "AREA NAME"
        ms = ms + 1 : ABC(ms) = "STATE NAME"

        ms = ms + 1 : tmpmonth = DFROM
        Do While ms < C
            ABC(ms) = UCase(VB.Format(tmpmonth, "MMM yyyy"))
            ReturnDate(tmpmonth, firstdatetmp, lastdatetmp)
            tmpmonth = DateAdd("d", 1, tmpmonth.AddDays(DateDiff(DateInterval.Day, firstdatetmp, lastdatetmp)))
            ms = ms + 1
        Loop
        ABC(ms) = "TOTAL"
        ms = ms + 1

        myform.MSHFlexGrid1.Rows = SqlStr
        myform.MSHFlexGrid1.set_Cols(C)
        For j = 1 To C
            myform.MSHFlexGrid1.set_TextMatrix(0, j - 1, ABC(j))
            myform.MSHFlexGrid1.set_ColWidth(j - 1, 1500)
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 2000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        For j = 2 To C - 1
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(j, 7)
            myform.MSHFlexGrid1.set_ColWidth(j, 1500)
        Next

        ' f is the grid column of the month being filled, starting at 2, just after the two name
        ' columns.
        f = 2
        Do While DFROM <= DTO
            ' A month listed in fyeardetail runs over the period SearchFdate leaves in Module1; any
            ' other month runs from its first to its last day.
            p = SearchFdate(DFROM, CN)
            If p = 0 Then
                ReturnDate(DFROM, firstdatetmp, lastdatetmp)
                cdt1 = firstdatetmp
                cdt2 = lastdatetmp
            Else
                cdt1 = Module1.cdt1
                cdt2 = Module1.cdt2
            End If

            ' With no areas the connection is closed and the sub returns before any month, total
            ' or log entry is written.
            If Rs_count.RecordCount > 0 Then Rs_count.MoveFirst() Else CN.Close() : Exit Sub
            Dim TSA, TAA As Double
            TSA = 0 : TAA = 0
            ' j walks the grid rows in the area recordset's order, so row j and dlr(j) name the
            ' same area in every month.
            j = 1
            Do While Not Rs_count.EOF
                p = Rs_count.Fields("areano").Value

                ' no is reset for each area, so an area with no matching rows shows 0.00.
                no = 0
                If P_RTYPE = 1 Or P_RTYPE = 3 Then
                    ' Sums quantity times rate less discount over sale lines whose invoice falls
                    ' in the month's range and whose party's district lies in area p. Str puts a
                    ' space before a positive number, which the trims remove, and an empty match
                    ' gives NULL, which leaves no unchanged.
                    If Rs_SAL.State = 1 Then Rs_SAL.Close()
                    ' The dates are formatted as MM-dd-yyyy for the # literal.
                    Rs_SAL.Open("select sum((quantity*rate)-discount) as sss from saledetail where invno in (select sale.invno from sale " & _
                                "where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano=" & LTrim(RTrim(Str(p))) & "))))", CN, 3)
                    If Not IsDBNull(Rs_SAL.Fields("SSS").Value) Then no = Rs_SAL.Fields("SSS").Value
                End If

                ' For type 3 the transfer-out sum is added to the sale sum already in no.
                If P_RTYPE = 2 Or P_RTYPE = 3 Then
                    If Rs_CrNote.State = 1 Then Rs_CrNote.Close()
                    Rs_CrNote.Open("select sum((quantity*rate)-discount) as sss from transferoutdetail where invno in (select transferout.invno from transferout " & _
                                    "where (invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and (pcode in (select party.pcode from party where partydistrict in (select district.districtno from district where areano=" & LTrim(RTrim(Str(p))) & "))))", CN, 3)
                    If Not IsDBNull(Rs_CrNote.Fields("SSS").Value) Then no = no + Rs_CrNote.Fields("SSS").Value
                End If

                ' Names are written only on the first month's pass, and a state number with no
                ' state row leaves the state cell empty.
                If f = 2 Then
                    Str_Area = "" : Str_Area = Str_Area + Rs_count.Fields("areaname").Value
                    myform.MSHFlexGrid1.set_TextMatrix(j, f - 2, Str_Area)
                    If Rs_State.State = 1 Then Rs_State.Close()
                    Rs_State.Open("select * from state where stateno=" & Rs_count.Fields("stateno").Value, CN, 3)
                    If Rs_State.RecordCount > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, f - 1, Rs_State.Fields("statename").Value)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(j, f - 1, "")
                    End If
                End If

                ' Only positive amounts feed the month total TSA and the area's running total; a
                ' zero or negative amount is shown in its cell but left out of both.
                If no > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(j, f, Format(no, "########0.00"))
                    TSA = TSA + no
                    dlr(j) = dlr(j) + no ' Without vat
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(j, f, Format(no, "########0.00"))
                End If
                j = j + 1
                Rs_count.MoveNext()
            Loop
            ' After the loop j is one past the last area, so the total row at j+1 leaves one blank
            ' row between; with 10 areas it is row 12.
            myform.MSHFlexGrid1.Row = j + 1
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j + 1, 1, "TOTAL : ")

            myform.MSHFlexGrid1.Row = j + 1
            myform.MSHFlexGrid1.Col = f
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(j + 1, f, Format(TSA, "########0.00"))
            ms = ms + 1 : f = f + 1

            ReturnDate(DFROM, Nothing, Nothing)
            DFROM = DFROM.AddMonths(1)
        Loop

        ' The TOTAL column holds each area's sum over the months, and their sum on the total row.
        For j = 1 To UBound(dlr)
            myform.MSHFlexGrid1.set_TextMatrix(j, C - 1, Format(dlr(j), "########0.00"))
            dlr(0) = dlr(0) + dlr(j)
        Next
        ' The For leaves j one past the last area, so the grand total lands in the same row as the
        ' month totals.
        myform.MSHFlexGrid1.set_TextMatrix(j + 1, C - 1, Format(dlr(0), "########0.00"))

        pmsCloseProcess(processid)
        If Not IsNothing(Rs_count) Then
            If Rs_count.State = 1 Then Rs_count.Close()
            Rs_count = Nothing
        End If
        If Not IsNothing(Rs_SAL) Then
            If Rs_SAL.State = 1 Then Rs_SAL.Close()
            Rs_SAL = Nothing
        End If

        myform.Show()
        ' Logs the form title and at most the first 200 characters of the heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        CN.Close() : Rs_count = Nothing : Rs_SAL = Nothing
        GC.Collect()
    End Sub
	
End Class

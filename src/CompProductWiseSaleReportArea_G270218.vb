Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Color
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.Linq


Partial Public Class PmsMGTReportNet4
	''' <summary>
	''' Builds a month-by-month grid of quantity and amount for each saleable product in the areas
	''' listed in form11val, followed by a totals row. P_RTYPE picks the source: 1 reads sale
	''' invoices, 2 reads transfer-out invoices, and 3 adds both.
	''' </summary>
	Public Sub CompProductWiseSaleReportArea_G270218(ByVal Form11 As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_RTYPE As Object, ByVal form11val As Object, ByVal LoginOperator As String)
		On Error Resume Next
		Dim header As Object
		Dim i As Integer
		Dim date1 As Date
		Dim date2 As Date
		Dim j As Object
		Dim month1 As Object 'Variant
		Dim NewDate As Object 'Variant
		Dim monthheader As Object 'Variant
		Dim pno As Long
		Dim monthsale As Double
		Dim totalsale As Double
		Dim newdateF As Object 'Variant

		Dim con As New ADODB.Connection
		con.Open(constring)
		Dim rssql As New ADODB.Recordset
		Dim rssql1 As New ADODB.Recordset
		Dim rsit As New ADODB.Recordset
		Dim rs As New ADODB.Recordset
		' The product count sets the number of grid rows, and the product list is read again from
		' the start for every month.
		rssql.Open("select count(*) as pcount from product where saleable=true", con, ADODB.CursorTypeEnum.adOpenStatic)
		rssql1.Open("select product.* from product where saleable=true", con, ADODB.CursorTypeEnum.adOpenStatic)
		' date1 is moved to the first of its month, so a range that starts mid-month still gets a
		' full column pair for that month.
		date1 = New Date(cdt1.Year, cdt1.Month, 1)
		date2 = cdt2
		Dim fyear, tyear As Date
		' y starts at the two fixed columns, gains two on each pass below and ends as the grid's
		' column count.
		Dim y As Integer = 2
		Dim tmpdate As Date = date1
		While tmpdate <= date2
			y = y + 2
			ReturnDate(tmpdate, fyear, tyear)
			tmpdate = DateAdd("m", 1, tmpdate.AddDays(DateDiff(DateInterval.Day, endmth, startmth)))
		End While
		Form11.Text = "Monthly Comparison For Area"
		Form11.Label3.Text = "Monthly Comparison  From " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")

		ReDim header(y)
		i = 1
		header(i) = "Product No."
		i = i + 1
		header(i) = "Product Name"
		i = i + 1
		NewDate = date1
		' Month headings go in the odd slots and "Amount" in the slot after each one; y = 8 puts
		' months in slots 3, 5 and 7 and amounts in slots 4, 6 and 8.
		While i <= y - 1
			header(i) = UCase(Format(NewDate, "MMM yyyy"))
			NewDate = NewDate.AddMonths(1)
			i = i + 1
			header(i) = "Amount"
			i = i + 1
		End While
		' Row 0 is the heading, the products fill rows 1 to n, and the totals sit two rows below
		' the last product; with 10 products the totals land on row 13 of 15.
		Form11.MSHFlexGrid1.Rows = rssql.Fields("pCount").Value + 5
		Form11.MSHFlexGrid1.set_Cols(y)
		Form11.MSHFlexGrid1.FixedCols = 2
		For i = 1 To y
			Form11.MSHFlexGrid1.set_TextMatrix(0, i - 1, header(i))
			Form11.MSHFlexGrid1.set_ColWidth(i - 1, 1500)
		Next i
		Form11.MSHFlexGrid1.set_ColWidth(0, 1000)
		Form11.MSHFlexGrid1.set_ColWidth(1, 3000)
		Form11.MSHFlexGrid1.set_ColAlignment(0, 1)
		Form11.MSHFlexGrid1.set_ColWidth(0, 1200)
		Form11.MSHFlexGrid1.set_ColAlignment(1, 1)
		Form11.MSHFlexGrid1.set_ColWidth(1, 3000)
		For i = 2 To y - 1
			Form11.MSHFlexGrid1.set_ColAlignment(i, 7)
			Form11.MSHFlexGrid1.set_ColWidth(i, 1200)
		Next i
		' j is the quantity column of the current month and j + 1 its amount column.
		j = 2
		While date1 <= date2
			month1 = SearchFdate(date1, con)
			' A month with no matching fyeardetail row is reported over its calendar month;
			' otherwise the period comes from Module1.cdt1 and Module1.cdt2. The parameters cdt1
			' and cdt2 are overwritten here with this period.
			If month1 = 0 Then
				ReturnDate(date1, startmth, endmth)
				cdt1 = startmth
				cdt2 = endmth
			Else
				cdt1 = Module1.cdt1
				cdt2 = Module1.cdt2
			End If
			monthsale = 0 : totalsale = 0 : i = 1
			' Rewinding the product list keeps row i tied to the same product in every month.
			If rssql1.RecordCount > 0 Then rssql1.MoveFirst()
			Do Until rssql1.EOF
				pno = rssql1.Fields("pno1").Value
				newdateF = 0
				monthheader = 0
				If P_RTYPE = 1 Or P_RTYPE = 3 Then
					If rs.State = 1 Then rs.Close()
					' Amount is quantity times rate less discount, summed over invoices in the
					' period whose party's district lies in a listed area; form11val is placed
					' into the IN list as it stands.
					rs.Open("select sum(quantity) as ss,sum((quantity*rate)-discount) as sss from saledetail where invno in (select sale.invno from sale where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and pcode in(select party.pcode from party where partydistrict in(select district.districtno from district where areano In (" & form11val & "))))) and pno1= " & VB.LTrim(VB.RTrim(Str(pno))), con, ADODB.CursorTypeEnum.adOpenStatic)
					If Not IsDBNull(rs.Fields("ss").Value) Then newdateF = rs.Fields("ss").Value
					If Not IsDBNull(rs.Fields("SSS").Value) Then monthheader = rs.Fields("SSS").Value
				End If
				If P_RTYPE = 2 Or P_RTYPE = 3 Then
					If rsit.State = 1 Then rsit.Close()
					rsit.Open("select sum(quantity) as ss,sum((quantity*rate)-discount) as sss from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between #" & Format(cdt1, "MM-dd-yyyy") & "# and #" & Format(cdt2, "MM-dd-yyyy") & "#) and pcode in(select party.pcode from party where partydistrict in(select district.districtno from district where areano In (" & form11val & "))))) and pno1= " & VB.LTrim(VB.RTrim(Str(pno))), con, ADODB.CursorTypeEnum.adOpenStatic)
					' The transfer-out figures are added on top of the sale figures, so P_RTYPE 3
					' shows the two combined.
					If Not IsDBNull(rsit.Fields("ss").Value) Then newdateF = newdateF + rsit.Fields("ss").Value
					If Not IsDBNull(rsit.Fields("SSS").Value) Then monthheader = monthheader + rsit.Fields("SSS").Value
				End If
				If j = 2 Then
					Form11.MSHFlexGrid1.set_TextMatrix(i, j - 2, Str(rssql1.Fields("pno1").Value))
					Form11.MSHFlexGrid1.set_TextMatrix(i, j - 1, rssql1.Fields("pname").Value)
				End If
				' A value of zero or less is shown as 0 and is not added to the month's total.
				If newdateF > 0 Then
					Form11.MSHFlexGrid1.set_TextMatrix(i, j, newdateF)
					monthsale = monthsale + newdateF
				Else
					Form11.MSHFlexGrid1.set_TextMatrix(i, j, 0)
				End If
				If monthheader > 0 Then
					Form11.MSHFlexGrid1.set_TextMatrix(i, j + 1, Format(monthheader, "########0.00"))
					totalsale = totalsale + monthheader
				Else
					Form11.MSHFlexGrid1.set_TextMatrix(i, j + 1, 0)
				End If
				i = i + 1
				rssql1.MoveNext()
			Loop
			' The month's column totals go one blank row below the last product.
			Form11.MSHFlexGrid1.set_TextMatrix(i + 2, j, monthsale)
			Form11.MSHFlexGrid1.set_TextMatrix(i + 2, j + 1, Format(totalsale, "########0.00"))
			j = j + 2
			date1 = date1.AddMonths(1)
		End While
		If rs.State = 1 Then rs.Close()
		If rsit.State = 1 Then rsit.Close()
		If rssql.State = 1 Then rssql.Close()
		If rssql1.State = 1 Then rssql1.Close()
		If con.State = 1 Then con.Close()
		Form11.Show()
	End Sub
End Class

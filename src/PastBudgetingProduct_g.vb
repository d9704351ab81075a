Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Public Class PmsMGTReportNet4

	Sub PastBudgetingProduct_g(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
		On Error Resume Next
		Dim StpredCnn As New ADODB.Connection
		StpredCnn.Open(constring)
		Dim dt1, dt2 As Date
		Dim Wkey, WSupp, Wbrand, Wbrand1, ptitle, exirefno As String
		Dim lastslno, msg1, Q1, Q2 As Short
		Dim tddlrate, tdiscount, tdamt, amt, Tqty As Double
		Dim Rs As ADODB.Recordset
		Dim Rs1 As ADODB.Recordset
		Dim Rs8 As ADODB.Recordset
		Rs = New ADODB.Recordset
		Rs1 = New ADODB.Recordset
		Rs8 = New ADODB.Recordset
		Dim k, i, T As Integer
		Dim A1 As Double
		Dim a2, a3, a4 As Double
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.Font.size. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.Font.name. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.Font. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.Text = "Monthly Product Promotional Analysis"
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.Text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.Label3.Text = "Monthly Product Promotional Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

		Dim nr As Integer
		Dim Qry As String
		Dim DNO, PNO As String
		Dim RecCount, RecCount1 As Int64
		Dim srno As Integer
		Dim row1 As Integer
		Dim rtmp As Integer
		Dim Processinfo As String
		Dim Process As Integer
		Dim QTY(0 To 500) As Double
		Dim AMT1(0 To 500) As Double
		Dim SUMMARY(0 To 500) As Double
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_TextMatrix(0, nr, "HQtr NAME")
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(nr, 3000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(nr, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(nr, 1)
		nr = nr + 1
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_TextMatrix(0, nr, "AREA / PRODUCT")
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColWidth(nr, 3000)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignment(nr, 1)
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_ColAlignmentFixed(nr, 1)
		nr = nr + 1
		dt1 = cdt1
		'data formating***************************
		While Val(Format(dt1, "yyMM")) <= Val(Format(cdt2, "yyMM"))
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Cols. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_Cols((myform.MSHFlexGrid1.get_Cols() + 3))

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(0, nr, Format(dt1, "MMM yy") & "(QTY)")

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColWidth(nr, 1500)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColAlignment(nr, 7)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColAlignmentFixed(nr, 7)
			nr = nr + 1

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(0, nr, "AMT")
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColWidth(nr, 1500)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColAlignment(nr, 7)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColAlignmentFixed(nr, 7)
			nr = nr + 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(0, nr, "% SHARE")

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColWidth. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColWidth(nr, 1200)

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignment. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColAlignment(nr, 7)
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.ColAlignmentFixed. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_ColAlignmentFixed(nr, 7)
			nr = nr + 1
			dt1 = DateAdd("M", 1, dt1)
			K = K - 1
		End While
		nr = 1

		'data formating***************************
		Qry = "SELECT DISTINCT product.pname,product.pno1 FROM (product RIGHT JOIN saledetail ON saledetail.pno1=product.pno1)RIGHT JOIN sale ON SALE.invno=saledetail.invno WHERE SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALEDETAIL.PNO1 IN(" & P_TPROD1 & ") ORDER BY product.pname"

		Rs = Nothing
		Rs = New ADODB.Recordset
		Rs.Open(Qry, StpredCnn, CursorTypeEnum.adOpenStatic)
		If Rs.RecordCount > 0 Then Rs.MoveFirst()


		RecCount = Rs.RecordCount
		Do While Not Rs.EOF
			'data formating***************************
			If letterformat = 0 Then
				Process = Rs.AbsolutePosition
				RecCount1 = Process
				ptitle = "Monthly Product Promotional Analysis From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				If Val(RecCount1) = 1 Then
					row1 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", ptitle)
				Else
					If SK_ModGlobal.pmsProcessStatus(row1, "") Then
						If Rs.State = 1 Then Rs.Close()
						StpredCnn.Close()
						Exit Sub
					End If
				End If
				Processinfo = "Gathering Information....."
			End If

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			nr = nr + 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Row = nr
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Col = 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(nr, 1, Rs.Fields("PNAME").Value)
			PNO = Rs.Fields("PNO1").Value

			Qry = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE SALEDETAIL.PNO1 in(" & PNO & ") AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
			Rs1 = Nothing
			Rs1 = New ADODB.Recordset
			Rs1.Open(Qry, StpredCnn, CursorTypeEnum.adOpenStatic)

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			nr = nr + 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Row = nr
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Col = 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.CellFontBold = True
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(nr, 1, "TOTAL SALE OF PRODUCT : ")
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Row = nr
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Col = 2
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.CellFontBold = True
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(nr, 2, Format(Rs1.Fields("AMT").Value, "#########0.00"))

			If Not IsDBNull(Rs1.Fields("AMT").Value) Then A1 = Rs1.Fields("AMT").Value
			If Not IsNothing(Rs1) Then
				If Rs1.State = 1 Then Rs1.Close()
				Rs1 = Nothing
			End If
			'XTRIND COLUMNS FORMATION
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			nr = nr + 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Row = nr
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Col = 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.CellFontBold = True
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(nr, 1, "TOTAL SALE IN : ")
			K = 2
			dt1 = cdt1
			While Val(Format(dt1, "yyMM")) <= Val(Format(cdt2, "yyMM"))
				Qry = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE SALEDETAIL.PNO1 in(" & PNO & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & dt1 & "', 'yyMM'))AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
				Rs1 = Nothing
				Rs1 = New ADODB.Recordset
				Rs1.Open(Qry, StpredCnn, CursorTypeEnum.adOpenStatic)
				If IsDBNull(Rs1.Fields("AMT").Value) = False Then
					A2 = Rs1.Fields("AMT").Value
				Else
					A2 = 0
				End If
				K = K + 1

				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.Row = nr
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.Col = K
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.CellFontBold = True
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(A2, "########0.00"))
				K = K + 1
				If A1 <> 0 Then
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.Row = nr
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.Col = K
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.CellFontBold = True
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(A2 / A1 * 100, "########0.00"))
					QTY(K) = A2
					K = K + 1
				Else
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(nr, K, 0.0)
					K = K + 1
				End If

				If Not IsNothing(Rs1) Then
					If Rs1.State = 1 Then Rs1.Close()
					Rs1 = Nothing
				End If
				dt1 = DateAdd("M", 1, dt1)

			End While
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			nr = nr + 1
			'DISTRICT WISE DATA FORMATION


			Qry = "select DISTINCT district.districtname,district.districtno,AREA.AREANAME from (((SALEDETAIL LEFT JOIN SALE ON SALE.invno=saledetail.invno)LEFT JOIN party ON party.pcode =SALE.pcode)LEFT JOIN district ON district.districtno=party.partydistrict)LEFT JOIN AREA ON AREA.AREANO=DISTRICT.AREANO WHERE SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND SALEDETAIL.pno1 IN(" & PNO & ") order by district.districtname"
			Rs8 = Nothing
			Rs8 = New ADODB.Recordset
			Rs8.Open(Qry, StpredCnn, CursorTypeEnum.adOpenStatic)
			If Rs8.RecordCount > 0 Then Rs8.MoveFirst()

			Do While Not Rs8.EOF
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
				nr = nr + 1
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(nr, 0, Rs8.Fields("DISTRICTNAME").Value)
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(nr, 1, Rs8.Fields("AREANAME").Value)
				K = 2

				dt1 = cdt1
				While Val(Format(dt1, "yyMM")) <= Val(Format(cdt2, "yyMM"))

					Qry = "SELECT  SUM(saledetail.quantity) AS QTY, SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALEDETAIL.PNO1 in(" & PNO & ") " & "AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & dt1 & "', 'yyMM')) AND PARTY.PARTYDISTRICT=" & Rs8.Fields("DISTRICTNO").Value & " " & "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
					Rs1 = Nothing
					Rs1 = New ADODB.Recordset
					Rs1.Open(Qry, StpredCnn, CursorTypeEnum.adOpenStatic)
					a3 = 0
					a4 = 0
					If IsDBNull(Rs1.Fields("QTY").Value) = False Then
						a3 = Rs1.Fields("QTY").Value
						a4 = Rs1.Fields("AMT").Value
					Else
						a3 = 0
						a4 = 0
					End If

					AMT1(K) = AMT1(K) + a3

					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(a3, "#######0.0"))
					K = K + 1
					AMT1(K) = AMT1(K) + a4
					'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(a4, "#######0.00"))
					K = K + 1
					If QTY(K) <> 0 Then
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(a4 / QTY(K) * 100, "#######0.00"))
						K = K + 1
					Else
						'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
						myform.MSHFlexGrid1.set_TextMatrix(nr, K, 0.0)
						K = K + 1
					End If

					If Not IsNothing(Rs1) Then
						If Rs1.State = 1 Then Rs1.Close()
						Rs1 = Nothing
					End If

					dt1 = DateAdd("M", 1, dt1)
				End While
				Rs8.MoveNext()
			Loop
			If Not IsNothing(Rs8) Then
				If Rs8.State = 1 Then Rs8.Close()
				Rs8 = Nothing
			End If

			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			nr = nr + 1
			K = 2
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Row = nr
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Col = 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.CellFontBold = True
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(nr, 1, "PRODUCT TOTAL : ")
			dt1 = cdt1
			While Val(Format(dt1, "yyMM")) <= Val(Format(cdt2, "yyMM"))
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.Row = nr
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.Col = K
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.CellFontBold = True
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(AMT1(K), "#######0.00"))
				SUMMARY(K) = SUMMARY(K) + AMT1(K)
				AMT1(K) = 0
				K = K + 1
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.Row = nr
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.Col = K
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellFontBold. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.CellFontBold = True
				'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
				myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(AMT1(K), "#######0.00"))
				SUMMARY(K) = SUMMARY(K) + AMT1(K)
				AMT1(K) = 0
				K = K + 2
				dt1 = DateAdd("M", 1, dt1)
			End While
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
			nr = nr + 1
			K = 0
			Rs.MoveNext()

		Loop
		If Not IsNothing(Rs) Then
			If Rs.State = 1 Then Rs.Close()
			Rs = Nothing
		End If
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		nr = nr + 1
		K = 2
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.Row = nr
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.Col = 1
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.set_TextMatrix(nr, 1, "GRAND TOTAL : ")
		dt1 = cdt1
		While Val(Format(dt1, "yyMM")) <= Val(Format(cdt2, "yyMM"))
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Row = nr
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Col = K
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(SUMMARY(K), "#######0.0"))
			SUMMARY(K) = 0
			K = K + 1
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Row. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Row = nr
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Col. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.Col = K
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.CellBackColor. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
			'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.TextMatrix. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
			myform.MSHFlexGrid1.set_TextMatrix(nr, K, Format(SUMMARY(K), "#######0.00"))
			SUMMARY(K) = 0
			K = K + 2
			dt1 = DateAdd("M", 1, dt1)
		End While

		'UPGRADE_WARNING: Couldn't resolve default property of object myform.MSHFlexGrid1.Rows. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
		nr = nr - 1

		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		'UPGRADE_WARNING: Couldn't resolve default property of object myform.Label3.Text. Click for more: 'ms-help://MS.VSCC.v80/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

		SK_ModGlobal.pmsCloseProcess(row1)
        StpredCnn.Close()
        Rs = Nothing : Rs1 = Nothing : Rs8 = Nothing
        GC.Collect()
    End Sub
End Class

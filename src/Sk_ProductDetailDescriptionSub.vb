Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4
	
	Public Sub Sk_ProductDetailDescriptionSub(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TProduct As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim myErrorLog As New clsPmsErrorLog
		Dim mabSDescPO As ADODB.Connection
		Dim pmsADODBRS As ADODB.Recordset
		
		Dim p As Integer
		Dim L As Integer
		Dim iCols As Integer
		Dim myrows As Integer
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEC3D22F680"'
		Dim MNGTSoft As String
		
		Dim WSType As String
		Dim WPCode As String
		Dim I As Integer
		Dim WPName As String
		Dim WPname1 As String
		Dim Z As Integer
		Dim myOrder As String
		Dim myflag As Boolean
		Dim myvalue As String
		Dim NoofAge As Integer
		Dim WV_ContentsKG As Double
		
		Dim NAg As Integer
		Dim c1 As String
		Dim c2 As String
		Dim c3 As String
		Dim c4 As String
		Dim ct As String
		Dim X2 As Integer
		Dim arr_len As Integer
		Dim WGRNO As String
		Dim mRow As Integer
		Dim WP_Code As String
		Dim Wsub As String
		Dim WGrp As String
		Dim p_1 As String
		Dim p_2 As String
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEC3D22F680"'
		Dim wp_name_1 As String
		Dim Winterchfile As String
		Dim WC1 As String
		Dim WC1No As String
		Dim WC1Name As String
		Dim WC2 As String
		Dim WC2No As String
		Dim WC2Name As String
		Dim WC As String
		Dim WCName As String
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEC3D22F680"'
		Dim Order_By As String
		Dim ABS_ROW As Integer
		Dim WV_Subscribe As Boolean
		Dim IntRet As Short
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEC3D22F680"'
		Dim p_Org As String
		Dim intRetVal As Integer
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEC3D22F680"'
		Dim P_Str As String
		Dim pMsgTitle As String
		Dim wTitle As String
		Dim pos As Integer
		Dim pMsg As String
		
		Dim uid As Integer
		Dim myid As Integer
		Dim num As Integer
		Dim mabs_id As Boolean
		Dim P_Temproparrysize As Integer 'UPGRADE_WARNING: Lower bound of array arr was changed from 1 to 0. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AFD6-475C-9EC8-25A72EF00ED7"'
		Dim arr() As String
		Dim mcheckStockProduct As String
		
		Dim mno As Integer
		Dim wtotalpt As Double
		Dim wunitname As String
		Dim mWo_no As String 'UPGRADE_WARNING: Lower bound of array tempstr was changed from 1 to 0. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AFD6-475C-9EC8-25A72EF00ED7"'
        Dim tempstr() As String

        Dim StrQuery As String = ""

        mabSDescPO = New ADODB.Connection

		'''''Fetching_Information
		mabSDescPO.Open(constring)
		pmsADODBRS = New ADODB.Recordset
		Dim myrow As Integer
		Dim myrowkey As Int32
		Dim mystring As String
		Dim myRowAbsKey As Int32
		Dim maxRow As Integer
		Dim myCompRow As Integer
		Dim excludeRow As Integer
		Dim blankRow As Integer
		
		Dim hnd As Integer
		
		Dim myMessage As String
        Dim myMp_No As String
		Dim mydecimal As Integer
		Dim myProcess As Boolean
		Dim MyTempProduct As String '26 MARCH 2020
		
		WPname1 = ""
		
		Dim myForm1 As Object=myform
        myForm1.Label3.Font = New Font(myForm1.Label3.Font.name.ToString, myForm1.Label3.Font.size, FontStyle.Bold)
        myForm1.Text = "|| Product Description Report ||"
		myForm1.Label3.Text = "Product Description Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy") & " As On : " & Format(Today, "dd/MM/yy")
		
		
		myForm1.MSHFlexGrid1.Rows = 2
		myForm1.MSHFlexGrid1.set_Cols(3)

		myForm1.mshflexgrid1.fixedrows = 1
		'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myForm1.MSHFlexGrid1.set_TextMatrix(0, 0, "DESCRIPTION")
		'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
		myForm1.MSHFlexGrid1.set_TextMatrix(0, 2, "COMPOSITION")
		'UPGRADE_ISSUE: Control set_ColWidth was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		myForm1.MSHFlexGrid1.set_ColWidth(0, 3000)
		'UPGRADE_ISSUE: Control set_ColWidth was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		myForm1.MSHFlexGrid1.set_ColWidth(1, 5000)
		'UPGRADE_ISSUE: Control set_ColWidth was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		myForm1.MSHFlexGrid1.set_ColWidth(2, 2000)
		'UPGRADE_ISSUE: Control set_ColAlignment was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		myForm1.MSHFlexGrid1.set_ColAlignment(0, 1)
		'UPGRADE_ISSUE: Control set_ColAlignment was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		myForm1.MSHFlexGrid1.set_ColAlignment(1, 1)
		'UPGRADE_ISSUE: Control set_ColAlignment was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
        myForm1.MSHFlexGrid1.set_ColAlignment(2, 1)

        StrQuery = "SELECT Product.pname As Product,product.pno1 As [Product Code], " & _
                         "Str(product.pack1) + ' X ' + Str(product.pack2) As [Unit Packing], " & _
                         "product.noofcase As [No Of Piece In Case], " & _
                         "product.mfg As [Manufactured By]," & _
                         "Party.Pname As [Marketed By], " & _
                         "Productdetail.MfgLicNo As [MFG LIC NO], " & _
                         "Productdetail.Validupto As [VALID UPTO], " & _
                         "Productdetail.GenericName As [GENERIC NAME], " & _
                         "Productdetail.ShelfLife As [SHELF LIFE], " & _
                         "Productdetail.StoreCond As [STORAGE CONDITION], " & _
                         "Productdetail.DWarning As [WARNING], " & _
                         "Productdetail.Line1 As [1], " & _
                         "Productdetail.Line2 As [2], " & _
                         "Productdetail.Line3 As [3], " & _
                         "Productdetail.Line4 As [4], " & _
                         "Productdetail.Line5 As [5], " & _
                         "Productdetail.Line6 As [6], " & _
                         "Productdetail.Line7 As [7], " & _
                         "Productdetail.Line8 As [8], " & _
                         "Productdetail.Line9 As [9], " & _
                         "Productdetail.Line10 As [10], " & _
                         "Comp.Compname As Composition  FROM (((product LEFT JOIN Productdetail ON product.pno1 = Productdetail.Pno1) LEFT JOIN Prodcompdetail ON product.pno1 = Prodcompdetail.Pno) " & _
                         "LEFT JOIN [Comp] ON Prodcompdetail.Compno = [Comp].Compno) " & _
                         "Left Join Party On Product.Company = Party.Pcode " & _
                         "Where Product.Pno1 In (" & P_TProduct & ") Order By Product.Pname"
        '23 FEBRUARY 2020/14 OCTOBER 2020/
        If pmsADODBRS.State = 1 Then pmsADODBRS.Close()
		pmsADODBRS.Open(StrQuery, mabSDescPO, ADODB.CursorTypeEnum.adOpenStatic)
		myrows = pmsADODBRS.RecordCount
		
		If myrows > 0 Then
			Do While Not pmsADODBRS.EOF
				
				myRowAbsKey = pmsADODBRS.AbsolutePosition
				myrowkey = myRowAbsKey
				
				myMessage = "Product Description Report From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
				
				If Val(myrowkey) = 1 Then
                    hnd = pmsSetProcess("Please Wait !!! Preparing Report.....", myMessage)
				Else
					If pmsProcessStatus(hnd, "") Then
						pmsADODBRS.Close()
						mabSDescPO.Close()
						Exit Sub
					End If
				End If
				'12 APRIL 2019
				mystring = "Gathering Information....."
				
				MyTempProduct = pmsADODBRS.Fields("Product").Value
				
				excludeRow = 0
				p = 1
				If UCase(MyTempProduct) <> UCase(WPname1) Then
					'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					If WPname1 <> "" Then
						'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
						maxRow = myForm1.MSHFlexGrid1.Rows
						'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
						myForm1.MSHFlexGrid1.Rows = maxRow + 1
					End If
					'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					maxRow = myForm1.MSHFlexGrid1.Rows
					'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					myForm1.MSHFlexGrid1.Rows = maxRow + 1
					
					'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 0, "PRODUCT NAME")
					
					'UPGRADE_ISSUE: Control row was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					myForm1.MSHFlexGrid1.row = maxRow
					'UPGRADE_ISSUE: Control col was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					myForm1.MSHFlexGrid1.col = 0
					'UPGRADE_ISSUE: Control CellFontBold was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					'UPGRADE_ISSUE: Constant constant was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="55B59875-5410-4D0A-8C23-342CA4A9F285"'
					myForm1.MSHFlexGrid1.CellFontBold = True
					'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
					myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 1, pmsADODBRS.Fields("Product").Value)
					
					'UPGRADE_ISSUE: Control row was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					myForm1.MSHFlexGrid1.row = maxRow
					'UPGRADE_ISSUE: Control col was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					myForm1.MSHFlexGrid1.col = 1
					'UPGRADE_ISSUE: Control CellFontBold was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
					'UPGRADE_ISSUE: Constant constant was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="55B59875-5410-4D0A-8C23-342CA4A9F285"'
					myForm1.MSHFlexGrid1.CellFontBold = True
					
					myCompRow = maxRow + 1
					Do While p <> 22
						If p < 12 Then
							''''12 fields
							'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
							maxRow = myForm1.MSHFlexGrid1.Rows
							'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
							myForm1.MSHFlexGrid1.Rows = maxRow + 1
							
							If pmsADODBRS.Fields.Item(p).Name.ToString <> "" Then
								'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
								'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 0, pmsADODBRS.Fields.Item(p).Name)
							End If
							If pmsADODBRS.Fields.Item(p).value.ToString <> "" Then
								'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
								'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								'UPGRADE_WARNING: Couldn't resolve default property of object pmsADODBRS.Fields(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
								myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 1, pmsADODBRS.Fields.Item(p).value)
							End If
							
						Else
							If Val(excludeRow) = 0 Then ''FOR LINE IN DESCRIPTION PURPOSE WHERE ALL THE LINE ARE IN BLANK THEN THIT TEXT SHOULD NOT COME IN OUT PRINT
								If Not IsDBNull(pmsADODBRS.Fields.Item(p).value) Then
                                    '23 SEPT 2012
                                    'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    maxRow = myForm1.MSHFlexGrid1.Rows
                                    'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    myForm1.MSHFlexGrid1.Rows = maxRow + 1
                                    'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 0, "PRODUCT SPECIFICATION")


                                    'UPGRADE_ISSUE: Control row was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    myForm1.MSHFlexGrid1.row = maxRow
                                    'UPGRADE_ISSUE: Control col was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    myForm1.MSHFlexGrid1.col = 0
                                    'UPGRADE_ISSUE: Control CellFontBold was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    'UPGRADE_ISSUE: Constant constant was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="55B59875-5410-4D0A-8C23-342CA4A9F285"'
                                    myForm1.MSHFlexGrid1.CellFontBold = True

                                    'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    maxRow = myForm1.MSHFlexGrid1.Rows
                                    'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                    myForm1.MSHFlexGrid1.Rows = maxRow + 1

                                    'Topic Name Print
                                    If pmsADODBRS.Fields.Item(p).Name <> "" Then
                                        'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                        'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 0, pmsADODBRS.Fields.Item(p).Name)
                                    End If
                                    'Topic Name not Blank 
                                    If pmsADODBRS.Fields.Item(p).Value.ToString <> "" Then
                                        'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                        'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 0, pmsADODBRS.Fields.Item(p).Name)
                                    End If
                                    'Discription/Text Not Blank
                                    If pmsADODBRS.Fields.Item(p).Value.ToString <> "" Then
                                        'UPGRADE_ISSUE: Control set_TextMatrix was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                                        'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 1, pmsADODBRS.Fields.Item(p).Value.ToString)
                                    End If

                                    excludeRow = 5
                                End If
							Else
								If pmsADODBRS.Fields.Item(p).value.ToString <> "" Then
									'UPGRADE_WARNING: Couldn't resolve default property of object pmsADODBRS.Fields(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
									maxRow = myForm1.MSHFlexGrid1.Rows
									myForm1.MSHFlexGrid1.Rows = maxRow + 1
									''TOPIC NAME PRINT
									If pmsADODBRS.Fields.Item(p).Name <> "" Then
										'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
										myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 0, pmsADODBRS.Fields.Item(p).Name)
										
										
									End If
									''TOPIC NAME NOT BLANK
									If pmsADODBRS.Fields.Item(p).Value.ToString <> "" Then
										'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
										myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 0, pmsADODBRS.Fields.Item(p).Name)
										
										
									End If
									If pmsADODBRS.Fields.Item(p).Value.ToString <> "" Then
										'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
										myForm1.MSHFlexGrid1.set_TextMatrix(maxRow, 1, pmsADODBRS.Fields.Item(p).Value.ToString)
										
										
									End If
									
								End If
							End If
						End If
                        p = p + 1
                    Loop
				End If
				WPname1 = pmsADODBRS.Fields.Item("Product").value.ToString
				'''''''''''''''''''''''''''''''Composition
                If myCompRow > myForm1.MSHFlexGrid1.Rows - 1 Then
                    'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                    maxRow = myForm1.MSHFlexGrid1.Rows
                    'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
                    myForm1.MSHFlexGrid1.Rows = maxRow + 1
                End If
                If pmsADODBRS.Fields.Item("Composition").value.ToString <> "" Then
                    'UPGRADE_WARNING: Couldn't resolve default property of object myForm1.MSHFlexGrid1.set_TextMatrix(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    myForm1.MSHFlexGrid1.set_TextMatrix(myCompRow, 2, pmsADODBRS.Fields.Item("Composition").value.ToString)
                    myCompRow = myCompRow + 1
                End If
                pmsADODBRS.MoveNext()
			Loop 
		End If
		
		
		
		If Not IsNothing(pmsADODBRS) Then
			If pmsADODBRS.State = 1 Then pmsADODBRS.Close()
			pmsADODBRS = Nothing
		End If
		'UPGRADE_ISSUE: Control Rows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		myForm1.MSHFlexGrid1.Rows = myForm1.MSHFlexGrid1.Rows + 1
		'UPGRADE_ISSUE: Control FixedRows was not upgraded. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
		myForm1.MSHFlexGrid1.FixedRows = 1
		myForm1.Show()
        WriteUserlog(myform.Text, VB.Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call pmsCloseProcess(hnd)
		myForm1 = Nothing
        mabSDescPO.Close()
        pmsADODBRS = Nothing
        GC.Collect()
	End Sub
	
End Class

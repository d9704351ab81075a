Imports ADODB

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Fills the grid with one row per product that has a target in any chosen area during the
    ''' period, plus a quantity and amount column pair for each area, then row totals and, when more
    ''' than one product row is written, a grand total row. P_TPROD1 is a comma list of area numbers
    ''' placed straight into an IN clause. p_d sizes the per-area arrays. p_Dt1 and p_Dt2 go inside
    ''' #...# date literals.
    ''' </summary>
    Public Sub SK_TargetAreaReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                                    ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, _
                                    ByVal p_d As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' From here on, a statement that raises an error is skipped and execution continues with
        ' the next one.
        On Error Resume Next
        Dim oError As New clsPmsErrorLog
        Dim Ocn As New ADODB.Connection
        Ocn.Open(constring)
        Dim i As Integer
        Dim SRLNO As Long
        Dim CNT As Integer, PB1 As Integer
        Dim PBT As String, PBF As String
        Dim A1 As Integer, A2 As Integer
        Dim Stot As Double, STOTV As Double
        Dim Cds() As Object
        Dim Vds() As Object
        Dim Ads() As Object
        Dim Aarg As Object
        Dim CDarg As String
        'ALL AREA WISE
        Dim rs As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim RSTYPE1 As New ADODB.Recordset
        Dim d As String
        Dim RSTYPE As Object
        Dim pos As Long
        Dim con2 As Integer
        Dim tpos As Integer

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| TARGET DETAIL REPORT AREA WISE ||"
        myform.Label3.Text = "Target Detail Report Area Wise From : " & Format((cdt1), "dd/MM/yy") & " To " & Format((cdt2), "dd/MM/yy")

        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")

        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        ReDim Cds(CDbl(d) - 1)
        ReDim Vds(CDbl(d) - 1)
        ' Ads gets one slot per area (0 to p_d - 1). Cds and Vds are resized so that every Ads
        ' index also indexes them.
        ReDim Ads(p_d - 1)
        ReDim Cds(p_d)
        ReDim Vds(p_d)

        i = 0
        ' Areas are read in areaname order, which fixes both the order of the area columns and the
        ' order of Ads.
        RSTYPE = "Select * From Area Where Areano in (" & P_TPROD1 & ") order by areaname"

        RSTYPE1 = Nothing
        RSTYPE1 = New ADODB.Recordset
        RSTYPE1.Open(RSTYPE, Ocn, ADODB.CursorTypeEnum.adOpenStatic)
        Do Until RSTYPE1.EOF
            rs2 = Nothing
            rs2 = New ADODB.Recordset
            ' Each area's number is looked up again by its name, with any quote doubled so the
            ' name fits inside the SQL literal. The current row of rs2 supplies areano.
            rs2.Open("Select * From Area Where Areaname = '" & Replace(RSTYPE1.Fields("areaname").Value & "", "'", "''") & "'", Ocn, ADODB.CursorTypeEnum.adOpenStatic)
            RSTYPE = rs2.Fields("areano").Value

            Ads(i) = RSTYPE
            i = i + 1
            ' CDarg collects the area numbers in quotes for the product query's IN list. For
            ' example, areas 4 and 7 give "'4','7'".
            If CDarg = "" Then
                CDarg = "'" & RSTYPE & "'"
            Else
                CDarg = CDarg & ",'" & RSTYPE & "'"
            End If

            If IsNothing(rs2) = False Then
                If rs2.State = 1 Then rs2.Close()
                rs2 = Nothing
            End If

            ' Each area adds two columns after the current last one: quantity, headed with the
            ' area name and "(Q)", then amount. With areas A and B the header reads PRODUCT NAME,
            ' A(Q), AMT, B(Q), AMT.
            CNT = CInt(myform.MSHFlexGrid1.get_Cols())
            myform.MSHFlexGrid1.set_Cols(CNT + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, CNT, RSTYPE1.Fields("areaname").Value & "(Q)")
            myform.MSHFlexGrid1.set_ColWidth(CNT, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(CNT, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(CNT, 7)

            myform.MSHFlexGrid1.set_TextMatrix(0, CNT + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(CNT + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(CNT + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(CNT + 1, 7)
            RSTYPE1.MoveNext()
        Loop

        ' Two total columns, quantity then amount, are appended after all the area columns.
        CNT = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(CNT + 2)
        myform.MSHFlexGrid1.set_TextMatrix(0, CNT, "TOTAL(Q)")
        myform.MSHFlexGrid1.set_ColAlignment(CNT, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(CNT, 7)

        ' CNT is 1 plus 2 per area, so CNT > 3 means more than one area. With a single area the
        ' totals would equal that area's figures, so the total columns are shrunk to width 1.
        If CNT > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(CNT, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(CNT, 1)
        End If
        myform.MSHFlexGrid1.set_TextMatrix(0, CNT + 1, "AMT")
        myform.MSHFlexGrid1.set_ColAlignment(CNT + 1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(CNT + 1, 7)

        If CNT > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(CNT + 1, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(CNT + 1, 1)
        End If
        rs = Nothing
        rs = New ADODB.Recordset
        ' Only distinct products with target detail in one of the chosen areas during the period
        ' are listed, ordered by group and then by product name.
        rs.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target,Targetdetail,Product,District,Area Where Target.targetno = Targetdetail.targetno And Targetdetail.Pno = Product.Pno1 And Target.Districtno = District.Districtno And District.Areano = Area.Areano And Val(Area.Areano) In (" & CDarg & ") And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname,Product.Pname ASC", Ocn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim rcount As Integer

        rcount = rs.RecordCount

        If rcount > 0 Then
            Do Until rs.EOF

                ' Only letterformat 0 shows progress. The first record opens the progress display,
                ' and each later record checks pmsProcessStatus. A True result closes the
                ' recordsets and the connection and leaves the sub before the form is shown.
                If letterformat = 0 Then
                    tpos = CInt(rs.AbsolutePosition())
                    pos = tpos

                    PBT = "TARGET REPORT AREA WISE FROM :  " & Format((cdt1), "dd/MM/yy") & " To " & Format((cdt2), "dd/MM/yy")

                    If Val(pos) = 1 Then
                        PB1 = pmsSetProcess("Please Wait !!! Preparing Report.....", PBT)
                    Else
                        If pmsProcessStatus(PB1, "") = True Then
                            If rs.State = 1 Then rs.Close()
                            If RSTYPE1.State = 1 Then RSTYPE1.Close()
                            Ocn.Close()
                            Exit Sub
                        End If
                    End If
                    PBF = "Gathering Information....."

                End If

                SRLNO = rs.Fields("Prdno").Value
                STOTV = 0
                Stot = 0
                ' Each product appends a new row. A1 starts at 1 and moves on by 2 per area, so
                ' the quantity goes in column A1 and the amount in column A1 + 1.
                A2 = CInt(myform.MSHFlexGrid1.Rows)
                myform.MSHFlexGrid1.Rows = A2 + 1
                myform.MSHFlexGrid1.set_TextMatrix(A2, 0, rs.Fields("Product").Value)
                A1 = 1

                ' RSTYPE is reused here as the index into Ads. For each area, one query sums
                ' quantity and quantity times rate for this product. A null sum, which comes from
                ' having no matching rows, is written as 0.
                For RSTYPE = LBound(Ads) To UBound(Ads)
                    rs2 = Nothing
                    rs2 = New ADODB.Recordset
                    rs2.Open("Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target,Targetdetail,District,Area Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And District.Areano = Area.Areano And Val(Area.Areano) = '" & Ads(RSTYPE) & "' And Val(Targetdetail.Pno) = '" & SRLNO & "' And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# ", Ocn, ADODB.CursorTypeEnum.adOpenStatic)
                    If IsDBNull(rs2.Fields("Qty").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(A2, A1, Format(rs2.Fields("Qty").Value, "########0.00"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(A2, A1, 0)
                    End If

                    If IsDBNull(rs2.Fields("Amount").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(A2, A1 + 1, Format(rs2.Fields("Amount").Value, "########0.00"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(A2, A1 + 1, 0)
                    End If

                    ' The row totals are added up from the grid text just written, so the
                    ' two-decimal formatted values are what get summed. STOTV gathers the quantity
                    ' columns and Stot the amount columns.
                    STOTV = Val(STOTV) + Val(myform.MSHFlexGrid1.get_TextMatrix(A2, A1))
                    Stot = Val(Stot) + Val(myform.MSHFlexGrid1.get_TextMatrix(A2, A1 + 1))

                    ' Cds and Vds keep each area's running quantity and amount across all product
                    ' rows for the grand total row.
                    Cds(RSTYPE) = Val(Cds(RSTYPE)) + Val(myform.MSHFlexGrid1.get_TextMatrix(A2, A1))
                    Vds(RSTYPE) = Val(Vds(RSTYPE)) + Val(myform.MSHFlexGrid1.get_TextMatrix(A2, A1 + 1))
                    If IsNothing(rs2) = False Then
                        If rs2.State = 1 Then rs2.Close()
                        rs2 = Nothing
                    End If

                    A1 = A1 + 2
                Next
                ' After the area loop, A1 points at the first total column. With two areas, A1
                ' ends at 5, so the quantity total goes in column 5 and the amount total in column
                ' 6.
                myform.MSHFlexGrid1.set_TextMatrix(A2, A1, Format(STOTV, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(A2, A1 + 1, Format(Val(Stot), "########0.00"))
                con2 = con2 + 1
                rs.MoveNext()

            Loop
        End If
        If IsNothing(rs) = False Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        ' A grand total row is written only when there are at least two product rows. Two rows are
        ' added, which leaves a blank row before the yellow "G TOTAL : " row. Only the per-area
        ' amount columns and the overall amount are filled in; the quantity cells stay empty.
        If Val(con2) > 1 Then
            STOTV = 0
            Stot = 0
            A2 = CInt(myform.MSHFlexGrid1.Rows)
            myform.MSHFlexGrid1.Rows = A2 + 1
            A2 = CInt(myform.MSHFlexGrid1.Rows)
            myform.MSHFlexGrid1.Rows = A2 + 1
            myform.MSHFlexGrid1.row = A2
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(A2, 0, "G TOTAL : ")
            A1 = 1

            For Aarg = LBound(Ads) To UBound(Ads)
                myform.MSHFlexGrid1.row = A2
                myform.MSHFlexGrid1.col = A1 + 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(A2, A1 + 1, Format(Val(Vds(Aarg)), "########0.00"))
                Stot = Val(Stot) + Val(myform.MSHFlexGrid1.get_TextMatrix(A2, A1 + 1))
                A1 = A1 + 2
            Next
            myform.MSHFlexGrid1.row = A2
            myform.MSHFlexGrid1.col = A1 + 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(A2, A1 + 1, Format(Val(Stot), "########0.00"))

        End If

        ' A trailing empty row is added and the header row is fixed. The current cell is set to
        ' row 1, column 0 before the form is shown and logged with the first 200 characters of the
        ' title label.
        A2 = CInt(myform.MSHFlexGrid1.Rows)
        myform.MSHFlexGrid1.Rows = A2 + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.Show()
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call pmsCloseProcess(PB1)
        myform = Nothing
        Ocn.Close()
        rs2 = Nothing
        rs = Nothing
        GC.Collect()
    End Sub
End Class

Option Strict Off
Option Explicit On

Imports ADODB

Imports VB = Microsoft.VisualBasic

Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class PmsMGTReportNet4

#Region "PROCEDURE SK_TargetStateReport_g190318 WITH THIS PROCEDURE"
    Public Sub SK_TargetStateReport_g190318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal p_d As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' From here each failing statement is skipped and the next one runs, so the report goes on
        ' with whatever grid and variables are left.
        On Error Resume Next
        Dim v_Match() As Object
        Dim cn As ADODB.Connection
        Dim Rs As ADODB.Recordset
        Dim Rs1 As ADODB.Recordset
        Dim Rs2 As ADODB.Recordset
        Dim ArrStateName() As Object
        Dim ArrStateQty() As Object
        Dim arRemarks() As Object
        Dim marray() As Object
        Dim car() As Object
        Dim v_stateno As Object
        Dim v_stateq As Object
        Dim v_strcondition As Object
        Dim v_StrSql As Object
        Dim v_StateCnt As Object
        Dim i As Object
        Dim j As Object
        Dim p_varQty As Object
        Dim p_SortBy As Object
        Dim TSTATETOT As Object
        Dim marray1() As Object
        Dim v_RecCount As Object
        Dim j3 As Object
        Dim p_0 As Object
        Dim p_1 As Object
        Dim p_2 As Object
        Dim p_3 As Object
        Dim p_p1 As Object
        Dim p_CalPre As Object
        Dim p_Prvq As Object
        Dim p_npo As Object
        Dim X1 As Object
        Dim p_X1 As Object
        Dim con As Object
        Dim Den1 As Object
        Dim Tran_Date As Object
        Dim p_0_old As Object
        Dim p_1_old As Object
        Dim p_2_old As Object
        Dim p_3_old As Object
        Dim p_Amt1 As Object
        Dim p_Prvq_old As Object
        Dim p_npo_old As Object
        Dim p_0_old_Amt As Object
        Dim p_Prvq_old_Amt As Object
        Dim p_npo_old_Amt As Object
        Dim p_0_Amt As Object
        Dim p_Prvq_Amt As Object
        Dim p_npo_Amt As Object
        Dim j1 As Object
        Dim Qty_Brand1_Grp As Object
        Dim Qty_Brand1_Row As Object
        Dim AFillCol As Object
        Dim AFillRow As Object

        cn = New ADODB.Connection
        ' ADOStrcnn, which is not declared in this sub, receives the same connection string before
        ' the connection opens.
        ADOStrcnn = constring
        cn.Open(constring)
        ' The label gets a fixed title without dates. The form caption is not set here, so the log
        ' line records whatever caption the form already has.
        myform.Label3.Text = "TARGET DETAIL REPORT STATE WISE "

        ' Rs is reused for every single-state lookup and sum and is closed after each use, because
        ' an ADO recordset cannot be opened again while it is open.
        Rs = New ADODB.Recordset
        Rs1 = New ADODB.Recordset
        Rs2 = New ADODB.Recordset

        ' p_d sizes v_Match and the two per-state total arrays, so a negative count is raised to
        ' zero.
        If p_d < 0 Then
            p_d = 0
        End If

        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        ' These are the grid's numeric alignment settings: 1 is left-center and 7 is right-center.
        ' State headers therefore sit left while their data sits right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        'State Field to Array
        ReDim ArrStateName(v_StateCnt - 1)
        ReDim ArrStateQty(v_StateCnt - 1)

        v_StrSql = "Select * From State Where StatenO IN (" & P_TPROD1 & ") ORDER BY STATENAME"
        Dim Rs3 As New ADODB.Recordset
        Rs3.Open(v_StrSql, cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' v_Match holds p_d state numbers (indexes 0 to p_d - 1), and ArrStateName and ArrStateQty
        ' get one slot more. All three share the index X1 below.
        ReDim v_Match(p_d - 1)
        ReDim ArrStateName(p_d)
        ReDim ArrStateQty(p_d)

        j = 0
        Dim i1 As Object

        While Not Rs3.EOF

            ' Each state from Rs3 is found again by name, with single quotes doubled, to read its
            ' Stateno. It is stored in v_Match in name order and appended to v_strcondition as a
            ' quoted list such as '3','7'.
            Rs.Open("Select * From State Where Statename = '" & Replace(Rs3.Fields("STATENAME").Value & "", "'", "''") & "'", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            v_stateno = Rs("Stateno").Value
            v_Match(j) = v_stateno
            j = j + 1

            If v_strcondition = "" Then
                v_strcondition = "'" & v_stateno & "'"
            Else
                v_strcondition = v_strcondition & ",'" & v_stateno & "'"
            End If
            Rs.Close()

            ' The current column count is the index of the new pair, so state k (from 0) gets
            ' quantity column 1 + 2k and amount column 2 + 2k.
            v_stateq = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(v_stateq + 2)

            ' Define the set_TextMatrix
            myform.MSHFlexGrid1.set_TextMatrix(0, v_stateq, Rs3.Fields("STATENAME").Value & " (Q)")

            ' Set Column width
            myform.MSHFlexGrid1.set_ColWidth(v_stateq, 2000)

            ' Set Column alignment of right side
            myform.MSHFlexGrid1.set_ColAlignment(v_stateq, 7)

            ' Set Fixed column alignment
            myform.MSHFlexGrid1.set_ColAlignmentFixed(v_stateq, 1)

            ' AMT column
            myform.MSHFlexGrid1.set_TextMatrix(0, v_stateq + 1, "AMT")

            myform.MSHFlexGrid1.set_ColWidth(v_stateq + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(v_stateq + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(v_stateq + 1, 1)

            Rs3.MoveNext()
        End While

        ' With n states the totals pair starts at 1 + 2n. v_stateq exceeds 3 only with two or more
        ' states; with one state the totals would repeat it, so they are narrowed to width 1.
        v_stateq = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(v_stateq + 2)

        ' Define the set_TextMatrix
        myform.MSHFlexGrid1.set_TextMatrix(0, v_stateq, "TOTAL(Q)")

        ' Set Column alignment of right side
        myform.MSHFlexGrid1.set_ColAlignment(v_stateq, 7)

        ' Set Fixed column alignment
        myform.MSHFlexGrid1.set_ColAlignmentFixed(v_stateq, 1)

        'Set column width for Grand Total
        If v_stateq > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(v_stateq, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(v_stateq, 1)
        End If

        myform.MSHFlexGrid1.set_TextMatrix(0, v_stateq + 1, "AMT")
        myform.MSHFlexGrid1.set_ColAlignment(v_stateq + 1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(v_stateq + 1, 1)

        If v_stateq > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(v_stateq + 1, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(v_stateq + 1, 1)
        End If

        ' Rows are the distinct products with target detail in the chosen states and month range,
        ' ordered by group and name. The dates sit between # signs as date literals.
        Rs1.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target,Targetdetail,Product,District,Area,State Where Target.targetno = Targetdetail.targetno And Targetdetail.Pno = Product.Pno1 And Target.Districtno = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(State.Stateno) In (" & v_strcondition & ") And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname,Product.Pname ASC", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' The static cursor gives a real count, so with no products the loop is skipped and only
        ' the header row stays.
        v_RecCount = Rs1.RecordCount

        If v_RecCount > 0 Then

            While Not Rs1.EOF
                ' With letterformat 0, the first record opens the progress window and keeps its
                ' handle in p_2, and each later record polls it. A True status ends the sub at
                ' once, before the form is shown.
                If letterformat = 0 Then
                    j3 = Rs1.AbsolutePosition
                    p_0 = j3
                    p_1 = "Party Performance From " & cdt1 & " To " & cdt2
                    If Val(p_0) = 1 Then
                        p_2 = pmsSetProcess("Please Wait !!! Preparing Report.....", p_1)
                    Else
                        If pmsProcessStatus(p_2, "") Then Exit Sub
                    End If
                    p_3 = "Gathering Information....."
                End If

                p_p1 = Rs1.Fields("Prdno").Value

                p_CalPre = 0
                p_Prvq = 0
                ' p_npo is the old row count, so each product's row is appended in Rs1 order, and
                ' p_X1 starts at the first state's quantity column.
                p_npo = myform.MSHFlexGrid1.Rows

                ' Define the row
                myform.MSHFlexGrid1.Rows = p_npo + 1
                myform.MSHFlexGrid1.set_TextMatrix(p_npo, 0, Rs1.Fields("Product").Value)

                p_X1 = 1
                ' X1 walks v_Match in the order the columns were made, so p_X1, stepping by two,
                ' stays on the matching state's pair.
                For X1 = LBound(v_Match) To UBound(v_Match)

                    ' Quantity and quantity times rate are summed for one state, one product and
                    ' the month range. No match gives NULL sums, and the cells get 0.
                    Rs.Open("Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target,Targetdetail,District,Area,State Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(State.Stateno) = '" & v_Match(X1) & "' And Val(Targetdetail.Pno) = '" & p_p1 & "' And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# ", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    ' Selecting Qty From the Recordset Rs and assigning to the grid
                    If Not IsDBNull(Rs.Fields("Qty").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1, Format(Rs.Fields("Qty").Value, "#########0.00"))
                    Else
                        ' Here we should be able to see those records which are having value 0
                        myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1, 0)
                    End If

                    ' Selecting Amount From the Recordset Rs and assigning to the grid
                    If Not IsDBNull(Rs.Fields("Amount").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1 + 1, Format(Rs.Fields("Amount").Value, "########0.00"))
                    Else
                        ' Here we should be able to see those records which are having value 0
                        myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1 + 1, 0)
                    End If


                    ' Sums are read back from the grid text, so they use values rounded to two
                    ' decimals. p_CalPre and p_Prvq total this row's quantity and amount.
                    ' ArrStateName(X1) collects each state's quantity and ArrStateQty(X1) its
                    ' amount over all products.
                    p_CalPre = Val(p_CalPre) + Val(myform.MSHFlexGrid1.get_TextMatrix(p_npo, p_X1))
                    p_Prvq = Val(p_Prvq) + Val(myform.MSHFlexGrid1.get_TextMatrix(p_npo, p_X1 + 1))
                    ArrStateName(X1) = Val(ArrStateName(X1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(p_npo, p_X1))

                    ArrStateQty(X1) = Val(ArrStateQty(X1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(p_npo, p_X1 + 1))

                    Rs.Close()
                    p_X1 = p_X1 + 2
                Next

                ' After the loop p_X1 is 1 + 2n, the total quantity column, with the total amount
                ' just to its right.
                myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1, Format(p_CalPre, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1 + 1, Format(Val(p_Prvq), "########0.00"))

                ' AFillCol counts the product rows written.
                AFillCol = AFillCol + 1
                Rs1.MoveNext()
            End While
        End If

        Rs1.Close()

        ' The grand total needs more than one product row. One blank row is appended first, then
        ' only the amount columns get totals from ArrStateQty, and the quantity columns stay
        ' empty.
        If Val(AFillCol) > 1 Then
            p_CalPre = 0
            p_Prvq = 0
            p_npo = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = p_npo + 1

            p_npo = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = p_npo + 1
            myform.MSHFlexGrid1.set_TextMatrix(p_npo, 0, "GRAND TOTAL")

            p_X1 = 1

            For X1 = LBound(v_Match) To UBound(v_Match)
                myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1 + 1, Format(Val(ArrStateQty(X1)), "########0.00"))
                p_Prvq = Val(p_Prvq) + Val(myform.MSHFlexGrid1.get_TextMatrix(p_npo, p_X1 + 1))
                p_X1 = p_X1 + 2
            Next
            ' p_X1 + 1 is now the total AMT column, which gets the sum of all state amounts.
            myform.MSHFlexGrid1.set_TextMatrix(p_npo, p_X1 + 1, Format(Val(p_Prvq), "########0.00"))
        End If
        ' The connection is closed here, since the remaining steps only lay out the grid and write
        ' the log.
        cn.Close()

        ' A final empty row is added, row 0 is kept fixed as the header, and the current cell
        ' moves to the first data row.
        p_npo = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = p_npo + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        'Write ODBC User Activity Log
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' p_2 is still unset when letterformat is not 0, as no progress window was opened.
        pmsCloseProcess(p_2)

        myform.Show()
        ' myform is passed by value, so clearing it drops only this sub's reference and leaves the
        ' caller's form as it is.
        myform = Nothing


        Exit Sub

        MsgBox(Err.Description & " " & Err.Number)
        Resume Next


    End Sub    ' procedure SK_TargetStateReport_g190318 WITH THIS PROCEDURE
#End Region

End Class

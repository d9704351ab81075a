#Region "Declarations"
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility.VB6
#End Region

Partial Public Class PmsMGTReportNet4
    '**********************************************************************************************************************
    '*                FUNCTIONS FOR REPORTS CREATED FOR MANAGERS NEEDS....
    '**********************************************************************************************************************

    Public Sub SK_TargetStateReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal p_d As Integer, ByVal LoginOperator As String, _
Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim StateList As String
        Dim sstate As String
        Dim cnt As Integer
        ' From here each failing statement is skipped and the next one runs, so a failed query or
        ' grid call leaves cells blank or zero instead of stopping the report.
        On Error Resume Next
        Dim ErrObj As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        Dim pnoarray() As Object
        Dim i, cntr As Integer
        Dim J As Long
        Dim l2 As Long
        Dim m2 As Integer
        Dim pname As String
        Dim metmsg As String
        Dim incr As Integer
        Dim d1, d2 As Integer
        Dim pr1 As Double
        Dim am1 As Double
        Dim quantity() As Object
        Dim amount() As Object
        Dim pvarstate As Object
        Dim rstate1 As New ADODB.Recordset
        Dim rsupd As New ADODB.Recordset
        Dim strState As New ADODB.Recordset
        With myform
            ' The label font is rebuilt with the same name and size but bold. The label shows the
            ' range as dd/MM/yy, while the queries use p_Dt1 and p_Dt2 as passed.
            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "|| TARGET DETAIL REPORT STATE WISE ||"
            .Label3.Text = "Target Detail Report State Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' p_d sizes the state arrays below, so a negative count is raised to zero.
            If p_d < 0 Then
                p_d = 0
            End If
            ' The grid is reset to one header row with only the product-name column, and each
            ' state then appends two columns to its right.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 1
            .MSHFlexGrid1.set_Cols(1)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            ReDim quantity(0 To (StateList - 1))
            ReDim amount(0 To (StateList - 1))
            ' P_TPROD1 is placed as is inside the IN list, so it must already be a comma-separated
            ' list of state numbers. Sorting by name fixes the column order.
            pvarstate = "Select * From State Where StatenO IN (" & P_TPROD1 & ") ORDER BY STATENAME"
            strState = New ADODB.Recordset
            strState.Open(pvarstate, cn1, ADODB.CursorTypeEnum.adOpenStatic)
            ' pnoarray holds p_d state numbers (indexes 0 to p_d - 1), while quantity and amount
            ' get one slot more. The loops below use the same index in all three.
            ReDim pnoarray(0 To p_d - 1)
            ReDim quantity(0 To p_d)
            ReDim amount(0 To p_d)
            cntr = 0
            Do While Not strState.EOF
                rstate1 = New ADODB.Recordset
                ' Each state is looked up again by name, with single quotes doubled for the SQL
                ' literal, to read its Stateno. The number goes into pnoarray at the next position
                ' and into sstate as a quoted list such as '3','7'.
                rstate1.Open("Select * From State Where Statename = '" & Replace(strState.Fields("STATENAME").Value & "", "'", "''") & "'", cn1, ADODB.CursorTypeEnum.adOpenStatic)
                pvarstate = rstate1.Fields("Stateno").Value
                pnoarray(cntr) = pvarstate
                cntr = cntr + 1
                If sstate = "" Then
                    sstate = "'" & pvarstate & "'"
                Else
                    sstate = sstate + "," + "'" & pvarstate & "'"
                End If
                If Not IsNothing(rstate1) Then
                    If rstate1.State = 1 Then
                        rstate1.Close()
                    End If
                    rstate1 = Nothing
                End If
                ' The column count before the addition is the index of the first new column.
                ' Column 0 is the product, so state k (from 0) takes quantity column 1 + 2k and
                ' amount column 2 + 2k, which is columns 1 to 6 for three states.
                i = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(i + 2)
                .MSHFlexGrid1.set_TextMatrix(0, i, strState.Fields("STATENAME").Value & " (Q)")
                .MSHFlexGrid1.set_ColWidth(i, 2000)
                .MSHFlexGrid1.set_ColAlignment(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
                .MSHFlexGrid1.set_ColAlignmentFixed(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
                .MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
                .MSHFlexGrid1.set_ColWidth(i + 1, 1500)
                .MSHFlexGrid1.set_ColAlignment(i + 1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
                .MSHFlexGrid1.set_ColAlignmentFixed(i + 1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
                strState.MoveNext()
            Loop
            If Not IsNothing(strState) Then
                If strState.State = 1 Then
                    strState.Close()
                End If
                strState = Nothing
            End If
            ' After n states the grid has 1 + 2n columns, so the total pair lands at 1 + 2n and 2
            ' + 2n, for example 7 and 8 with three states.
            i = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(i + 2)
            .MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL(Q)")
            .MSHFlexGrid1.set_ColAlignment(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            ' i is above 3 only with two or more states (i = 5 for two). With a single state the
            ' totals would repeat its own columns, so they are shrunk to width 1.
            If i > 3 Then
                .MSHFlexGrid1.set_ColWidth(i, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(i, 1)
            End If
            .MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
            .MSHFlexGrid1.set_ColAlignment(i + 1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            .MSHFlexGrid1.set_ColAlignmentFixed(i + 1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            If i > 3 Then
                .MSHFlexGrid1.set_ColWidth(i + 1, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(i + 1, 1)
            End If
            rsupd = New ADODB.Recordset
            ' Rows are the distinct products with target detail in any chosen state for a target
            ' month in the range, ordered by group then name. The dates sit between # signs as
            ' date literals.
            rsupd.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname " & _
            "From Target,Targetdetail,Product,District,Area,State Where Target.targetno = Targetdetail.targetno And Targetdetail.Pno = Product.Pno1 And " & _
            "Target.Districtno = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(State.Stateno) In (" & sstate & ") And " & _
            "Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname,Product.Pname ASC", cn1, ADODB.CursorTypeEnum.adOpenStatic)
            Dim k2 As Integer
            ' A static cursor gives a real record count, so with no products the row loop is
            ' skipped and only the header stays.
            k2 = rsupd.RecordCount
            If k2 > 0 Then
                Do While Not rsupd.EOF
                    ' With letterformat 0, the first record opens a progress window and keeps its
                    ' handle in incr, and each later record polls it. A True status closes the
                    ' connection and leaves the sub before the form is shown.
                    If letterformat = 0 Then
                        m2 = rsupd.AbsolutePosition
                        l2 = m2
                        pname = "Party Performance From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                        If Val(l2) = 1 Then
                            incr = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", pname)
                        Else
                            If SK_ModGlobal.pmsProcessStatus(incr, "") Then
                                cn1.Close()
                                Exit Sub
                            End If
                        End If
                        metmsg = "Gathering Information....."
                    End If
                    J = rsupd.Fields("Prdno").Value
                    pr1 = 0
                    am1 = 0
                    ' Each product row is appended at the old row count, in rsupd order, and d1
                    ' starts at the first state's quantity column.
                    d2 = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = d2 + 1
                    .MSHFlexGrid1.set_TextMatrix(d2, 0, rsupd.Fields("Product").Value)
                    d1 = 1
                    ' pvarstate is reused as the index and walks pnoarray in the order the columns
                    ' were made, so each state's sums land under its own header as d1 steps by
                    ' two.
                    For pvarstate = LBound(pnoarray) To UBound(pnoarray)
                        rstate1 = New ADODB.Recordset
                        ' Both sums cover one state, one product and the month range, where amount
                        ' is quantity times rate per detail line. With no matching lines the sums
                        ' are NULL and the cells get 0.
                        rstate1.Open("Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount " & _
                        "From Target,Targetdetail,District,Area,State Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And " & _
                        "District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(State.Stateno) = '" & pnoarray(pvarstate) & "' And Val(Targetdetail.Pno) = '" & J & _
                        "' And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# ", cn1, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(rstate1.Fields("Qty").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(d2, d1, Format(rstate1.Fields("Qty").Value, "#########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(d2, d1, 0)
                        End If
                        If Not IsDBNull(rstate1.Fields("Amount").Value) Then
                            .MSHFlexGrid1.set_TextMatrix(d2, d1 + 1, Format(rstate1.Fields("Amount").Value, "########0.00"))
                        Else
                            .MSHFlexGrid1.set_TextMatrix(d2, d1 + 1, 0)
                        End If
                        ' Totals are read back from the grid text, so they add the values as
                        ' rounded to two decimals. pr1 and am1 total this row, while quantity and
                        ' amount keep per-state totals over all products.
                        pr1 = Val(pr1) + Val(.MSHFlexGrid1.get_TextMatrix(d2, d1))
                        am1 = Val(am1) + Val(.MSHFlexGrid1.get_TextMatrix(d2, d1 + 1))
                        quantity(pvarstate) = Val(quantity(pvarstate)) + Val(.MSHFlexGrid1.get_TextMatrix(d2, d1))
                        amount(pvarstate) = Val(amount(pvarstate)) + Val(.MSHFlexGrid1.get_TextMatrix(d2, d1 + 1))
                        If Not IsNothing(rstate1) Then
                            If rstate1.State = 1 Then
                                rstate1.Close()
                            End If
                            rstate1 = Nothing
                        End If
                        d1 = d1 + 2
                    Next pvarstate
                    ' Format returns a string, so these tests always pass and the row totals land
                    ' in the total pair, since d1 is now 1 + 2n.
                    If Not IsDBNull(Format(Val(pr1), "########0.00")) Then
                        .MSHFlexGrid1.set_TextMatrix(d2, d1, Format(Val(pr1), "########0.00"))
                    End If
                    If Not IsDBNull(Format(Val(am1), "########0.00")) Then
                        .MSHFlexGrid1.set_TextMatrix(d2, d1 + 1, Format(Val(am1), "########0.00"))
                    End If
                    cnt = cnt + 1
                    rsupd.MoveNext()
                Loop
            End If
            If Not IsNothing(rsupd) Then
                If rsupd.State = 1 Then
                    rsupd.Close()
                End If
                rsupd = Nothing
            End If
            ' The grand total needs more than one product row. Two rows are appended and only the
            ' second is filled, leaving a blank row above it. Only the amount cells get yellow
            ' totals, and the quantity columns stay empty.
            If Val(cnt) > 1 Then
                pr1 = 0
                am1 = 0
                d2 = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = d2 + 1
                d2 = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = d2 + 1
                .MSHFlexGrid1.row = d2
                .MSHFlexGrid1.col = 0
                .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                .MSHFlexGrid1.set_TextMatrix(d2, 0, "G TOTAL : ")
                d1 = 1
                For pvarstate = LBound(pnoarray) To UBound(pnoarray)
                    .MSHFlexGrid1.row = d2
                    .MSHFlexGrid1.col = d1 + 1
                    .MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(d2, d1 + 1, Format(Val(amount(pvarstate)), "########0.00"))
                    am1 = Val(am1) + Val(.MSHFlexGrid1.get_TextMatrix(d2, d1 + 1))
                    d1 = d1 + 2
                Next
                ' After the loop d1 + 1 is the total AMT column, which gets the sum of all state
                ' amounts.
                .MSHFlexGrid1.set_TextMatrix(d2, d1 + 1, Format(Val(am1), "########0.00"))
            End If
            ' A final empty row is added, row 0 stays fixed as the header, and the current cell
            ' moves to the first data row.
            d2 = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = d2 + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' The log receives the caption and at most the first 200 characters of the label.
            Call WriteUserlog(.Text, VB.Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' incr is still 0 when letterformat is not 0, since no progress window was opened
            ' then.
            Call SK_ModGlobal.pmsCloseProcess(incr)
            .Show()
        End With
        cn1.Close()
        rstate1 = Nothing : rsupd = Nothing
        strState = Nothing
        ' The recordset references are dropped before a forced collection, so the COM objects
        ' behind them can be freed.
        System.GC.Collect()
    End Sub
End Class

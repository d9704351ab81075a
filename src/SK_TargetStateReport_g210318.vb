' Fills the form's flex grid with a product-by-state target report: for each chosen state it shows
' the summed target quantity and the quantity × rate amount within a month range, then per-product
' totals and a grand total row. The main routine first reads the chosen state numbers and adds a
' quantity/amount column pair per state. It then lists every product targeted in those states and
' runs one sum query per product and state. Arrays carry the state numbers (x1) and the running
' column totals (x2 quantity, x3 amount) from the header pass to the row pass and the grand total.
' SK_OpenWithParams runs most queries with dates and state numbers bound as positional ADO
' parameters.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4

    Public Sub SK_TargetStateReport_g210318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal p_d As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any statement that raises an error is skipped and execution continues with the next one.
        On Error Resume Next
        'Declare Veriable
        Dim cnn As New ADODB.Connection
        Dim e, g, n, o, s As Object
        Dim k As Double
        Dim MP As Double
        Dim P1 As String
        Dim pno As Double

        Dim i, j As Integer

        Dim temp_PacInQty As Double
        Dim temp_LsInQty As Double
        Dim k11 As String
        Dim k1 As Double

        ADOStrcnn = constring
        cnn.Open(constring)
        myform.Label3.Text = "TARGET DETAIL REPORT STATE WISE "
        'Object for Recordset

        Dim rs_PacName As New ADODB.Recordset
        Dim rs_PacQty As New ADODB.Recordset
        Dim rs_PacQty1 As New ADODB.Recordset
        ' x1 is indexed 0 to p_d - 1, one slot per chosen state (p_d is their count), and the
        ' per-state loops visit every slot.
        If p_d < 0 Then
            p_d = 0
        End If


        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        Dim x1() As Object
        ' MP is never assigned, so these start as empty arrays and are resized with ReDim once p_d
        ' is known.
        Dim x2(MP - 1) As Object
        Dim x3(MP - 1) As Object
        ' Parsing with the invariant culture reads the date strings the same way on any machine
        ' locale; the dates are then bound as Date parameters rather than placed in the SQL text.
        Dim dtFrom As Date = DateTime.Parse(p_Dt1, System.Globalization.CultureInfo.InvariantCulture)
        Dim dtTo As Date = DateTime.Parse(p_Dt2, System.Globalization.CultureInfo.InvariantCulture)
        Dim stateValues As New System.Collections.Generic.List(Of Object)
        Dim statePlaceholders As String = ""
        ' P_TPROD1 is a comma list whose items may carry single quotes; each non-empty item
        ' becomes one bound value and one ? marker. Example: "'3', '7'" gives values 3 and 7 and
        ' markers "?,?".
        For Each statePart As String In CStr(P_TPROD1 & "").Split(","c)
            Dim stateItem As String = statePart.Trim().Trim("'"c)
            If stateItem <> "" Then
                stateValues.Add(stateItem)
                If statePlaceholders = "" Then
                    statePlaceholders = "?"
                Else
                    statePlaceholders = statePlaceholders & ",?"
                End If
            End If
        Next
        P1 = "Select * From State Where StatenO IN (" & statePlaceholders & ") ORDER BY STATENAME"
        Dim rs_destination As New ADODB.Recordset
        SK_OpenWithParams(rs_destination, cnn, P1, stateValues.ToArray())

        ' x1 holds one state number per slot; x2 and x3 accumulate the quantity and amount column
        ' totals over all products.
        ReDim x1(p_d - 1)
        ReDim x2(p_d)
        ReDim x3(p_d)
        Dim ctr1 As String
        ctr1 = 0
        Dim s1 As String

        Do While Not rs_destination.EOF
            ' The state number is looked up again by name, with embedded quotes doubled. It is
            ' stored in x1, where its slot matches the column pair added below, and in s1 as a
            ' quoted list for the product query.
            rs_PacName.Open("Select * From State Where Statename = '" & Replace(rs_destination.Fields("STATENAME").Value & "", "'", "''") & "'", cnn, ADODB.CursorTypeEnum.adOpenStatic)
            k = rs_PacName.Fields("Stateno").Value
            x1(ctr1) = k
            ctr1 = ctr1 + 1
            If s1 = "" Then
                s1 = "'" & k & "'"
            Else
                s1 = s1 & "," & "'" & k & "'"
            End If
            rs_PacName.Close()
            ' Each state appends two columns at the current right edge, quantity then amount. With
            ' two states the layout is 0 product, 1–2 first state, 3–4 second state.
            i = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(i + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, rs_destination.Fields("STATENAME").Value & " (Q)")

            myform.MSHFlexGrid1.set_ColWidth(i, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(i, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)

            myform.MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(i + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(i + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i + 1, 1)
            rs_destination.MoveNext()
        Loop

        i = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(i + 2)
        myform.MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL(Q)")
        myform.MSHFlexGrid1.set_ColAlignment(i, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i, 1)
        ' i is 1 + 2 × the number of states. With one state i is 3 and the total pair gets width
        ' 1, since it would only repeat that state's figures; from two states (i = 5) the pair is
        ' shown at 1500.
        If i > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(i, 1)
        End If

        myform.MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
        myform.MSHFlexGrid1.set_ColAlignment(i + 1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(i + 1, 1)
        If i > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(i + 1, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(i + 1, 1)
        End If

        ' Lists each distinct product with a target in any listed state within the month range,
        ' ordered by group then name; the two ? markers take dtFrom and dtTo.
        SK_OpenWithParams(rs_PacQty, cnn, "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target,Targetdetail,Product,District,Area,State Where Target.targetno = Targetdetail.targetno And Targetdetail.Pno = Product.Pno1 And Target.Districtno = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(State.Stateno) In (" & s1 & ") And Target.Targetmonth Between ? And ? Order By Product.Groupname,Product.Pname ASC", New Object() {dtFrom, dtTo})
        Dim mk As Double
        ' RecordCount is usable here because SK_OpenWithParams opens a static cursor.
        mk = rs_PacQty.RecordCount
        If mk > 0 Then
            'City & City wise Qty
            Do While Not rs_PacQty.EOF
                ' The progress window is driven only when letterformat is 0.
                If letterformat = 0 Then
                    e = rs_PacQty.AbsolutePosition
                    g = e
                    n = "Party Performance From " & cdt1 & " To " & cdt2
                    ' The first record opens the progress window. On later records, a True from
                    ' pmsProcessStatus stops the report, and the open recordsets and connection
                    ' are closed before leaving.
                    If Val(g) = 1 Then
                        o = pmsSetProcess("Please Wait !!! Preparing Report.....", n)
                    Else
                        If pmsProcessStatus(o, "") Then
                            rs_PacQty.Close()
                            rs_destination.Close()
                            cnn.Close()
                            Exit Sub
                        End If
                    End If
                    s = "Gathering Information....."
                End If

                pno = rs_PacQty.Fields("Prdno").Value
                temp_PacInQty = 0
                temp_LsInQty = 0
                j = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = j + 1
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, rs_PacQty.Fields("Product").Value)
                ' k11 is the column of the current state's quantity cell. It starts at 1 and steps
                ' by 2, so it stays on the column pair that matches slot k of x1.
                k11 = 1

                'City,State Qty Total
                For k = LBound(x1) To UBound(x1)
                    ' One aggregate query per product and state: Qty is the summed target quantity
                    ' and Amount the sum of quantity × rate, both within the date range.
                    SK_OpenWithParams(rs_PacName, cnn, "Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target,Targetdetail,District,Area,State Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(State.Stateno) = '" & x1(k) & "' And Val(Targetdetail.Pno) = '" & pno & "' And Target.Targetmonth Between ? And ? ", New Object() {dtFrom, dtTo})
                    ' The sums are NULL when the product has no target in that state and then show
                    ' as 0. Otherwise they show two decimals, so 1234.5 appears as 1234.50.
                    If Not IsDBNull(rs_PacName.Fields("Qty").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, k11, Format(rs_PacName.Fields("Qty").Value, "#########0.00"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(j, k11, 0)
                    End If

                    ' AMOUNT
                    If Not IsDBNull(rs_PacName.Fields("Amount").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(j, k11 + 1, Format(rs_PacName.Fields("Amount").Value, "########0.00"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(j, k11 + 1, 0)
                    End If

                    ' TOTAL PACKING QUANTITY
                    temp_PacInQty = Val(temp_PacInQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, k11))
                    ' TOTAL PACKING AMOUNT
                    temp_LsInQty = Val(temp_LsInQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, k11 + 1))

                    ' Column totals are read back from the grid text, so they add the same
                    ' two-decimal figures the user sees.
                    x2(k) = Val(x2(k)) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, k11))
                    x3(k) = Val(x3(k)) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, k11 + 1))
                    rs_PacName.Close()
                    ' After the last state, k11 points at the row's total quantity column; with
                    ' two states it is 5.
                    k11 = k11 + 2
                Next k


                'City INward Total Quantity(TP)
                myform.MSHFlexGrid1.set_TextMatrix(j, k11, Format(temp_PacInQty, "########0.00"))

                'City INward Total Amount(TP)
                myform.MSHFlexGrid1.set_TextMatrix(j, k11 + 1, Format(Val(temp_LsInQty), "########0.00"))

                k1 = k1 + 1
                rs_PacQty.MoveNext()
            Loop
        End If
        rs_PacQty.Close()

        ' A grand total is added only when two or more products were listed. It goes on a new row
        ' after one blank row, and only its amount cells are filled, from x3.
        If Val(k1) > 1 Then

            temp_PacInQty = 0
            temp_LsInQty = 0

            j = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = (j) + 1
            j = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = (j) + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 0, "GRAND TOTAL")
            k11 = 1
            For k = LBound(x1) To UBound(x1)


                myform.MSHFlexGrid1.set_TextMatrix(j, k11 + 1, Format(Val(x3(k)), "########0.00"))
                temp_LsInQty = Val(temp_LsInQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(j, k11 + 1))
                k11 = k11 + 2
            Next k
            ' The last figure, the sum of all state amounts, goes in the total amount column.
            myform.MSHFlexGrid1.set_TextMatrix(j, k11 + 1, Format(Val(temp_LsInQty), "########0.00"))

        End If

        cnn.Close()

        ' A trailing empty row is appended, the header row is fixed, and the current cell is set
        ' to row 1, column 0.
        j = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = j + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        ' The report title, cut to 200 characters, is written to the user log before the progress
        ' window is closed and the form is shown.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        Call pmsCloseProcess(o)
        myform.Show()
        myform = Nothing
        Exit Sub

PError:

        MsgBox(Err.Description & " " & Err.Number)
        Resume Next

    End Sub

    ''' <summary>
    ''' Runs sql through an ADODB Command whose parameters are appended in the order of values, so
    ''' values must match the ? markers from left to right. Dates are bound as adDate; any other
    ''' value is converted to a string and bound as adVarWChar.
    ''' </summary>
    Private Sub SK_OpenWithParams(ByVal rs As ADODB.Recordset, ByVal cnn As ADODB.Connection, ByVal sql As String, ByVal values As Object())
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cnn
        cmd.CommandText = sql
        For Each v As Object In values
            If TypeOf v Is Date Then
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, v))
            Else
                Dim t As String = CStr(v)
                ' The size is the string length with a minimum of 1, so an empty string still gets
                ' a positive size.
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(t.Length, 1), t))
            End If
        Next
        ' The static cursor lets callers read RecordCount and AbsolutePosition.
        rs.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
    End Sub

End Class

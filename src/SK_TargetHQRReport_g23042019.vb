Imports System.Drawing
Imports ADODB

Partial Public Class PmsMGTReportNet4

#Region "SK_T"

    ''' <summary>
    ''' Builds a product-by-headquarters target grid on myform.MSHFlexGrid1 for the period. It has
    ''' one row per product, a quantity and amount column pair per district in P_TPROD1, and a
    ''' totals pair. A grand-total row is added when there are two or more products. P_TPROD1 must
    ''' be a comma list that fits inside an SQL IN (...) clause, and p_d gives the district count
    ''' used to size the arrays.
    ''' </summary>
    Sub SK_TargetHQRReport_g23042019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal p_d As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim bh_strsql1 As String
        Dim colwise As Integer
        Dim pact As String
        Dim CntC2 As Integer
        Dim rw As Integer
        Dim scol As Integer
        Dim prcd, kpact As String
        Dim k As Double
        Dim x2 As Integer
        Dim TQty, TAmt As Double
        Dim p As Integer
        Dim reccnt As Integer
        Dim rwcnt As Integer
        Dim rowcnt As Integer
        Dim distr1, Wfdistrno As String


        ' Errors do not end the report: a failing statement is skipped and the next one runs, so a
        ' failed query or grid call just leaves its cells unwritten.
        On Error Resume Next

        Dim ood As New ADODB.Connection
        ADOStrcnn = constring
        ood.Open(constring)


        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)
        myform.Label3.Text = "TARGET DETAIL REPORT HQR WISE"

        Dim otemprs As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim otemprs8 As New ADODB.Recordset

        ' Only the end date is rebuilt here, month-first, from cdt2. p_Dt1 is used as passed, so
        ' it must already be month-first text for the #...# literals below.
        p_Dt2 = Format(cdt2, "MM/dd/yyyy")

        ' rw and p_d carry the district count. For example, p_d = 3 gives DistnoC(0 To 2) and
        ' QtyTotal/AmtTotal(0 To 3), and the district loops below walk DistnoC's bounds only.
        rw = p_d
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)

        Dim DistnoC() As Object
        If rw > 0 Then
            ReDim DistnoC(rw - 1)
        End If
        Dim QtyTotal(rw - 1) As Object
        Dim AmtTotal(rw - 1) As Object

        If rw = 0 Then
            ReDim DistnoC(p_d)
        End If
        ReDim QtyTotal(p_d)
        ReDim AmtTotal(p_d)

        CntC2 = 0
        Dim otemprs1_c As New ADODB.Recordset
        ' Districts come back ordered by name, and that order fixes both the column pairs and the
        ' DistnoC slots, so column pair k always belongs to DistnoC(k).
        bh_strsql1 = "Select * From District Where DistrictnO in (" & P_TPROD1 & ") order by DISTRICTNAME"
        otemprs1_c.Open(bh_strsql1, ood, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Do While otemprs1_c.EOF = False
            ' Each district row is read again by its number through the ? placeholder. Its
            ' Districtno goes into DistnoC and into Wfdistrno, a quoted list such as '4','7' with
            ' any quote doubled, which the product query uses.
            otemprs = AsmOpenStaticRecordset(ood, "Select * From District Where Districtno = ?", New List(Of Object) From {Val(otemprs1_c.Fields("DISTRICTNO").Value & "")})
            distr1 = otemprs.Fields("Districtno").Value
            DistnoC(CntC2) = distr1
            CntC2 = CntC2 + 1

            If Wfdistrno = "" Then
                Wfdistrno = "'" & Replace(distr1, "'", "''") & "'"
            Else
                Wfdistrno = Wfdistrno & "," & "'" & Replace(distr1, "'", "''") & "'"
            End If

            otemprs.Close()
            ' Each district appends two columns at the current end of the grid. With three
            ' districts that gives columns 1-2, 3-4 and 5-6, and the totals pair lands at 7-8.
            colwise = myform.MSHFlexGrid1.get_Cols()

            myform.MSHFlexGrid1.set_Cols(colwise + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, colwise, otemprs1_c.Fields("DISTRICTNAME").Value & "(Q)")
            myform.MSHFlexGrid1.set_ColWidth(colwise, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(colwise, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(colwise, 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, colwise + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(colwise + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(colwise + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(colwise + 1, 1)
            otemprs1_c.MoveNext()
        Loop
        colwise = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(colwise + 2)
        myform.MSHFlexGrid1.set_TextMatrix(0, colwise, "TOTAL(Q)")
        myform.MSHFlexGrid1.set_ColAlignment(colwise, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(colwise, 1)
        ' colwise > 3 needs at least two districts. With a single district the totals would equal
        ' that district's figures, so the pair is shrunk to width 1.
        If colwise > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(colwise, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(colwise, 1)
        End If

        myform.MSHFlexGrid1.set_TextMatrix(0, colwise + 1, "AMT")
        myform.MSHFlexGrid1.set_ColAlignment(colwise + 1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(colwise + 1, 1)
        If colwise > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(colwise + 1, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(colwise + 1, 1)
        End If

        ' Product rows are the distinct products with any target line for the chosen districts in
        ' the period, ordered by group then product name. A product without targets there gets no
        ' row.
        rs3.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target,Targetdetail,Product,District" & " Where Target.targetno = Targetdetail.targetno And Targetdetail.Pno = Product.Pno1 And Target.Districtno = District.Districtno And Val(District.Districtno) In (" & Wfdistrno & ")" & "" & " And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname,Product.Pname ASC", ood, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        Dim rs3rcnt As Integer
        rs3rcnt = rs3.RecordCount
        If rs3rcnt > 0 Then
            Do While rs3.EOF = False
                ' Progress is shown only for letterformat 0. The first product opens the progress
                ' window, and for each later product a True from pmsProcessStatus closes the
                ' recordset and connection and leaves before the log is written.
                If letterformat = 0 Then
                    scol = rs3.AbsolutePosition
                    p = scol
                    pact = "TARGET DETAIL REPORT HQR WISE FROM " & cdt1 & " To " & cdt2
                    If Val(p) = 1 Then
                        rowcnt = pmsSetProcess("Please Wait !!! Preparing Report.....", pact)
                    Else
                        If pmsProcessStatus(rowcnt, "") = True Then
                            rs3.Close()
                            ood.Close()
                            Exit Sub
                        End If
                    End If
                    prcd = "Gathering Information....."
                End If

                kpact = rs3.Fields("Prdno").Value

                TQty = 0
                TAmt = 0

                rwcnt = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rwcnt + 1
                myform.MSHFlexGrid1.set_TextMatrix(rwcnt, 0, rs3.Fields("Product").Value)
                x2 = 1
                ' For each district k the query sums quantity and quantity × rate for this product
                ' and period. A NULL sum, meaning no matching lines, is written as 0.
                For k = LBound(DistnoC) To UBound(DistnoC)
                    otemprs.Open("Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target,Targetdetail,District" & " Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And Val(District.Districtno) = '" & Replace(DistnoC(k) & "", "'", "''") & "'" & " And Val(Targetdetail.Pno) = '" & Replace(kpact, "'", "''") & "' And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# ", ood, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    If IsDBNull(otemprs.Fields("Qty").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2, otemprs.Fields("Qty").Value)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2, 0)
                    End If
                    If IsDBNull(otemprs.Fields("Amount").Value) = False Then
                        myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2 + 1, Format(otemprs.Fields("Amount").Value, "########0.00"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2 + 1, 0)
                    End If
                    ' Totals are read back from the grid text, so they add the two-decimal amounts
                    ' as shown; for example, 100.50 and 99.50 give a row AMT of 200.00. Row totals
                    ' go in the pair after the last district, while QtyTotal(k) and AmtTotal(k)
                    ' carry column totals across products.
                    TQty = Val(TQty) + Val(myform.MSHFlexGrid1.get_TextMatrix(rwcnt, x2))
                    TAmt = Val(TAmt) + Val(myform.MSHFlexGrid1.get_TextMatrix(rwcnt, x2 + 1))
                    QtyTotal(k) = Val(QtyTotal(k)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rwcnt, x2))
                    AmtTotal(k) = Val(AmtTotal(k)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rwcnt, x2 + 1))
                    otemprs.Close()
                    x2 = x2 + 2
                Next k

                myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2, TQty)
                myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2 + 1, Format(Val(TAmt), "########0.00"))
                reccnt = reccnt + 1
                rs3.MoveNext()
            Loop
        End If

        rs3.Close()

        ' reccnt counts product rows, so a single product gets no grand total. Of the two rows
        ' appended, the first stays blank as a spacer and the second holds the label.
        If Val(reccnt) > 1 Then

            TQty = 0

            TAmt = 0
            rwcnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rwcnt + 1
            rwcnt = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rwcnt + 1
            myform.MSHFlexGrid1.set_TextMatrix(rwcnt, 0, "GRAND TOTAL")
            x2 = 1
            ' Each district's amount column and the overall amount are filled from AmtTotal; the
            ' quantity cells of this row are left empty.
            For k = LBound(DistnoC) To UBound(DistnoC)
                myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2 + 1, Format(Val(AmtTotal(k)), "########0.00"))
                TAmt = Val(TAmt) + Val(myform.MSHFlexGrid1.get_TextMatrix(rwcnt, x2 + 1))
                x2 = x2 + 2
            Next k
            myform.MSHFlexGrid1.set_TextMatrix(rwcnt, x2 + 1, Format(Val(TAmt), "########0.00"))
        End If
        ood.Close()
        ' A trailing empty row is added before FixedRows is set, and the cursor is then placed on
        ' the first data row's name cell.
        rwcnt = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = rwcnt + 1
        myform.MSHFlexGrid1.FixedRows = 1

        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.Show()

        ' The log gets the form caption and the heading cut to 200 characters. pmsCloseProcess
        ' then receives rowcnt, which stays 0 when letterformat is nonzero.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        pmsCloseProcess(rowcnt)
        ' Only the local ByVal parameter is cleared; the caller's reference to the form is
        ' untouched.
        myform = Nothing
    End Sub


#End Region


End Class

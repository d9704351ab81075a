' Builds a headquarters-wise monthly sample allocation report in the grid of the passed form. It
' opens an ADO connection and settles the date range, either from the company year bounds plus a
' date dialog or from the dates passed in. It turns that range into month labels and has the user
' tick districts in SK_frmCusparty. For each ticked district with allocated products it writes a
' yellow heading row, one row per product with monthly quantity sums and a row total, and an HQR
' TOTAL row. A GRAND TOTAL row follows when more than one district produced rows. The dates go
' through cdt1, cdt2 and h_cdt1 and the connection string through ADOStrcnn, none of which are
' declared in this method.
Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4
	
    ''' <summary>
    ''' Myform is late-bound under Option Strict Off, so it must expose MSHFlexGrid1, Label3, Text
    ''' and Show at run time.
    ''' </summary>
    Public Sub SK_SampAllocationHQR(ByVal Myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs with whatever state is left, so a
        ' failed query does not stop the loops.
        On Error Resume Next
        Dim SQLQuery As String
        Dim rs As Recordset
        Dim RsDist As Recordset
        Dim Rscon As New ADODB.Connection
        Dim akno As String
        Dim akdt1 As String
        Dim akdt2 As String
        Dim rno As Integer
        Dim ucol As Integer
        Dim i As Integer
        Dim RecCount As Integer
        Dim Mon As Integer
        Dim qty As Double
        Dim total As Double
        ' baamt holds the month labels, baqty the per-month sums for the current district, and
        ' batotal the per-month sums across all printed districts.
        Dim baamt() As Object
        Dim baqty() As Object
        Dim batotal() As Object
        Dim progame As String

        Dim clsErr As New clsPmsErrorLog

        Dim lcnt As Integer
        Dim mnth As String


        rs = New ADODB.Recordset
        RsDist = New ADODB.Recordset

        ADOStrcnn = constring

        Rscon.Open(constring)

        ' The grid is emptied before any dialog, so a cancelled run leaves an empty grid.
        Myform.mshflexgrid1.rows = 0
        Myform.mshflexgrid1.set_cols(0)

        With Myform
            'initialsation of variable
            cdt1 = cddt1
            cdt2 = cddt2

            ' When UseReportDateUniv is False, the company year bounds replace a missing date, and
            ' the date dialog is always shown. Otherwise the dialog appears only when a date is
            ' missing.
            If UseReportDateUniv = False Then
                Dim RsCompany As ADODB.Recordset
                RsCompany = New Recordset
                SQLQuery = "SELECT yearfrom, yearto,prefix From company"
                RsCompany.Open(SQLQuery, Rscon, CursorTypeEnum.adOpenStatic)
                ' #12:00:00 AM# is the default Date value, so an unset date parameter takes this
                ' branch.
                If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                    cdt1 = RsCompany("yearfrom").Value
                    Call cdt1.AddDays(-1)
                    cdt2 = RsCompany("yearto").Value
                    Call cdt1.AddDays(1)

                    h_cdt1 = RsCompany("yearfrom").Value
                    Call cdt1.AddDays(-1)
                Else
                    cdt1 = cddt1
                    cdt2 = cddt2
                End If
                RsCompany.Close()
                ' A dialog result of 5 closes the connection and ends the report before anything
                ' is drawn.
                If SK_CallDateDialog(constring, 0) = 5 Then Rscon.Close() : Exit Sub
            Else
                If Not IsDate(cdt1) Or cdt1 = #12:00:00 AM# Or Not IsDate(cdt2) Or cdt2 = #12:00:00 AM# Then
                    If SK_CallDateDialog(constring, 0) = 5 Then Rscon.Close() : Exit Sub
                End If
            End If


            akdt1 = Format(cdt1, "MM/dd/yyyy")
            akdt2 = Format(cdt2, "MM/dd/yyyy")

            cddt1 = cdt1
            cddt2 = cdt2
            .Text = "HQtr Wise Sample Allocation"
            .Label3.Text = "HQtr Wise Sample Allocation From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' One month a step from the first date: baamt holds "Apr 19" for the columns, mnth
            ' the quoted "Apr19" list.
            Dim mDate As Date = DateSerial(Year(cdt1), Month(cdt1), 1)
            Do While mDate <= cdt2
                ReDim Preserve baamt(Mon)
                baamt(Mon) = Format(mDate, "MMM yy")
                mnth = mnth & IIf(mnth = "", "", ",") & "'" & Format(mDate, "MMMyy") & "'"
                Mon = Mon + 1
                mDate = DateAdd("m", 1, mDate)
            Loop
            ' These arrays are sized to the month count so their indices line up with baamt.
            ReDim baqty(Mon - 1)
            ReDim batotal(Mon - 1)

            rs = New Recordset
            RsDist = New Recordset
            ' The selection list is fed with the distinct district names that have allocations in
            ' the listed months. The ticks are read back later from SK_frmCusparty.MSHFlexGrid1.
            Call SK_LoadCusparty("Select Distinct District.Districtname As HQR From District INNER JOIN Sampleallocation On District.Districtno = Sampleallocation.District Where Format(Sampleallocation.Formonth,'MMMYY') In (" & mnth & ")", 0, "SELECT HQTR", "3000", "1", 1, Rscon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

            ' A checked reject box in the selection form ends the report with the grid still
            ' empty.
            If SK_frmCusparty.cbCheckReject.Checked Then
                Rscon.Close()
                Exit Sub
            End If

            .MSHFlexGrid1.Clear()

            ' The header row is fixed. Column 0 holds product names, and each later column is
            ' added by growing Cols by one.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.FixedRows = 1

            .MSHFlexGrid1.set_Cols(1)

            .MSHFlexGrid1.set_TextMatrix(0, 0, "Product Name")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ' One right-aligned column is added per month, with an upper-cased header such as "APR
            ' 19". The TOTAL column comes last, so three months give columns 0 to 4.
            For i = LBound(baamt) To UBound(baamt)
                ucol = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(ucol + 1)
                .MSHFlexGrid1.set_TextMatrix(0, ucol, UCase(baamt(i)))
                .MSHFlexGrid1.set_ColWidth(ucol, 1600)
                .MSHFlexGrid1.set_ColAlignment(ucol, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(ucol, 1)

            Next

            ucol = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(ucol + 1)
            .MSHFlexGrid1.set_TextMatrix(0, ucol, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(ucol, 1600)
            .MSHFlexGrid1.set_ColAlignment(ucol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(ucol, 1)

            Dim i1 As Integer

            ' Row 0 of the selection grid is skipped. A row counts as ticked when column 1
            ' converts to 1, and its district name is in column 2.
            For i1 = 1 To SK_frmCusparty.MSHFlexGrid1.Rows - 1

                If CDbl(SK_frmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 1)) = 1 Then
                    If RsDist.State = ObjectStateEnum.adStateOpen Then RsDist.Close()
                    ' Quotes in the name are doubled before the district number is looked up by
                    ' name.
                    RsDist.Open("Select * From District Where Districtname = '" & Replace(SK_frmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2), "'", "''") & "'", Rscon, CursorTypeEnum.adOpenStatic)
                    akno = RsDist.Fields("Districtno").Value
                    RsDist.Close()

                    If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()

                    ' The static cursor gives a usable RecordCount, which decides below whether
                    ' this district gets any rows.
                    rs.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno From Product INNER JOIN (Sampleallocationdetail INNER JOIN Sampleallocation On Sampleallocationdetail.Sno = Sampleallocation.Sno) On Sampleallocationdetail.Pno1 = Product.Pno1 Where Format(Sampleallocation.Formonth,'MMMYY') In (" & mnth & ") And VAl(Sampleallocation.District) = '" & Replace(akno, "'", "''") & "' Order By Product.Pname", Rscon, CursorTypeEnum.adOpenStatic)
                    RecCount = rs.RecordCount

                    ' Only districts with products get a heading row. lcnt counts them for the
                    ' grand-total rule.
                    If RecCount > 0 Then
                        lcnt = lcnt + 1
                        rno = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = rno + 1
                        .MSHFlexGrid1.set_TextMatrix(rno, 0, SK_frmCusparty.MSHFlexGrid1.get_TextMatrix(i1, 2))
                        .MSHFlexGrid1.Row = rno
                        .MSHFlexGrid1.Col = 0

                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

                        ' The per-district month sums restart for each district, while batotal
                        ' keeps growing.
                        For i = LBound(baamt) To UBound(baamt)
                            baqty(i) = 0
                        Next

                        ' Mon is reused here as the count of product rows for this district.
                        Mon = 0
                        Do While rs.EOF = False
                            rno = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = rno + 1
                            .MSHFlexGrid1.set_TextMatrix(rno, 0, rs.Fields("Product").Value)
                            progame = rs.Fields("Prdno").Value

                            ucol = 1
                            For i = LBound(baamt) To UBound(baamt)
                                If RsDist.State = ObjectStateEnum.adStateOpen Then RsDist.Close()
                                ' Formonth is matched in the 'MMM YY' form against the label, for
                                ' example "Apr 19". A sum over no rows returns Null, whose
                                ' ToString is "", so 0 is written instead.
                                RsDist.Open("Select Sum(Sampleallocationdetail.Quantity) As Qty From Sampleallocationdetail INNER JOIN Sampleallocation On Sampleallocationdetail.Sno = Sampleallocation.Sno Where Format(Sampleallocation.Formonth,'MMM YY') = '" & baamt(i) & "' And Val(Sampleallocationdetail.Pno1) = '" & Replace(progame, "'", "''") & "' And VAl(Sampleallocation.District) = '" & Replace(akno, "'", "''") & "'", Rscon, CursorTypeEnum.adOpenStatic)
                                If RsDist.Fields("Qty").Value.ToString <> "" Then
                                    .MSHFlexGrid1.set_TextMatrix(rno, ucol, RsDist.Fields("Qty").Value)
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(rno, ucol, 0)
                                End If
                                ' The sums are built from the grid text, converted implicitly. A
                                ' product with 10, 0 and 5 gives a row total of 15.
                                qty = Val(qty) + .MSHFlexGrid1.get_TextMatrix(rno, ucol)
                                baqty(i) = Val(baqty(i)) + .MSHFlexGrid1.get_TextMatrix(rno, ucol)
                                batotal(i) = Val(batotal(i)) + .MSHFlexGrid1.get_TextMatrix(rno, ucol)

                                RsDist.Close()

                                ucol = ucol + 1


                            Next

                            ' After the month loop, ucol points at the TOTAL column. qty is
                            ' cleared so the next product starts from zero.
                            .MSHFlexGrid1.set_TextMatrix(rno, ucol, Val(qty))
                            total = 0
                            qty = 0


                            Mon = Mon + 1

                            rs.MoveNext()

                        Loop

                        ' HQR TOTAL is written only for more than one product, since a single
                        ' product row already equals it.
                        If Val(Mon) > 1 Then
                            rno = .MSHFlexGrid1.Rows

                            .MSHFlexGrid1.Rows = rno + 1

                            .MSHFlexGrid1.set_TextMatrix(rno, 0, "HQR TOTAL")

                            ucol = 1

                            For i = LBound(baamt) To UBound(baamt)
                                .MSHFlexGrid1.set_TextMatrix(rno, ucol, baqty(i))
                                total = Val(total) + .MSHFlexGrid1.get_TextMatrix(rno, ucol)
                                ucol = ucol + 1
                            Next

                            .MSHFlexGrid1.set_TextMatrix(rno, ucol, Val(total))

                            total = 0

                        End If

                    End If

                    rs.Close()

                End If

            Next


            ' Two rows are added, leaving a blank spacer before GRAND TOTAL, which is written only
            ' when more than one district produced rows.
            If Val(lcnt) > 1 Then
                rno = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = rno + 1
                rno = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = rno + 1

                .MSHFlexGrid1.set_TextMatrix(rno, 0, "GRAND TOTAL")

                ucol = 1

                For i = LBound(baamt) To UBound(baamt)
                    .MSHFlexGrid1.set_TextMatrix(rno, ucol, batotal(i))
                    total = Val(total) + .MSHFlexGrid1.get_TextMatrix(rno, ucol)
                    ucol = ucol + 1
                Next

                .MSHFlexGrid1.set_TextMatrix(rno, ucol, Val(total))

                total = 0

            End If

            ' A blank trailing row is appended after the data.
            rno = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = rno + 1

            ' The Else branches add a row or a column first, so the fixed row and column never use
            ' up the whole grid.
            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If

            If .MSHFlexGrid1.get_Cols() > 1 Then
                .MSHFlexGrid1.FixedCols = 1
            Else
                .MSHFlexGrid1.set_Cols(.MSHFlexGrid1.get_Cols() + 1)
                .MSHFlexGrid1.FixedCols = 1
            End If

            .Show()

            ' The log entry takes the form caption and at most the first 200 characters of the
            ' period label.
            Call WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
        End With

        ' The early exits above also close this connection before leaving.
        Rscon.Close()

    End Sub
	
End Class

' Gathers the inputs for a sale type collection report and then runs it through
' SK_SaletypeCollection_g210318. The routine settles the date range in the shared cdt1 and cdt2,
' taking it from the arguments, from the company year, or from Sk_CallDateDialog. It then lists
' the states that have credit money entries in that range and shows them through Sk_LoadCusparty.
' After that it reads the checked rows and the chosen option back from the SK_FrmCusparty grids.
' The settings are pushed onto DispRecord at a new DispStack slot before the report call, and the
' connection is closed on every exit path that reaches a close.
Partial Public Class PmsMGTReportNet4

    Sub SK_SaletypeCollection_MAIN_g210318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error makes execution continue at the next statement, so a failed query or
        ' grid read does not stop the routine.
        On Error Resume Next
        Dim dfrom, dto, qstring, adc1, adt2, i, temp, opt, si, dclaim As Object
        Dim SelstateINV, Groupstate, standard, width, criteria, options As Object
        Dim conn As New ADODB.Connection

        ' ADOStrcnn and cdt1/cdt2 are not declared here, so other code shares them.
        ADOStrcnn = constring                   'store the connection string to a global variable so that it will be accessible to all modules and forms
        conn.Open(constring)                    ' Connects to the database.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim RsCompany As New ADODB.Recordset
            Dim AgingFrom As Date
            qstring = "SELECT yearfrom, yearto,prefix From company"
            RsCompany.Open(qstring, conn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date left at its default reads as 12:00:00 AM, so an unset bound counts as missing
            ' and the company's yearfrom/yearto is used instead.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = RsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)         'Backdate or forward all date with one day,query will be use "Between" on the next statements
                cdt2 = RsCompany.Fields("yearto").Value
                cdt1.AddDays(1) 'Backdate or forward all date with one day,query will be use "Between" on the next statements
                AgingFrom = RsCompany.Fields("yearfrom").Value          'aging date (cdt1)
                cdt1.AddDays(-1)         'Backdate with one day,in order to get the date before start of year
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RsCompany.Close()
            ' The date dialog always runs in this branch, and a return of 5 closes the connection
            ' and ends the routine without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                conn.Close()
                Exit Sub
            End If
            '****************************************************************************************************************************
        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                ' When the caller's universal report dates apply, the dialog is shown only if
                ' either bound is missing.
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    conn.Close()
                    Exit Sub
                End If
            End If
        End If
        ' MM/dd/yyyy is the form placed between the # delimiters of the date literals in the state
        ' query.
        dfrom = Format(cdt1, "MM/dd/yyyy")
        dto = Format(cdt2, "MM/dd/yyyy")
        '    *******************************************************************************

        cddt1 = cdt1            'Put for LetterFormat
        cddt2 = cdt2            'Put for LetterFormat

        ' Each state appears once, and only if some moneydetail row for a party in its district
        ' chain has a positive Cramount dated within dfrom to dto.
        qstring = "Select Distinct State.Statename As State,STATE.STATENO " & _
        "From moneydetail ,Party,District,Area,State " & _
        "Where moneydetail.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno " & _
        "And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(Moneydetail.Cramount) > '0' " & _
        "And moneydetail.mdate Between #" & dfrom & "# And #" & dto & "# " & _
        "Order By State.Statename ASC"

        'CREATE SELECT CLAUSE
        SelstateINV = "SELECT TYPE"

        Groupstate = "SELECT STATE NAME, STATE NO"

        opt = "1"
        standard = "1,1"
        width = "3000"
        criteria = "5000,1000"
        options = "|SL|SUMMARY,DETAIL"

        ' Sk_LoadCusparty shows the selection form, and its results are read afterwards from
        ' SK_FrmCusparty's controls.
        Sk_LoadCusparty(qstring, 0, Groupstate, criteria, standard, 1, conn, 0, "", "", options, 1, SelstateINV, width, opt, 2, conn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' A checked reject box ends the routine with the connection closed and no report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            conn.Close()
        Else

            ' A grid with one row holds only its header, so no state met the query.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then conn.Close() : Exit Sub
            'Customer
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                'All customer
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    ' Builds a comma list from column 3 of rows whose column 1 equals 1. For
                    ' example, checked rows holding 4 and 7 give "4,7".
                    If si = "" Then
                        si = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        si = si & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    'To check if the customer is been selected
                    dclaim = dclaim + 1
                    temp = temp + 1
                End If
            Next i
            'if no selection then select all rows
            If temp = 0 Then
                ' If nothing was checked, every data row is included.
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If si = "" Then
                        si = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        si = si & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    dclaim = dclaim + 1
                Next
            End If
            ' adt2 records which of the two option rows is marked; the first row wins if both are.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                adt2 = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                adt2 = 2
            End If


            'Meaning no row was selected
            If si = "" Then conn.Close() : Exit Sub
            conn.Close()                    ' Disconnects the database.

            ' DispStack is ByRef, so the caller sees the new top. Slots 0–8 keep the title, form,
            ' connection, both date forms, the selection and the option.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sale Type Collection"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            '    *****************************************************************
            DispRecord(DispStack, 3) = CStr(dfrom)
            DispRecord(DispStack, 4) = CStr(dto)
            '    ******************************************************************
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(si)
            DispRecord(DispStack, 8) = CStr(adt2)

            SK_SaletypeCollection_g210318(myform, constring, dfrom, dto, cdt1, cdt2, si, adt2, LoginOperator, RptMenuPath, RptLegend, 0)

            Exit Sub
            MsgBox(Err.Description & " " & Err.Number)
            Resume Next
        End If
    End Sub

End Class

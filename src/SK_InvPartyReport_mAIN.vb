' Builds an invoice party report by walking the user through two selection dialogs and then
' handing the chosen filters to SK_InvPartyReport. It settles the date range first, from the
' company's financial year or a date dialog. The first Sk_LoadCusparty dialog picks invoice types
' and districts. Those choices build a party query, and a second dialog picks parties and a Party
' Wise or Combined layout. The chosen values are pushed onto the caller's DispRecord stack and
' returned with the new stack depth in a ListDictionary under keys "1" and "2".
Partial Public Class PmsMGTReportNet4

    Public Function SK_InvPartyReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error from here on resumes at the next statement, so a failed query or grid
        ' read does not end the function.
        On Error Resume Next
        Dim objclsPmsErrorLog As New clsPmsErrorLog
        Dim MN As New ADODB.Connection
        MN.Open(constring)
        ' myform is late-bound, so these members are resolved at run time; the host form's grid
        ' and captions are cleared before a new report fills them.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        ' cdt1 and cdt2 are declared outside this function, and everything below reads them rather
        ' than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2
        '----------------------------------------------------------------------------
        '                          Call Date From Company.
        '----------------------------------------------------------------------------
        If UseReportDateUniv = False Then
            Dim rsclsmgtrept As New ADODB.Recordset
            Dim clsmgtrepsql As String
            clsmgtrepsql = "SELECT yearfrom, yearto,prefix From company"
            rsclsmgtrept.Open(clsmgtrepsql, MN, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date left unset compares equal to "12:00:00 AM", so a missing start or end date
            ' falls back to the company year range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsclsmgtrept.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsclsmgtrept.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim clscdt1 As Date = rsclsmgtrept.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsclsmgtrept.Close()
            ' A dialog result of 5 closes the connection and ends the report with no return value.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then MN.Close() : Exit Function

            '----------------------------------------------------------------------------
            '                          Call Date from Report Date Universal
            '----------------------------------------------------------------------------
        Else
            ' Here the date dialog is shown only when the supplied range is unset or invalid.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or (Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then MN.Close() : Exit Function
            End If
        End If
        Dim varxdt1 As String
        Dim varxdt2 As String
        '------------------- Call_Date_From Dialog End -------------------

        varxdt1 = Format(cdt1, "MM/dd/yyyy")
        varxdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim varPattern As String
        Dim varSql As String
        Dim varSQL_1 As String
        Dim varSQL_2 As String
        Dim varColParaC As String
        Dim varSgTr As String
        Dim varSubTitle As String

        Dim varIncludeupto As String
        Dim varHdAlign As String
        varIncludeupto = "1"
        varHdAlign = "1,1"

        Dim varRowSet As String

        Dim varReptHead As String
        varSql = "|SL|SALE, TRANSEROUT"
        varSQL_1 = "select district.districtname,district.districtno from district order by district.districtname"
        varSQL_2 = "SELECT TYPE"

        varColParaC = "SELECT HQtr NAME, HQtr NO"

        varRowSet = "3000"
        varSubTitle = "5000,1000"
        varReptHead = "Select Invoice Type HQtr Wise Report"
        ' The first dialog offers SALE and TRANSEROUT as invoice types and the district list, and
        ' leaves the user's ticks in sk_frmcusparty's two grids.
        Call Sk_ModCusparty.Sk_LoadCusparty(varSql, 1, varSQL_2, varRowSet, varIncludeupto, 1, MN, 0, "", "", varSQL_1, 0, varColParaC, varSubTitle, varHdAlign, 1, MN, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, varReptHead, "", "", False)

        Dim varHDistrictCode As String
        Dim varCntr As Integer
        Dim varInvType As String
        Dim varHdRepNo As Integer

        ' Ticking the reject box ends the report before any query is built.
        If sk_frmcusparty.cbCheckReject.Checked = True Then
            MN.Close()
            Exit Function
        End If

        ' Column 1 holds 1 for a ticked row. Both types ticked or neither ticked gives 3 (sale and
        ' transfer-out together), only SALE gives 1, and only TRANSEROUT gives 2.
        If (sk_frmcusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And sk_frmcusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) = True Or (sk_frmcusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And sk_frmcusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) = True Then
            varInvType = 3
        ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            varInvType = 1
        ElseIf sk_frmcusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
            varInvType = 2
        End If

        Dim varChk As Integer

        varChk = 0
        ' A grid with only its header row means no districts were listed, so there is nothing to
        ' report.
        If sk_frmcusparty.MSHFlexGrid2.Rows = 1 Then
            MN.Close()
            Exit Function
        Else
            ' Column 3 codes of the ticked rows are joined with commas, so ticked rows with codes
            ' 4 and 9 give "4,9".
            For varCntr = 1 To (sk_frmcusparty.MSHFlexGrid2.Rows - 1)
                If sk_frmcusparty.MSHFlexGrid2.TextMatrix(varCntr, 1) = 1 Then
                    If varHDistrictCode = "" Then
                        varHDistrictCode = sk_frmcusparty.MSHFlexGrid2.TextMatrix(varCntr, 3)
                    Else
                        varHDistrictCode = varHDistrictCode & "," & sk_frmcusparty.MSHFlexGrid2.TextMatrix(varCntr, 3)
                    End If
                    varHdRepNo = varHdRepNo + 1
                    varChk = varChk + 1
                End If
            Next varCntr

            ' With no district ticked, every listed district is taken instead.
            If varChk = 0 Then
                For varCntr = 1 To (sk_frmcusparty.MSHFlexGrid2.Rows - 1)
                    If varHDistrictCode = "" Then
                        varHDistrictCode = sk_frmcusparty.MSHFlexGrid2.TextMatrix(varCntr, 3)
                    Else
                        varHDistrictCode = varHDistrictCode & "," & sk_frmcusparty.MSHFlexGrid2.TextMatrix(varCntr, 3)
                    End If
                    varHdRepNo = varHdRepNo + 1
                Next varCntr
            End If

            If varHDistrictCode = "" Then
                MN.Close()
                Exit Function
            End If
        End If
        '------------------------------------------

        varSql = ""
        ' The district list goes straight into IN (...). Type 3 unions the parties from sales and
        ' transfer-outs, and Union also removes parties that appear in both.
        If (CDbl(varInvType) = 1) Then
            varSql = "Select Distinct Party.Pname As Party,PARTY.PCODE From sale INNER Join  Party On sale.pcode = Party.Pcode Where Party.Partydistrict in( " & varHDistrictCode & ") And sale.invdate between # " & varxdt1 & "# and # " & varxdt2 & "#  Order By Party.Pname "
        ElseIf (CDbl(varInvType) = 2) Then
            varSql = "Select Distinct Party.Pname As Party,PARTY.PCODE From transferout INNER Join Party On transferout.pcode = Party.Pcode Where Party.Partydistrict in (" & varHDistrictCode & ") And transferout.invdate between # " & varxdt1 & "# and # " & varxdt2 & "#  Order By Party.Pname "
        ElseIf (CDbl(varInvType) = 3) Then
            varSql = "Select Distinct Party.Pname As Party,PARTY.PCODE From sale INNER Join Party On sale.pcode = Party.Pcode Where Party.Partydistrict in (" & varHDistrictCode & ") And sale.invdate between # " & varxdt1 & "# and # " & varxdt2 & "#  Union Select Distinct Party.Pname As Party,PARTY.PCODE From transferout INNER Join Party On transferout.pcode = Party.Pcode Where Party.Partydistrict in (" & varHDistrictCode & ") And transferout.invdate between # " & varxdt1 & "# and # " & varxdt2 & "#  Order By Party.Pname "
        End If

        ' The second dialog lists the matched parties with their codes and offers a Party Wise or
        ' Combined choice in its second grid.
        varSQL_2 = "SELECT PARTY, PCODE"
        varRowSet = "3000,1000"
        varIncludeupto = "1,1"
        varSql_1 = "|SL|PARTY WISE, COMBINED"
        varColParaC = "SELECT TYPE"
        varSubTitle = "2000"
        varHdAlign = "1"
        varReptHead = "Select Party Wise Party Or Combined Report"

        Call Sk_ModCusparty.Sk_LoadCusparty(varSql, 0, varSQL_2, varRowSet, varIncludeupto, 1, MN, 0, "", "", varSql_1, 1, varColParaC, varSubTitle, varHdAlign, 2, MN, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, varReptHead, "", "", False)

        If sk_frmcusparty.cbCheckReject.Checked = True Then
            MN.Close()
            Exit Function
        End If
        Dim varFrmtArray As Object
        Dim vartotrow As Integer
        vartotrow = sk_frmcusparty.MSHFlexGrid1.Rows
        ' The array is sized to the grid's row count so that index varCntr matches the grid row.
        ' Unticked rows keep their entry as Nothing unless the select-all fallback runs.
        ReDim varFrmtArray(vartotrow)
        varChk = 0
        If sk_frmcusparty.MSHFlexGrid1.Rows = 1 Then
            MN.Close()
            Exit Function
        Else
            ' Party codes from column 3 of ticked rows are gathered the same way as districts,
            ' into both the array and the comma list varSgTr.
            For varCntr = 1 To (sk_frmcusparty.MSHFlexGrid1.Rows - 1)
                If sk_frmcusparty.MSHFlexGrid1.TextMatrix(varCntr, 1) = 1 Then
                    varFrmtArray(varCntr) = sk_frmcusparty.MSHFlexGrid1.TextMatrix(varCntr, 3)
                    If varSgTr = "" Then
                        varSgTr = sk_frmcusparty.MSHFlexGrid1.TextMatrix(varCntr, 3)
                    Else
                        varSgTr = varSgTr & "," & sk_frmcusparty.MSHFlexGrid1.TextMatrix(varCntr, 3)
                    End If
                    varHdRepNo = varHdRepNo + 1
                    varChk = varChk + 1
                End If
            Next varCntr
            ' If no party is ticked, all listed parties are used.
            If varChk = 0 Then
                For varCntr = 1 To (sk_frmcusparty.MSHFlexGrid1.Rows - 1)
                    varFrmtArray(varCntr) = sk_frmcusparty.MSHFlexGrid1.TextMatrix(varCntr, 3)
                    If varSgTr = "" Then
                        varSgTr = sk_frmcusparty.MSHFlexGrid1.TextMatrix(varCntr, 3)
                    Else
                        varSgTr = varSgTr & "," & sk_frmcusparty.MSHFlexGrid1.TextMatrix(varCntr, 3)
                    End If
                    varHdRepNo = varHdRepNo + 1
                Next varCntr
            End If
        End If
        ' If neither layout row is ticked, varPattern stays empty.
        If (sk_frmcusparty.MSHFlexGrid2.TextMatrix(1, 1)) = 1 Then
            varPattern = "Party Wise"
        ElseIf sk_frmcusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
            varPattern = "Combined"
        End If
        '------------------------------------------------------------------------------------------------
        MN.Close()
        ' DispStack is passed ByVal, so the new depth reaches the caller only through the returned
        ' dictionary. DispRecord is an array, so these writes land in the caller's array.
        DispStack = DispStack + 1
        ' Slot 0 holds the stored title with "|PMS|5" appended, and slots 1 to 11 keep the form,
        ' connection string, dates and selections passed to SK_InvPartyReport.
        DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of Head Qtr|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = varxdt1
        DispRecord(DispStack, 4) = varxdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = varHDistrictCode
        DispRecord(DispStack, 8) = varInvType
        DispRecord(DispStack, 9) = varSgTr
        DispRecord(DispStack, 10) = varPattern
        DispRecord(DispStack, 11) = varFrmtArray
        ' The report runs with the same values just recorded, and varInvType is converted back to
        ' an integer.
        Call SK_InvPartyReport(myform, constring, varxdt1, varxdt2, cdt1, cdt2, varHDistrictCode, CInt(varInvType), varSgTr, varPattern, varFrmtArray, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' retval11 is declared outside this function. Key "1" carries the stack depth and key "2"
        ' the record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return (retval11)
    End Function

End Class

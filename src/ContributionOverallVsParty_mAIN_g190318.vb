' Collects a date range and a party selection for a contribution report and passes them to
' ContributionOverallVsParty_g190318. The dates come from the arguments, from the company table's
' yearfrom and yearto, or from Sk_CallDateDialog. The party list is read back from the
' SK_FrmCusparty form after Sk_LoadCusparty fills it with parties that have SALE or TRANSFEROUT
' rows in the range. The chosen values are pushed as one row onto the DispRecord stack, and the
' new stack depth and the array are returned in a ListDictionary under keys "1" and "2".
Partial Public Class PmsMGTReportNet4

    Public Function ContributionOverallVsParty_mAIN_g190318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution moves on to the next one, so a missing
        ' company row or form value leaves the variable unchanged instead of stopping the report.
        On Error Resume Next
        Dim sqlstring, sqlstring3
        Dim sqlstring4
        Dim sqlstring10, sqlstring11, sqlstring12, sqlstring13, sqlstring14
        Dim ptype, cuscount, k, whereFlg
        Dim i As Integer
        Dim Adocnn As New ADODB.Connection
        ' ADOStrcnn, cdt1, cdt2 and retval11 are not declared in this function, so these
        ' assignments are shared with other members of the class.
        ADOStrcnn = constring
        Adocnn.Open(constring)
        Dim cdt As Date
        Dim pcodes As String = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim adoreclo As New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            adoreclo.Open(sqlstring, Adocnn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date that was never set equals CDate("12:00:00 AM"), so if either bound is unset,
            ' the company's financial year becomes the range.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = adoreclo.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = adoreclo.Fields("yearto").Value
                cdt1.AddDays(1)
                cdt = adoreclo.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            adoreclo.Close()
            ' A return value of 5 from the dialog ends the report with nothing pushed; the
            ' connection is closed here because Exit Function skips the Close further down.
            If Sk_CallDateDialog(constring, 0) = 5 Then Adocnn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Adocnn.Close() : Exit Function
            End If
        End If
        ' The MM/dd/yyyy text goes between the # delimiters in the SQL below, so 5 March 2019 is
        ' written as 03/05/2019.
        Dim fdt1 As Object = Format(cdt1, "MM/dd/yyyy")
        Dim ldt2 As Object = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        sqlstring = "|SL|SALE, TRANSEROUT"
        sqlstring10 = "SELECT DISTINCT party.pname,party.pcode FROM party RIGHT JOIN sale ON sale.pcode=party.pcode WHERE party.accounttype=1 AND SALE.INVDATE between # " & fdt1 & "# and # " & ldt2 & "#   UNION SELECT DISTINCT party.pname,party.pcode FROM party RIGHT JOIN TRANSFEROUT ON transferout.pcode=party.pcode WHERE party.accounttype=1 AND TRANSFEROUT.INVDATE between # " & fdt1 & "# and # " & ldt2 & "#  ORDER BY party.pname"
        sqlstring11 = "SELECT TYPE"
        sqlstring12 = "SELECT PARTY NAME, PCODE"
        sqlstring13 = "1"
        sqlstring14 = "1,1"
        sqlstring3 = "3000"
        sqlstring4 = "5000,1000"
        Sk_LoadCusparty(sqlstring, 1, sqlstring11, sqlstring3, sqlstring13, 1, Adocnn, 0, "", "ALL PARTY", sqlstring10, 0, sqlstring12, sqlstring4, sqlstring14, 1, Adocnn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        With SK_FrmCusparty
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Adocnn.Close()
                Exit Function
            End If
            ' Rows 1 and 2 of column 1 are the two type flags: both set or both clear gives ptype
            ' 3, only row 1 gives 1, only row 2 gives 2.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0 Then
                ptype = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                ptype = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                ptype = 2
            End If
            cuscount = 0
            ' A party grid holding only its header row has no parties to report on.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then Adocnn.Close() : Exit Function
            ' Column 1 holds the tick flag and column 3 the party code; ticked codes are joined
            ' with commas, so ticking the rows with codes 7 and 12 gives "7,12".
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 1) = 1 Then
                    If pcodes = "" Then
                        pcodes = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    Else
                        pcodes = pcodes & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    End If
                    i = i + 1
                    cuscount = cuscount + 1
                End If
            Next
            ' When no party is ticked, every listed party goes into pcodes.
            If cuscount = 0 Then
                For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If pcodes = "" Then
                        pcodes = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    Else
                        pcodes = pcodes & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(k, 3)
                    End If
                    i = i + 1
                Next
            End If
            If pcodes = "" Then Adocnn.Close() : Exit Function
            ' whereFlg passes the Check1 choice on to the report as 1 or 0.
            If SK_FrmCusparty.Check1.Checked = True Then
                whereFlg = 1
            Else
                whereFlg = 0
            End If
        End With
        Adocnn.Close()
        ' DispStack is passed ByVal, so the caller sees the new depth only through the returned
        ' dictionary; columns 0 to 8 of the new row hold the title, form, connection string, both
        ' date formats and the chosen parties and type.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of AREA"
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(fdt1)
        DispRecord(DispStack, 4) = CStr(ldt2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = pcodes
        DispRecord(DispStack, 8) = CStr(ptype)
        ' The connection is already closed by this point, so the report function receives only the
        ' connection string.
        ContributionOverallVsParty_g190318(myform, constring, fdt1, ldt2, cdt1, cdt2, ptype, pcodes, whereFlg, LoginOperator, RptMenuPath, RptLegend, 0)
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Function

End Class

' Builds an area-wise target report by first settling a date range, taking it from the company
' year or from a date dialog when the given dates are unset. It then lists every area with targets
' in that range so the user can pick some, and gathers the chosen area numbers into a
' comma-separated string. A new entry describing the run is pushed onto the caller's display stack
' before the report itself is produced. The updated stack depth and records are handed back in a
' ListDictionary, because DispStack is passed by value.
Partial Public Class PmsMGTReportNet4


    Public Function SK_TargetAreaReport_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' With On Error Resume Next, any failing step such as opening the connection, a query or a
        ' grid read is silently skipped and execution carries on.
        On Error Resume Next

        Dim elog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)


        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim sql As String
        Dim pCriteria As String
        Dim frm As String
        Dim dstr2 As String
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
            Dim yf As Date
            ' An unset Date shows as midnight, so an invalid or midnight value for either bound
            ' makes the company yearfrom and yearto values the range.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(+1)
                yf = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A return of 5 from the date dialog ends the function with no result, after the
            ' connection is closed.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Function
            End If
        End If
        ' The escaped slash keeps a literal separator whatever the locale, so 1 April 2023 becomes
        ' "04/01/2023" inside the # delimiters of the query.
        frm = Format(cdt1, "MM\/dd\/yyyy")
        dstr2 = Format(cdt2, "MM\/dd\/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' The joins run from target to District to Area, and Distinct lists each area once if at
        ' least one target month falls in the range.
        sql = "Select Distinct Area.Areaname As Area,area.areano From target,Area,District Where target.Districtno = District.Districtno And District.Areano = Area.Areano And target.targetmonth Between #" & frm & "# And #" & dstr2 & "# Order By Area.Areaname"
        Dim fcolnames, collens, colJustify As String
        fcolnames = "Area Name,No"
        collens = "3000,1000"
        colJustify = "1,1"
        pCriteria = "Select Area Wise Report"
        Call Sk_LoadCusparty(sql, 0, fcolnames, collens, colJustify, 1, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, pCriteria, "", "", False)
        ' Rejecting the pick-list, or a grid holding only its header row, ends the function and
        ' returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then cn.Close() : Exit Function
        Dim j As Object
        Dim sno As Integer
        Dim notwise As Integer
        Dim ardefault As String
        Dim areano1 As Integer
        Dim newtag As Integer
        sno = 0
        ' Column 1 holds the tick flag and column 3 the area number, so ticking areas 4 and 7
        ' gives "4,7" and a notwise of 2.
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 1) = 1 Then
                If ardefault = "" Then
                    ardefault = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    ardefault = ardefault & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
                areano1 = areano1 + 1
                notwise = notwise + 1
            End If
        Next
        ' When nothing is ticked, every listed area is used instead.
        If notwise = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If ardefault = "" Then
                    ardefault = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                Else
                    ardefault = ardefault & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(j, 3)
                End If
                areano1 = areano1 + 1
                notwise = notwise + 1
            Next
        End If
        If ardefault = "" Then
            MsgBox("Data Not Available...!!!")
            cn.Close()
            Exit Function
        End If
        cn.Close()
        ' Slots 0 to 8 of the new stack row hold the title, form, connection string, both date
        ' forms, the area list and newtag, which stays 0 here.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "TARGET DETAIL REPORT AREA WISE" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = frm
        DispRecord(DispStack, 4) = dstr2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = ardefault
        DispRecord(DispStack, 8) = CStr(newtag)
        Call SK_TargetAreaReport(myform, constring, frm, dstr2, cdt1, cdt2, sno, ardefault, notwise, LoginOperator, RptMenuPath, RptLegend, 0)
        ' Key "1" returns the new stack depth and key "2" the records, so the caller can pick up
        ' the push.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        SK_TargetAreaReport_main = retval11
    End Function
End Class

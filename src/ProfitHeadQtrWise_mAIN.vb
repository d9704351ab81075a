' Runs a head-quarter profit report. It opens the database and settles the reporting period. It
' then lists the districts that had sales or transfers out in that period, lets the user pick
' some, and builds a comma list of their numbers. The chosen parameters go onto a display stack,
' ProfitHeadQtrWise builds the report, and the stack is returned in a ListDictionary. The fields
' cdt1, cdt2, ADOStrcnn and retval11 are declared outside this method and hold values between
' these steps.
Imports ADODB.Recordset
Imports ADODB.Connection
Imports PmsMGTReportNet4.PmsMGTReportNet4
Imports PmsMGTReportNet4.Module1
Partial Public Class PmsMGTReportNet4
    Function ProfitHeadQtrWise_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
    ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, _
    Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With this active, a failing statement is skipped and execution continues with the next
        ' line, so errors never stop the function.
        On Error Resume Next

        Dim err As New clsPmsErrorLog
        Dim strsql, Rsdatefrom, Rsdateto, wwhere As String
        Dim i, result1, zerocheck As Integer
        Dim PConnection As New ADODB.Connection

        ADOStrcnn = constring
        PConnection.Open(constring)

        ' Empties the caller's grid before the report fills it.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)


        cdt1 = cddt1
        cdt2 = cddt2
        ' Without the universal report date, a missing or midnight-only date pair falls back to
        ' the company's yearfrom and yearto values. The date dialog is shown either way.
        If UseReportDateUniv = False Then
            Dim pRecordsetyear As New ADODB.Recordset
            Dim fyear As Date
            strsql = "SELECT yearfrom, yearto,prefix From company"
            pRecordsetyear.Open(strsql, PConnection, ADODB.CursorTypeEnum.adOpenStatic)
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = pRecordsetyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = pRecordsetyear.Fields("yearto").Value
                cdt1.AddDays(+1)
                fyear = pRecordsetyear.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            pRecordsetyear.Close()
            ' A dialog return of 5 ends the function after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                PConnection.Close()
                Exit Function
            End If
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    PConnection.Close()
                    Exit Function
                End If
            End If
        End If
        ' Month-first text is what the # date literals in the queries below take.
        Rsdatefrom = Format(cdt1, "MM'/'dd'/'yyyy")
        Rsdateto = Format(cdt2, "MM'/'dd'/'yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' The UNION joins districts that appear in sale and in TRANSFEROUT within the period and
        ' drops duplicates. The right joins keep invoices whose party has no district row, so a
        ' district with null name and number can appear.
        strsql = "select distinct district.districtname,district.districtno from (district right join party on party.partydistrict=district.districtno)right join sale on sale.pcode=party.pcode where sale.invdate between # " & Rsdatefrom & "# and # " & Rsdateto & "# " & _
                 " union select distinct district.districtname,district.districtno from (district right join party on party.partydistrict=district.districtno)right join TRANSFEROUT on TRANSFEROUT.pcode=party.pcode where TRANSFEROUT.invdate between # " & Rsdatefrom & "# and # " & Rsdateto & "# order by district.districtname"
        Dim strHead As String
        Dim strcoltype As String
        Dim strcolw As String
        strHead = "SELECT HEAD QTR NAME, NO"
        strcoltype = "1,1"
        strcolw = "3000,2000"

        ' Opens the picker form over the query. The code below reads column 1 as the check flag
        ' and column 3 as the value to collect.
        Sk_LoadCusparty(strsql, 0, strHead, strcolw, strcoltype, 1, PConnection, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, 0, "Select The Range", "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            PConnection.Close()
            Exit Function
        Else

            zerocheck = 0

            ' A single row means the picker holds only its header row, so there is nothing to
            ' report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                PConnection.Close()
                Exit Function
            End If


            ' Row 0 is skipped as the header. If rows 2 and 4 are checked and hold 7 and 9 in
            ' column 3, wwhere becomes "7,9".
            For i = 1 To ((SK_FrmCusparty.MSHFlexGrid1.Rows - 1))
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If wwhere = "" Then
                        wwhere = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        wwhere = wwhere & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    result1 = result1 + 1

                    zerocheck = zerocheck + 1
                End If
            Next
            ' When nothing is checked, every listed row is taken instead.
            If zerocheck = 0 Then
                For i = 1 To ((SK_FrmCusparty.MSHFlexGrid1.Rows - 1))
                    If wwhere = "" Then
                        wwhere = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        wwhere = wwhere & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    result1 = result1 + 1

                Next
            End If
            If wwhere = "" Then
                PConnection.Close()
                Exit Function
            End If
            SK_FrmCusparty.Close()


            PConnection.Close()
            ' Pushes one entry holding the title, form, connection string, both date forms and the
            ' district list for this run.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Head Qtr. Profit Analysis|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Rsdatefrom
            DispRecord(DispStack, 4) = Rsdateto
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = wwhere


            ProfitHeadQtrWise(myform, constring, Rsdatefrom, Rsdateto, cdt1, cdt2, wwhere, LoginOperator, RptMenuPath, RptLegend, "", 0)

            ' DispStack is a ByVal parameter, so the incremented value reaches the caller only
            ' through key "1" of this dictionary.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If

    End Function

End Class

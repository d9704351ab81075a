' Runs the party contribution report flow. It first settles a date range, taking it from the
' caller, from the company year or from a date dialog. It then opens a selection form listing
' parties with sale or transfer-out invoices in that range, and turns the form's ticks into a type
' flag and a comma list of party codes. These values and the dates go onto the caller's display
' stack and are passed to ContributionOverallVsParty. The stack index and record array come back
' in a ListDictionary, while every early exit returns Nothing.
Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

    Function ContributionOverallVsParty_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement after this is skipped and execution carries on, so a failed open
        ' or query leaves empty values instead of stopping the method.
        On Error Resume Next
        Dim cn As New clsPmsErrorLog
        Dim cnt As Object
        Dim cnat As New ADODB.Connection
        cnat.Open(constring)
        myform.Label3.Text() = ""
        myform.Text() = ""
        Dim myquery As String
        Dim pdatestrlocal As String
        Dim pdateendlocal As String
        Dim ptype As String
        Dim pcode As String
        Dim breakname As String
        Dim grpname As String
        Dim datefrom As String
        Dim dateto As String
        Dim companyname As String
        Dim rptname As String
        Dim flag As Integer
        Dim id As Integer
        ' cdt1 and cdt2 are not declared in this method; they carry the working range through the
        ' date checks and the dialog call below.
        cdt1 = cddt1
        cdt2 = cddt2
        Dim cnt1 As Integer

        If UseReportDateUniv = False Then
            Dim vd1 As Date
            Dim tcnr As ADODB.Recordset
            Dim tstring As String
            tcnr = New ADODB.Recordset
            tstring = "SELECT yearfrom, yearto,prefix From company"
            tcnr.Open(tstring, cnat, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A Date equal to 12:00:00 AM alone is the unset default value, so an empty range from
            ' the caller falls back to the company's yearfrom and yearto.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(tcnr.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(tcnr.Fields("yearto").Value)
                cdt1.AddDays(+1)
                vd1 = CDate(tcnr.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            tcnr.Close()
            ' A dialog result of 5 ends the report, with the connection closed and nothing
            ' returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cnat.Close()
                Exit Function
            End If
        Else
            ' With the universal report date in use, the dialog only appears when either end of
            ' the range is unset.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cnat.Close()
                    Exit Function
                End If
            End If
        End If
        ' The MM/dd/yyyy form suits the #...# date literals built into the party query below.
        pdatestrlocal = Format(cdt1, "MM/dd/yyyy")
        pdateendlocal = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            Exit Function
        End If

        ' The UNION lists each account type 1 party with at least one sale or transfer-out whose
        ' invoice date falls in the range, each name and code pair once, sorted by name.
        datefrom = "|SL|SALE, TRANSEROUT"
        'Calculations are based on the bill date instead of the book date
        myquery = "SELECT DISTINCT party.pname,party.pcode FROM party RIGHT JOIN sale ON sale.pcode=party.pcode " & _
           "WHERE party.accounttype=1 AND SALE.INVDATE between # " & pdatestrlocal & "# and # " & pdateendlocal & "# " & _
           "  UNION SELECT DISTINCT party.pname,party.pcode FROM party RIGHT JOIN TRANSFEROUT ON transferout.pcode=party.pcode " & _
           "WHERE party.accounttype=1 AND TRANSFEROUT.INVDATE between # " & pdatestrlocal & "# and # " & pdateendlocal & "# " & _
           " ORDER BY party.pname"
        dateto = "SELECT TYPE"
        ptype = "PARTY NAME, PCODE"
        pcode = "1"
        breakname = "1,1"
        grpname = "3000"
        companyname = "5000,1000"
        rptname = "Select Invoice Type / Party Wise Report"

        ' Sk_LoadCusparty fills and shows SK_FrmCusparty; everything after this reads that form's
        ' reject box, two grids and Check1.
        Call Sk_LoadCusparty(datefrom, 1, dateto, grpname, pcode, 1, cnat, 0, "", "ALL PARTY", myquery, 0, ptype, companyname, breakname, 1, cnat, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, rptname, "", "", False)
        Dim aquery As String = ""
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cnat.Close()
            Exit Function
        Else
            ' Rows 1 and 2 of the first grid are the two type choices. Both ticked or both clear
            ' gives flag 3, only row 1 gives 1, and only row 2 gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                flag = 3
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                    flag = 1
                Else
                    If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                        flag = 2
                    End If
                End If
            End If
            cnt1 = 0
            ' A party grid holding only its header row offers nothing to report on.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cnat.Close()
                Exit Function
            End If
            ' A 1 in column 1 marks a ticked party, and column 3 holds its code. For example,
            ' ticked codes P01 and P07 give aquery "P01,P07".
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 1) = 1 Then
                    If aquery = "" Then
                        aquery = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                    Else
                        aquery = aquery + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                    End If
                    id = id + 1
                    cnt1 = cnt1 + 1
                End If
            Next cnt
            ' When no party is ticked, every listed party's code is joined instead.
            If cnt1 = 0 Then
                For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If aquery = "" Then
                        aquery = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                    Else
                        aquery = aquery + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 3)
                    End If
                    id = id + 1
                Next cnt
            End If
            If aquery = "" Then
                cnat.Close()
                Exit Function
            End If
            Dim chkoption As Integer
            If SK_FrmCusparty.Check1.Checked = True Then
                chkoption = 1
            Else
                chkoption = 0
            End If
            ' The connection is closed before the report runs, since ContributionOverallVsParty
            ' receives only the connection string.
            cnat.Close()
            ' The new stack entry records the report's inputs (form, connection string, both date
            ' forms, flag and party list) at the next index.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of AREA|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = pdatestrlocal
            DispRecord(DispStack, 4) = pdateendlocal
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(flag)
            DispRecord(DispStack, 8) = aquery
            Call ContributionOverallVsParty(myform, constring, pdatestrlocal, pdateendlocal, cdt1, cdt2, flag, aquery, chkoption, LoginOperator, RptMenuPath, RptLegend, letterformat)
            ' retval11 is not declared here. Key "1" returns the incremented stack index, which
            ' the caller cannot see otherwise because DispStack is passed ByVal, and key "2"
            ' returns the record array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class

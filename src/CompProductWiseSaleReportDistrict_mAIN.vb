' Builds the input for a district-wise product sale report and then runs it. It opens an ADODB
' connection and settles the date range from the passed dates, the company year or a date dialog.
' It then shows SK_FrmCusparty, listing the invoice types and the districts that had sales or
' transfer-outs in that range, and turns the ticks into a type code and a comma list. These values
' are pushed onto the DispRecord stack before CompProductWiseSaleReportDistrict is called. The
' function relies on the class members cdt1, cdt2, h_cdt1 and retval11, and returns the new stack
' depth and array in a ListDictionary.
Imports System
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports SkNet
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' DispStack and DispRecord are the caller's display stack. The caller reads the new depth back
    ''' from the returned dictionary, since DispStack is passed by value.
    ''' </summary>
    Public Function CompProductWiseSaleReportDistrict_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object

        '********************************Description*************************************************************
        'PROGRAM NAME     : Product Wise Sale Report
        '*******************************End Of Description *******************************************************
        On Error Resume Next

        ' myexit is never assigned, so every early exit returns Nothing and shows no report.
        Dim myexit As Object
        Dim obj1 As New clsPmsErrorLog
        Dim cn As New Connection
        ' On Error Resume Next is active, so a failed open or query does not stop the function;
        ' later steps simply run on.
        cn.Open(constring)
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As ADODB.Recordset
            Dim qrystr As String
            Dim fyearfrom As Date
            rs = New ADODB.Recordset
            qrystr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(qrystr, cn, CursorTypeEnum.adOpenStatic)
            ' An unset Date compares equal to "12:00:00 AM", so this test catches a range that was
            ' not passed in. In that case cdt1 and cdt2 fall back to the company's yearfrom and
            ' yearto.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value
                cdt1.AddDays(1)
                fyearfrom = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' On this path the date dialog is always shown. A return value of 5 closes the
            ' connection and leaves without a report.
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Return myexit
        Else
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or (IsDate(cdt2) = False Or cdt2 = "12:00:00 AM") Then
                ' When the report date is shared, the dialog appears only if either date is
                ' missing.
                If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Return myexit
            End If
        End If
        Dim d1, d2 As String
        ' The month-first text is placed between # delimiters in the query below, which read dates
        ' month first.
        d1 = Format(cdt1, "MM/dd/yyyy")
        d2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            cn.Close()
            Return myexit
        End If
        If Not IsDate(cdt2) Then
            cn.Close()
            Return myexit
        End If

        Dim msg As String
        Dim msg1 As String
        Dim msg2 As String
        Dim msg3 As String
        Dim msg4 As String
        Dim msg5 As String
        Dim msg6 As String
        Dim msg7 As String
        Dim msg9 As String
        Dim cacode As Integer
        Dim ctr As Integer
        Dim Mypcodestring As String

        msg = "|SL|SALE, TRANSEROUT"
        ' The UNION lists each district once, whether it had sales, transfer-outs or both in the
        ' range. The right joins keep invoices whose party or district has no match, so a row with
        ' an empty district can appear.
        msg9 = "select distinct district.districtname,district.districtno from (district right join party on party.partydistrict=district.districtno) right join sale on sale.pcode=party.pcode where sale.invdate between # " & d1 & "# and # " & d2 & "# UNION select distinct district.districtname,district.districtno from (district right join party on party.partydistrict=district.districtno) right join TRANSFEROUT on TRANSFEROUT.pcode=party.pcode where TRANSFEROUT.invdate between # " & d1 & "# and # " & d2 & "# order by district.districtname"
        msg1 = "SELECT TYPE"
        msg2 = "HQtr NAME, HQtr No"
        msg3 = "1"
        msg4 = "1,1"
        msg5 = "3000"
        msg6 = "5000,1000"
        msg7 = "Select Invoice Type / HQtr Wise Report"

        ' The selection form is built from these strings and the district query, and it reuses the
        ' open connection.
        Sk_LoadCusparty(msg, 1, msg1, msg5, msg3, 1, cn, 0, "", "", msg9, 0, msg2, msg6, msg4, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, msg7, "", "", False)
        With SK_FrmCusparty
            ' Ticking reject closes the form and the connection and leaves the function.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then SK_FrmCusparty.Close() : cn.Close() : Exit Function
            ' Rows 1 and 2 of the first grid are the two invoice-type ticks. Both ticked or both
            ' clear gives 3, only row 1 gives 1, and only row 2 gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                cacode = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                cacode = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                cacode = 2
            End If
            Dim cntr As Integer
            Dim i As Integer
            cntr = 0
            ' A grid with a single row holds only its header, which means no district had activity
            ' in the range.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then SK_FrmCusparty.Close() : cn.Close() : Exit Function
            ' Column 3 values of the ticked rows are joined with commas; for example, ticked rows
            ' holding 4 and 7 give "4,7".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If Mypcodestring = "" Then
                        Mypcodestring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        Mypcodestring = Mypcodestring + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    ctr = ctr + 1
                    cntr = cntr + 1
                End If
            Next
            ' When no row is ticked, every listed district is taken.
            If cntr = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Mypcodestring = "" Then
                        Mypcodestring = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        Mypcodestring = Mypcodestring + "," + SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    ctr = ctr + 1
                Next
            End If
        End With
        If Mypcodestring = "" Then
            SK_FrmCusparty.Close()
            cn.Close()
            Return myexit
        End If
        SK_FrmCusparty.Close()
        cn.Close()
        ' The new row DispStack + 1 must exist in DispRecord. Slot 0 holds the title label and
        ' slots 1 to 8 hold the values needed to run the report again.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Comparison For HQtr|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = d1
        DispRecord(DispStack, 4) = d2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(cacode)
        DispRecord(DispStack, 8) = Mypcodestring
        ' The report receives the final range both as month-first text and as dates, plus the type
        ' code and the district list.
        CompProductWiseSaleReportDistrict(myform, constring, d1, d2, cdt1, cdt2, cacode, Mypcodestring, h_cdt1, LoginOperator, RptMenuPath, RptLegend, 0)
        ' Key "1" holds the new depth and key "2" holds the updated array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11
    End Function
End Class

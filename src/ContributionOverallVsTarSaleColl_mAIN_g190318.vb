' Collects the parameters for the overall-versus-head-quarter contribution report and passes them
' on to the report routine. The date range comes from the arguments, the company year or a date
' dialog, and the party choice comes from the party form. The shared fields cdt1 and cdt2 carry
' the dates between these steps. The chosen values are pushed as one row onto the caller's display
' stack before the report routine is called.
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports PmsMGTReportNet4.RptParam
Partial Public Class PmsMGTReportNet4
#Region "CONTRIBUTIONOVERALLVSTARSALES"
    Function ContributionOverallVsTarSaleColl_mAIN_g190318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and the next statement runs, so a failed open or query does
        ' not stop the function.
        On Error Resume Next
        Dim AcDataConn As New ADODB.Connection
        ADOStrcnn = constring
        AcDataConn.Open(constring)

        ' Later steps and the report call read these shared fields rather than the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            Dim mycmd As String
            Dim Rscomp As New ADODB.Recordset
            mycmd = "SELECT yearfrom, yearto,prefix From company"
            Rscomp.Open(mycmd, AcDataConn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A Date compared with "12:00:00 AM" matches only the unset default value (1/1/0001 at
            ' midnight), so an omitted date falls back to the company's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then 'Use app lication report date if date param not supplied or supplied date is invalid
                cdt1 = CDate(Rscomp.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(Rscomp.Fields("yearto").Value)

                cdt1.AddDays(+1)
                Dim astartdate As Date = CDate(Rscomp.Fields("yearfrom").Value)
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rscomp.Close()
            ' A dialog result of 5 closes the connection and ends the function with Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then AcDataConn.Close() : Return Nothing
        Else

            ' With the universal report date, the dialog is shown only when a supplied date is
            ' missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then 'Use app lication report date if date param not supplied or supplied date is invalid
                If Sk_CallDateDialog(constring, 0) = 5 Then AcDataConn.Close() : Return Nothing
            End If
        End If
        Dim scdt1, scdt2 As String
        ' Month-first strings: 31 March 2018 becomes 03/31/2018.
        scdt1 = Format(cdt1, "MM/dd/yyyy")
        scdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim trn, partyfld, vw, partyvw As String
        Dim partysel As Object
        trn = "|SL|SALE, TRANSEROUT"
        partyfld = "SELECT TYPE"
        vw = "1"
        partyvw = "3000"
        Sk_LoadCusparty(trn, 1, partyfld, partyvw, vw, 1, AcDataConn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Rejecting the party form closes the connection and exits with the default return value
        ' Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then

            AcDataConn.Close()
            Exit Function

        Else

            ' And binds tighter than Or, so both flags 1 or both 0 gives 3, only row 1 set gives
            ' 1, and only row 2 set gives 2.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                partysel = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                partysel = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                partysel = 2
            End If


            AcDataConn.Close()


            ' The raised depth and the record go back to the caller in keys "1" and "2".
            DispStack = DispStack + 1
            ' The row goes one slot above the incoming depth, so DispRecord must have room at
            ' DispStack+1; slot 0 holds the title and slot 7 the party choice.
            DispRecord(DispStack, 0) = "Contribution Analysis Overall Vs. Head Qtr."
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = scdt1
            DispRecord(DispStack, 4) = scdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(partysel)
            ContributionOverallVsTarSaleColl_g190318(myform, constring, scdt1, scdt2, cdt1, cdt2, partysel, LoginOperator, RptMenuPath, RptLegend, letterformat)
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
            MsgBox(Err.Description & " " & Err.Number)
            Resume Next

        End If


        Exit Function


    End Function

#End Region


#Region "Payroll"

#End Region
End Class

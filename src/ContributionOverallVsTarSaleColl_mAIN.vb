' Collects a date range and a customer-group choice for the overall-versus-head-quarter
' contribution report, records them as a new entry on the display stack, and then runs the report.
' Dates come from the caller, from the company table's year bounds, or from a date dialog; they
' are held in the class fields cdt1 and cdt2 and passed on to the report. The group choice is read
' from the grid of the selection form shown by Sk_LoadCusparty. On success the updated stack depth
' and array are returned in a ListDictionary.
Imports System
Imports Microsoft
Imports System.Data.OleDb
Imports ADODB
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal
Imports System.Collections.Specialized
Partial Public Class PmsMGTReportNet4
    Function ContributionOverallVsTarSaleColl_mAIN(ByVal myform As Object, _
                                                             ByVal constring As String _
                                                             , ByVal UseReportDateUniv As Boolean _
                                                             , ByVal cddt1 As Date, ByVal cddt2 As Date _
                                                             , ByVal DispStack As Integer _
                                                             , ByVal DispRecord As Object(,) _
                                                             , ByVal LoginOperator As String _
                                                             , Optional ByVal RptMenuPath As String = "" _
                                                             , Optional ByVal RptLegend As String = "" _
                                                             , Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution goes on, so a failed query or form call
        ' does not stop the method.
        On Error Resume Next

        Dim mproderr As New clsPmsErrorLog
        Dim dbstr As String

        Dim cn As New ADODB.Connection
        Dim rs As New ADODB.Recordset
        ADOStrcnn = constring

        cn.Open(constring)
        ' If the connection did not open, control goes to exitproc and the function returns
        ' Nothing.
        If cn.State <> ADODB.ObjectStateEnum.adStateOpen Then GoTo exitproc
        cdt1 = cddt1
        cdt2 = cddt2

        If Not UseReportDateUniv Then
            dbstr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(dbstr, cn, 3)
            Dim syearfrom As Date
            ' An unset Date is midnight, so comparing it with "12:00:00 AM" treats a missing bound
            ' as empty and takes the company table's yearfrom and yearto instead.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or _
                  Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays((-1))
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays((1))
                syearfrom = rs.Fields("yearfrom").Value
                cdt1.AddDays((-1))
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 cancels the run, and the function returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then GoTo exitproc
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or _
                                    Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then GoTo exitproc
            End If

        End If
        Dim cf1 As String = Format(cdt1, "MM/dd/yyyy")
        Dim ct2 As String = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2
        dbstr = "|SL|SALE, TRANSEROUT"

        Sk_LoadCusparty(dbstr, 1, "SELECT TYPE" _
        , "3000", "1", 1, cn _
        , 0, "", "", "", 0, "", "", "", 0, Nothing, "" _
        , 0, "", "", "", 0, Nothing, "" _
        , 0, "", "", "", 0, Nothing, "" _
        , 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)


        ' If the selection is rejected, nothing is pushed onto the stack and Nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            cn.Close()
            Exit Function
        End If
        Dim cbcustomergrp As String

        ' Rows 1 and 2 of column 1 act as flags: both 1 or both 0 gives group 3, only row 1 gives
        ' group 1, and only row 2 gives group 2.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) _
            Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then

            cbcustomergrp = 3
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
            cbcustomergrp = 1
        ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
            cbcustomergrp = 2
        End If
        cn.Close()
        ' DispStack is passed ByVal, so the new depth reaches the caller only through the returned
        ' dictionary.
        DispStack = DispStack + 1
        ' The entry title, module and the number 5 are joined with "|" into slot 0.
        DispRecord(DispStack, 0) = "Contribution Analysis Overall Vs. Head Qtr." & "|" & "PMS" _
            & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        ' Slots 3 and 4 hold the MM/dd/yyyy strings, while slots 5 and 6 hold the default string
        ' form of the dates.
        DispRecord(DispStack, 3) = cf1
        DispRecord(DispStack, 4) = ct2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = cbcustomergrp
        ContributionOverallVsTarSaleColl(myform, constring, cf1, ct2, cdt1, cdt2 _
            , cbcustomergrp, LoginOperator _
            , RptMenuPath, RptLegend, letterformat)
        ' Key "1" holds the stack depth and key "2" holds the record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11
exitproc:
        cn.Close()
    End Function

End Class

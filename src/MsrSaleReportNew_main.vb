' Collects a date range, a sale type and an MSR selection for a product-wise MSR sales report,
' runs the report, and pushes its arguments onto a display stack supplied by the caller. The dates
' come from the arguments, from the company financial year or from a date dialog. The type and the
' MSR list are read from the two grids of the shared SK_FrmCusparty form after Sk_LoadCusparty
' fills it. One ADODB connection serves these lookups and is closed before MsrSaleReportNew runs.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ADODB
Imports PmsMGTReportNet4.Module1
Imports System
Imports System.Collections.Specialized
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Returns a ListDictionary in which key "1" holds the incremented stack depth and key "2"
    ''' holds the record array; every early exit returns Nothing and runs no report.
    ''' </summary>
    Function MsrSaleReportNew_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date,
                                    ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                                    Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' On Error Resume Next
        Dim irowcount, imsrcount, ir As Object
        Dim mydb As clsPmsErrorLog
        mydb = New clsPmsErrorLog

        Dim cn As New ADODB.Connection
        ADOStrcnn = constring
        cn.Open(constring)

        cdt1 = cddt1
        cdt2 = cddt2

        Dim rs As ADODB.Recordset
        Dim sqlstr, grp, ggrp, msr2 As String
        Dim dt1, dt2 As String
        Dim chk131, chk132, rr, value1, value1old, ctext151, sqlgrp, value1grp As String
        Dim mrstyp As Integer

        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            sqlstr = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' Comparing with "12:00:00 AM" converts that text to the default Date, so an unset
            ' date counts as missing, the same as a value that is not a date.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                ' Missing limits fall back to the company's yearfrom and yearto, which gives the
                ' whole financial year.
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)

                dt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' On this branch the date dialog opens even when both limits are filled; a result of 5
            ' closes the connection and abandons the report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' When the universal report date is in use, the dialog opens only if a limit is
            ' missing.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' The MM/dd/yyyy text that the #...# date literals of the report's SQL expect.
        ' Formatting and converting back drops the time part, so the report limits are whole days.
        dt1 = Format(cdt1, "MM/dd/yyyy")
        dt2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        chk131 = "|SL|SALE, TRANSFER OUT"
        sqlgrp = "SELECT TYPE"
        value1grp = "1"
        ggrp = "2000"
        chk132 = "SELECT MSR.MSRNAME,MSR.MSRNO FROM MSR  ORDER BY MSRname"

        ctext151 = "SELECT MSR NAME, NO"
        grp = "1,1"

        SK_FrmCusparty.lblCaption.Text = "SELECT PRODUCT"
        value1 = "5000,1000"
        rr = "SELECT TYPE"
        rr = "1"
        value1old = "2000"
        ' Passes the sale-type list and the MSR query (name and number, ordered by name) to the
        ' shared chooser form; its reject box and grids are read below once the call returns.
        Sk_LoadCusparty(chk131, 1, sqlgrp, ggrp, value1grp, 1, cn, 0, "", "", chk132, 0, ctext151, value1, grp, 1, cn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        Else
            ' Column 1 of rows 1 and 2 holds a check flag for each sale type; both checked or both
            ' clear gives 3, row 1 alone gives 1 and row 2 alone gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                mrstyp = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                mrstyp = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                mrstyp = 2
            End If

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn.Close()
                Exit Function
            End If
            ' Rows includes the header row, so a value of 1 means no MSRs were listed.
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn.Close()
                Exit Function
            Else
                imsrcount = 0
                For ir = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    ' The column 3 values of the checked rows are joined with commas; for example,
                    ' rows holding 12 and 40 give "12,40".
                    If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ir, 1) = 1 Then
                        If msr2 = "" Then
                            msr2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ir, 3)
                        Else
                            msr2 = msr2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ir, 3)
                        End If
                        imsrcount = imsrcount + 1
                        irowcount = irowcount + 1
                    End If
                Next
                ' When no row is checked, every listed MSR is taken, so an empty selection means
                ' all MSRs.
                If irowcount = 0 Then
                    For ir = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                        If msr2 = "" Then
                            msr2 = SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ir, 3)
                        Else
                            msr2 = msr2 & "," & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(ir, 3)
                        End If
                        imsrcount = imsrcount + 1
                    Next
                End If
            End If
        End If
        cn.Close()

        ' DispStack arrives ByVal, so the new depth reaches the caller only through the returned
        ' dictionary.
        DispStack = DispStack + 1
        ' The entry holds the report title tagged with "|PMS|" and 5, followed by the same values
        ' passed to MsrSaleReportNew.
        DispRecord(DispStack, 0) = "MSR REPORT PRODUCT WISE" & "|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(dt1)
        DispRecord(DispStack, 4) = CStr(dt2)
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(mrstyp)
        DispRecord(DispStack, 8) = msr2
        MsrSaleReportNew(myform, constring, dt1, dt2, cdt1, cdt2, mrstyp, msr2, LoginOperator, RptMenuPath, RptLegend, 0)

        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return (retval11)

    End Function

End Class

' Works out a report date range, lets the user pick head quarters from the district table, queues
' the request, and passes it to SalesAnalysisHead_G140318. When UseReportDateUniv is False, empty
' dates are filled from the company year bounds and the date dialog is always shown; otherwise the
' dialog is shown only if a date is empty. Sk_LoadCusparty shows a selection grid, and the
' district numbers of the ticked rows (or of every row if none is ticked) are joined with commas.
' The connection is closed on every exit path before the report call. The shared fields cdt1, cdt2
' and ADOStrcnn are set here.
Partial Public Class PmsMGTReportNet4

    Public Sub SalesAnalysisHead_mAIN_G140318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, _
                                       ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                       ByRef DispStack As Integer, ByVal DispRecord As Object(,), _
                                            ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
                                            Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Apart from a failed connection or company query, any runtime error resumes at the next
        ' statement, so a failed query or dialog call does not stop the routine.
        On Error Resume Next
        'cr 140318
        Dim cyfrom As Date
        Dim T_CN2 As New ADODB.Connection, A_Rst2 As ADODB.Recordset
        Dim cmddatefrom, cmddateto
        Dim oSQLstring, oDisplay, OWitdh, osort
        Dim Crecsl, cnewusesql, CnewHeadq, i
        ADOStrcnn = constring
        T_CN2.Open(constring)
        ' ADO state 1 is adStateOpen, so any failed open leaves quietly.
        If T_CN2.State <> 1 Then Exit Sub
        'cr 140318

        cdt1 = cddt1
        cdt2 = cddt2

        If UseReportDateUniv = False Then
            A_Rst2 = New ADODB.Recordset
            oSQLstring = "SELECT yearfrom, yearto,prefix From company"
            A_Rst2.Open(oSQLstring, T_CN2, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If A_Rst2.State <> 1 Then T_CN2.Close() : Exit Sub

            ' A Date that was never set equals midnight of its default day, so a value of 12:00:00
            ' AM is treated as no date given.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = A_Rst2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = A_Rst2.Fields("yearto").Value
                cdt1.AddDays(1)
                cyfrom = A_Rst2.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            A_Rst2.Close()
            ' A return of 5 from the date dialog ends the routine with no report.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                T_CN2.Close()
                Exit Sub
            End If
        Else

            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    T_CN2.Close()
                    Exit Sub
                End If
            End If
        End If

        ' Month comes first, so 5 March 2018 becomes "03/05/2018", the string form passed on to
        ' the report.
        cmddatefrom = Format(cdt1, "MM/dd/yyyy")
        cmddateto = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        'cr 170318
        oSQLstring = "select district.districtname,district.districtno from district order by district.districtname"
        oDisplay = "SELECT HEAD QTR, HEAD QTR NO"
        OWitdh = "1,1"
        osort = "5000,1000"

        'cr170318
        Call Sk_LoadCusparty(oSQLstring, 0, oDisplay, osort, OWitdh, 1, T_CN2, _
                             0, "", "", "", 0, "", "", "", 0, Nothing, "", _
                             0, "", "", "", 0, Nothing, "", _
                             0, "", "", "", 0, Nothing, "", _
                             0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False) 'cr 170318


        ' When the reject box is ticked, the connection is closed and nothing is queued.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            T_CN2.Close()
        Else
            Crecsl = 0
            ' A single row is only the grid header, so the district query gave no rows to choose
            ' from.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                T_CN2.Close()
                Exit Sub
            End If
            ' Column 1 reads 1 on ticked rows and column 3 gives the value joined, so ticked rows
            ' holding 4 and 9 yield "4,9".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If CnewHeadq = "" Then
                        CnewHeadq = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        CnewHeadq = CnewHeadq & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    cnewusesql = cnewusesql + 1
                    Crecsl = Crecsl + 1
                End If
            Next
            ' If nothing is ticked, every listed head quarter is taken.
            If Crecsl = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If CnewHeadq = "" Then
                        CnewHeadq = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        CnewHeadq = CnewHeadq & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    cnewusesql = cnewusesql + 1
                Next

            End If
            If CnewHeadq = "" Then
                T_CN2.Close()
                Exit Sub
            End If

            T_CN2.Close()

            ' DispStack is passed ByRef, so the caller sees the new top, and DispRecord must
            ' already have room for that row and slots 0 to 7.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sales Analysis For Head Quarter"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cmddatefrom)
            DispRecord(DispStack, 4) = CStr(cmddateto)
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(CnewHeadq)

            ' The date range is passed both as formatted strings and as the Date values.
            Call SalesAnalysisHead_G140318(myform, constring, CStr(cmddatefrom), CStr(cmddateto), cdt1, cdt2, CnewHeadq, LoginOperator, RptMenuPath, RptLegend, letterformat)

            Exit Sub
MyErrorHandler:

            MsgBox(Err.Description & " " & Err.Number)

            Resume Next

        End If


    End Sub

End Class

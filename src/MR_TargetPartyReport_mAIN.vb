' Produces the product-wise, party-wise target report and looks up month date ranges, with both
' routines writing the shared cdt1 and cdt2 fields. SearchFdate finds the parameter row for a
' given month and copies its fdate and todate into those fields. MR_TargetPartyReport_mAIN settles
' a date range, fills the SK_FrmCusparty grids with parties and product groups that have targets
' in that range, and reads back the user's choices. It then pushes those choices onto the
' DispRecord stack and calls MR_TargetPartyReport. Both functions run under On Error Resume Next,
' so a failing step carries on silently unless Err.Number is checked right after it.
Imports ADODB

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Returns 1 and sets cdt1/cdt2 when a parameter row's month has the same month and year as
    ''' target, compared as "MM/yyyy" text. It returns 0 when no row matches and Nothing when target
    ''' is not a date; for example, any day of one March matches only a row whose month field lies
    ''' in that same March.
    ''' </summary>
    Public Function SearchFdate(ByVal target As Object)
        On Error Resume Next
        Dim retval As Object
        Dim err1 As clsPmsErrorLog = New clsPmsErrorLog()

        Dim cntcntcnt As Integer
        Dim SrchRs As ADODB.Recordset = New ADODB.Recordset

        If IsDate(target) Then
            If (SrchRs.State = 1) Then SrchRs.Close()
            SrchRs.Open("select * from parameter", G_con, CursorTypeEnum.adOpenStatic)

            ' The loop returns at the first match, so only the first matching row is used and the
            ' counter never goes past 1.
            While Not SrchRs.EOF
                If Format(CDate(target), "MM/yyyy") = Format(SrchRs.Fields("month").Value, "MM/yyyy") Then
                    Dim cdot1 As DateTime
                    Dim cdot2 As DateTime
                    cdot1 = CDate(SrchRs.Fields("fdate").Value)
                    cdot2 = CDate(SrchRs.Fields("todate").Value)

                    cdt1 = cdot1
                    cdt2 = cdot2
                    cntcntcnt += 1
                    retval = cntcntcnt
                    ' The early return skips the Close further down, so the recordset is closed
                    ' here as well.
                    SrchRs.Close()
                    Return retval

                End If
                SrchRs.MoveNext()
            End While
            retval = cntcntcnt
            SrchRs.Close()
        End If
        Return retval
    End Function




    ''' <summary>
    ''' Returns Nothing when the connection fails, the date dialog returns 5, the reject box is
    ''' ticked, a grid holds only its header row, or no group or party is chosen. Otherwise it
    ''' returns a ListDictionary holding the updated stack depth and the record array.
    ''' </summary>
    Public Function MR_TargetPartyReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As DateTime, ByVal cddt2 As DateTime, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim retval As Object
        Dim err1 As clsPmsErrorLog = New clsPmsErrorLog()

        Dim SQLRs3 As ADODB.Connection = New ADODB.Connection
        Const MyFormCaption1 = "PartyCusPartySelectionFrm"

        ' If Open fails, the Err check below leaves at once; nothing is open yet, so there is
        ' nothing to close.
        SQLRs3.Open(constring)
        If Err.Number <> 0 Then Exit Function
       
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.Text = ""
      

        myform.text = ""
        Dim stFilterString As String
        Dim tag1 As Integer = 0
        ' The shared fields take the passed dates first, so the checks below test the caller's
        ' values.
        cdt1 = cddt1
        cdt2 = cddt2


        Dim SQLString As String
        Dim stDisp As String
        Dim stDispWidth As String
        Dim stDispAlign As String

        Dim stGroupCol As String
        Dim Myform1Caption As String
        Dim stSumCol As String
        Dim stSumColWidth As String
        Dim stSumColAlign As String
        Dim stSumcriteria As String
        Dim stSumFilterstr As String

        Dim stGroupCol1 As String
        Dim stSumCol1 As String
        Dim stSumColWidth1 As String
        Dim stSumColAlign1 As String
        Dim st2String As String

        Dim stDisp2 As String
        Dim stDispalign2 As String
        Dim stDispwidth2 As String

        Dim lblfield As String
        Dim NoRecFlag As Integer
        Dim NoRecCnt1 As Integer
        Dim cnt As Object

        Dim stBindField As String

        Dim tmSt1 As String
        Dim stdt1 As DateTime
        Dim stdt2 As DateTime
        Dim selparty As String

        Dim selgroup As String

        Dim exc As Integer
        Dim cdt1a As String
        Dim cdt2a As String
        Dim SummRecCnt As Integer

        Dim rejectstr As String
        Dim total2 As Integer

        If UseReportDateUniv = False Then
            Dim OTGSQLRs4 As ADODB.Recordset = New ADODB.Recordset
            SQLString = "SELECT yearfrom, yearto,prefix From company"
            Err.Clear()
            OTGSQLRs4.Open(SQLString, SQLRs3)
            If Err.Number <> 0 Then SQLRs3.Close() : Exit Function
            ' A DateTime that was never set holds midnight with no date part, so it compares equal
            ' to this time-only string and counts as missing. In that case the company's yearfrom
            ' and yearto fill the range.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = OTGSQLRs4.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = OTGSQLRs4.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim yr As Date
                yr = OTGSQLRs4.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            OTGSQLRs4.Close()
            ' A return value of 5 from the date dialog ends the report, closing the connection
            ' first.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then SQLRs3.Close() : Exit Function
        Else

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then SQLRs3.Close() : Exit Function
            End If

        End If

        ' Month-first text is embedded in the #...# date literals of the queries below.
        cdt1a = Format(cdt1, "MM/dd/yyyy")
        cdt2a = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        ' Lists each party that has a party-type-2 target in the range; its pcode is aliased msrno
        ' and becomes grid column 3.
        SQLString = "SELECT DISTINCT party.pname,party.pcode as msrno FROM party Right JOIN target ON [target].msrNO=party.PCODE WHERE targetmonth between # " & cdt1a & "# and # " & cdt2a & "# and [target].partytype=2  ORDER BY party.pname"

        ' Headers, widths and alignments are comma lists whose positions line up column by column.
        stGroupCol = "SELECT PARTY, PCODE"
        stDispwidth2 = "3000,800"
        stDispalign2 = "1,1"


        ' Lists the distinct product groups that have target detail lines in the range.
        st2String = "SELECT DISTINCT product.groupname FROM product INNER JOIN (targetdetail INNER JOIN target ON targetdetail.targetno = target.targetno) ON product.pno1 = targetdetail.pno  where targetmonth between # " & cdt1a & "# and # " & cdt2a & "# "

        stSumCol = "SELECT GROUP"
        stSumColWidth = "3000"
        stSumColAlign = "1"
        
        stDisp2 = "|SL|Net Rate,Rate-Discount"

        lblfield = "Select Party Group Wise Report"
        Call Sk_LoadCusparty(SQLString, 0, stGroupCol, stDispwidth2, stDispalign2, 1, SQLRs3, 0, "", "", st2String, 0, stSumCol, stSumColWidth, stSumColAlign, 2, SQLRs3, stDisp2, 1, "Select", "2000", "1", 2, SQLRs3, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, lblfield, "", "", False)
        ' A ticked reject box closes the connection and falls through to the end, so Nothing is
        ' returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            SQLRs3.Close()
        Else
            ' One row means only the header row is present, so there is nothing to choose.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SQLRs3.Close() : Exit Function
            Dim cnt2GroupRec As Integer
            cnt2GroupRec = 0
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then SQLRs3.Close() : Exit Function
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                ' Column 1 holds the tick flag (1 means checked), and column 3 holds the party
                ' code added to the comma list.
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 1) = 1 Then
                    If selparty = "" Then
                        selparty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    Else
                        selparty = selparty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    End If
                    total2 = total2 + 1
                    cnt2GroupRec = cnt2GroupRec + 1
                End If
            Next
            ' If no party is ticked, every listed party is used instead.
            If cnt2GroupRec = 0 Then
                For cnt = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If selparty = "" Then
                        selparty = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    Else
                        selparty = selparty & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(cnt, 3)
                    End If
                    total2 = total2 + 1
                Next
            End If
            cnt2GroupRec = 0
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then SQLRs3.Close() : Exit Function
            For cnt = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 1) = 1 Then
                    If selgroup = "" Then

                        ' Each group name is wrapped in single quotes with inner quotes doubled,
                        ' so a name like O'Neil becomes 'O''Neil' in an SQL IN-style list.
                        selgroup = "'" & Replace(CStr(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 2)), "'", "''") & "'"
                    Else
                        selgroup = selgroup & ",'" & Replace(CStr(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(cnt, 2)), "'", "''") & "'"
                    End If
                    total2 = total2 + 1
                    cnt2GroupRec = cnt2GroupRec + 1
                End If
            Next
            If selgroup = "" Then
                MsgBox("No Group Selected!!, Exiting")
                SQLRs3.Close()
                Exit Function
            End If

 

            ' The first row of the option grid decides tag1: 1 when ticked, else 2.
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then tag1 = 1 Else tag1 = 2

            If selparty = "" Then SQLRs3.Close() : Exit Function
            SK_FrmCusparty.Close()
            SQLRs3.Close()


            ' DispRecord is an array, so the rows written here land in the caller's array.
            ' DispStack is a local copy, so its new value reaches the caller only through the
            ' returned dictionary.
            DispStack = DispStack + 1
            ' Slot 0 holds the report title, and slots 1 to 10 hold the arguments passed to
            ' MR_TargetPartyReport below.
            DispRecord(DispStack, 0) = "Product Wise Party Wise Target Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = cdt1a
            DispRecord(DispStack, 4) = cdt2a
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            ' SummRecCnt is never assigned in this method, so "0" is stored.
            DispRecord(DispStack, 7) = CStr(SummRecCnt)
            DispRecord(DispStack, 8) = selparty
            DispRecord(DispStack, 9) = selgroup
            DispRecord(DispStack, 10) = CStr(tag1)



            MR_TargetPartyReport(myform, constring, cdt1a, cdt2a, cdt1, cdt2, SummRecCnt, selparty, selgroup, tag1, LoginOperator, RptMenuPath, RptLegend, 0)

            ' The shared retval11 field is rebuilt on each successful run, with key "1" for the
            ' stack depth and key "2" for the record array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11

        End If


    End Function



End Class

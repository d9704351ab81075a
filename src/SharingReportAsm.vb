Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with one row for each share-detail record whose sdate is
    ''' between p_Dt1 and p_Dt2 and whose MSR belongs to one of the ASM numbers in asmn. It then
    ''' adds a count row. cdt1 and cdt2 only feed the captions. When letterformat is 0, a progress
    ''' window runs and the form is shown; any other value skips the progress window and hides the
    ''' form.
    ''' </summary>
    Public Sub SharingReportAsm(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
    ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal asmn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a bad field value leaves its
        ' cell unchanged while the loop continues.
        On Error Resume Next
        Dim log As New clsPmsErrorLog()
        Dim l As String
        Dim ProcessName As String
        Dim i As Integer
        Dim sSetProcess As String
        Dim p As String

        Dim ProcessCount As Long
        Dim pcount As Long

        Dim adoCity As ADODB.Connection
        Dim adoCustomer As ADODB.Recordset

        adoCity = New ADODB.Connection
        ADOStrcnn = constring
        adoCity.Open(constring)

        ' Zero rows and zero columns discard every cell of an earlier report before the new layout
        ' is built.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim sdt As String

        ' Only indexes 1 to 5 are used; the heading loop below shifts each one down to grid
        ' columns 0 to 4.
        Dim heading(5) As String
        Dim tepamt2 As Double
        adoCustomer = New ADODB.Recordset

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Sharing Report of ASM"
        myform.Label3.Text = "Sharing Report of ASM From: " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        tepamt2 = 0
        heading(1) = "S NO "
        heading(2) = " PARTY NAME "
        heading(3) = " MSR NAME "
        heading(4) = " MSR PER "
        heading(5) = " DATE "


        ' The grid starts with the fixed heading row plus two spare rows, and the loop adds one
        ' row per record, so two rows always remain past the last data row.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(5)
        myform.MSHFlexGrid1.FixedCols = 0
        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3500)
        myform.MSHFlexGrid1.set_ColWidth(2, 3500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1200)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        ' Alignment 1 is left-centre and 7 is right-centre, so only the MSR PER column is
        ' right-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 1)

        For i = 1 To 5
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, heading(i))
        Next

        i = 1
        ' asmn is pasted into the IN list as it stands, so it must be a comma-separated list of
        ' numbers. The dates go inside # marks as Jet date literals. Ordering by msrno keeps each
        ' MSR's rows together.
        sdt = "select partysharedetail.*,party.pname,party.pcode,msr.msrname,msr.msrno as msrno1 " & _
              "from ((partysharedetail left join party on party.pcode =partysharedetail.partycode) left join msr on msr.msrno = partysharedetail.msrno)  " & _
              "where (sdate  between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and partysharedetail.msrno in(select msr.msrno from msr where asmno in ( " & asmn & " )) order by partysharedetail.msrno"

        adoCustomer = Nothing
        adoCustomer = New ADODB.Recordset
        ' A static cursor supplies the RecordCount and AbsolutePosition that the progress logic
        ' reads.
        adoCustomer.Open(sdt, adoCity, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        If adoCustomer.RecordCount > 0 Then
            adoCustomer.MoveFirst()

        End If
        ProcessCount = adoCustomer.RecordCount

        Do While Not adoCustomer.EOF
            If letterformat = 0 Then
                p = adoCustomer.AbsolutePosition
                pcount = CLng(p)
                ProcessName = "Sharing Report of ASM From: " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                ' The first record opens the progress window. Each later record polls
                ' pmsProcessStatus first; if it returns True, the code closes the recordset and
                ' connection and exits, with no total row and no user log.
                If Val(pcount) = 1 Then
                    sSetProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", ProcessName)
                Else
                    If pmsProcessStatus(sSetProcess, "") = True Then
                        adoCustomer.Close()
                        adoCustomer = Nothing
                        adoCity.Close()
                        Exit Sub
                    End If
                End If

                l = "Gathering Information....."
            End If

            myform.MSHFlexGrid1.set_TextMatrix(i, 0, adoCustomer.Fields("sno").Value)
            ' Str puts a leading space before non-negative numbers, and LTrim removes it before
            ' the code is appended.
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, adoCustomer.Fields("pname").Value + "   " + LTrim(RTrim(Str(adoCustomer.Fields("pcode").Value))))
            myform.MSHFlexGrid1.set_TextMatrix(i, 2, adoCustomer.Fields("msrname").Value + "    " + LTrim(RTrim(Str(adoCustomer.Fields("msrno1").Value))))
            myform.MSHFlexGrid1.set_TextMatrix(i, 3, adoCustomer.Fields("msrper").Value)
            ' The date column shows only the month and year, not the day.
            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(adoCustomer.Fields("sdate").Value, " MMM. yyyy"))
            i = i + 1

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            adoCustomer.MoveNext()
        Loop
        If IsNothing(adoCustomer) = False Then
            If adoCustomer.State = 1 Then
                adoCustomer.Close()
            End If
            adoCustomer = Nothing
        End If
        ' With 4 records, i ends at 5 and Rows reaches 8. TOTAL goes in row 6 and the count 4 in
        ' the next column, which leaves row 5 blank.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.row = i + 1
        ' Row and col select the cell first, so cellbackcolor colours only the TOTAL label.
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i + 1, 1, "TOTAL")
        myform.MSHFlexGrid1.set_TextMatrix(i + 1, 2, i - 1)


        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        Call pmsCloseProcess(sSetProcess)


        ' The log receives the title and at most the first 200 characters of the date caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)


        adoCity.Close()
        adoCustomer = Nothing
        GC.Collect()

    End Sub
 
End Class

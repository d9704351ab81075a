Imports ADODB
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports System.Security.Cryptography

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with one row per qualifying collection line in the period, then
    ''' adds a total row, shows the form and writes a user log entry. IncomeReportMsr_Main passes
    ''' p_Dt1 and p_Dt2 as MM/dd/yyyy text and form11var as a comma-separated list of MSR numbers.
    ''' All three are spliced straight into the SQL text, so they must already be in that form.
    ''' </summary>
    Public Sub IncomeReportMsr(ByVal myform As Object, ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal form11var As Object, ByVal loginoperator As String)
        On Error Resume Next
        Dim PmsError = New clsPmsErrorLog
        Dim constr  As New ADODB.Connection
        Dim rs6  As New ADODB.Recordset
        Dim rsaaa  As New ADODB.Recordset
        Dim MONEY  As New ADODB.Recordset
        Dim MONEYDETAIL  As New ADODB.Recordset
        Dim PARTY  As New ADODB.Recordset
        Dim RSSALE  As New ADODB.Recordset
        Dim RSPARTYSHARE As New ADODB.Recordset
        Dim rsadjust As New ADODB.Recordset
        Dim rsdate As New ADODB.Recordset
        Dim temp As String
        constr.Open(constring)
        ' ******************** WORK END HERE 01-06-2009
        Dim PARTICULARS As String
        Dim distro As String
        Dim Opening As String
        Dim Amount As Double
        Dim BankName As String
        Dim pcode As String
        Dim mdate As String
        Dim Frequency As String
        Dim Adate As Date
        Dim mno As String
        Dim qry As String
        Dim tempInv As String
        ' Picks moneydetail lines that meet two tests. Their mno must belong to a money entry
        ' dated in the period, and their pcode must appear in partysharedetail under a partyshare
        ' dated in the period for one of the listed MSR numbers. The # delimiters form Jet date
        ' literals around p_Dt1 and p_Dt2. A form11var such as "4,9" becomes msrno In (4,9). A
        ' static cursor keeps RecordCount known and lets the rows be walked more than once.
        MONEYDETAIL.Open("select moneydetail.* from [moneydetail] where moneydetail.mno in (select money.mno from [money] where ((mdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #))) and pcode in (select partysharedetail.partycode from partysharedetail where (sno in(select partyshare.sno from partyshare where (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & " #) and msrno In (" & form11var & "))))", constr, ADODB.CursorTypeEnum.adOpenStatic)
        Dim MoneyDetailRowCount As Integer
        ' Walking to EOF counts the rows one by one. It leaves the cursor at the end, which is why
        ' the recordset is rewound before the main loop.
        If MONEYDETAIL.RecordCount > 0 Then
            MONEYDETAIL.MoveFirst()
            Do While MONEYDETAIL.EOF = False
                MoneyDetailRowCount = MoneyDetailRowCount + 1
                MONEYDETAIL.MoveNext()
            Loop
        End If

        Dim RowCount As Integer
        RowCount = MoneyDetailRowCount + 4
        Dim rowposition As Integer
        Dim Colcount As Integer
        Colcount = 12
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "Collection Report For MSR"
        myform.Label3.Text = "Collection Report For MSR From " & Format(cdt1, "long date") & " To : " & Format(cdt2, "long date")
        ' The grid starts as the header row plus one empty row. Each written line adds a row, so a
        ' blank row is always ready below the last written one.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(Colcount)
        ' The first two columns, date and particulars, stay fixed while the rest scroll sideways.
        myform.MSHFlexGrid1.FixedCols = 2
        If MONEYDETAIL.RecordCount > 0 Then MONEYDETAIL.MoveFirst()
        Dim strArray(12) As Object
        strArray(1) = "Date"
        strArray(2) = "Particulars"
        strArray(3) = "M. No."
        strArray(4) = "Amount"
        strArray(5) = "Pay. Mode"
        strArray(6) = "DD/CH No."
        strArray(7) = "DD/CH Date"
        strArray(8) = "Agt. Inv."
        strArray(9) = "Inv. Date"
        strArray(10) = "Inv. Amt."
        strArray(11) = "Narration"
        strArray(12) = "Bank Name"
        Dim i As Object
        ' Column i takes strArray(i + 1), so the 12 labels fill columns 0 to 11 and strArray(0)
        ' stays empty. Every column first gets width 1500, and the wider ones are overridden next.
        For i = 0 To Colcount - 1
            myform.MSHFlexGrid1.set_TextMatrix(0, i, strArray(i + 1))
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        Next
        ' Particulars, Narration and Bank Name (columns 1, 10 and 11) get double width for names
        ' and free text.
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 3000)
        myform.MSHFlexGrid1.set_ColWidth(11, 3000)
        ' Alignment 1 left-aligns and 7 right-aligns. The amount columns 3 and 9 are
        ' right-aligned, and column 4 keeps the grid default.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignment(6, 1)
        myform.MSHFlexGrid1.set_ColAlignment(7, 1)
        myform.MSHFlexGrid1.set_ColAlignment(8, 1)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 1)
        myform.MSHFlexGrid1.set_ColAlignment(11, 1)
        ' Row 0 holds the headers, so data starts at row 1. rowposition only advances when a line
        ' is actually written.
        rowposition = 1
        With MONEYDETAIL
            Dim pcatriwin As String
            Dim MondeyrowDate As String
            Do While .EOF = False
                pcode = MONEYDETAIL.Fields("pcode").Value
                mdate = MONEYDETAIL.Fields("mdate").Value
                Adate = CDate(mdate)
                Dim staFinYear As Date = Nothing
                Dim EndfinYear As Date = Nothing
                ReturnDate(Adate, staFinYear, EndfinYear)
                Dim agtValue As String
                Dim AGtDate As String
                agtValue = pcatriwin
                AGtDate = MondeyrowDate
                If rsdate.State = 1 Then rsdate.Close()
                ' Re-checks for each line that this party has a partysharedetail row in the period
                ' for a listed MSR. Lines without one are skipped and use no grid row. The first
                ' matching row also supplies msrper for the amount below. Open recordsets are
                ' closed first because reopening an open ADODB recordset fails.
                rsdate.Open("select partysharedetail.* from partysharedetail where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & " # and partycode =" & pcode & " and msrno In (" & form11var & ")", constr, ADODB.CursorTypeEnum.adOpenStatic)
                If rsdate.RecordCount > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(rowposition, 0, Format(MONEYDETAIL.Fields("mdate").Value, "dd/MM/yy"))
                    mno = MONEYDETAIL.Fields("mno").Value
                    'Code for Print MSR Name which is receive or Deduct '
                    If MONEYDETAIL.Fields("acctype").Value = "Cr" Then
                        If rs6.State = 1 Then rs6.Close()
                        rs6.Open("select * from party where pcode=" & MONEYDETAIL.Fields("pcode").Value, constr, ADODB.CursorTypeEnum.adOpenStatic)
                        If rs6.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 1, rs6.Fields("pname").Value)
                        End If
                        ' The shown amount is the MSR's percentage share of the credit. For
                        ' example, cramount 2000 with msrper 15 gives 2000 * 15 / 100 = 300.00,
                        ' and that 300 is added to Amount for the total row.
                        myform.MSHFlexGrid1.set_TextMatrix(rowposition, 3, Format((MONEYDETAIL.Fields("cramount").Value * rsdate.Fields("msrper").Value) / 100, "########0.00"))
                        Amount += ((MONEYDETAIL.Fields("cramount").Value * rsdate.Fields("msrper").Value) / 100)
                    End If
                    ' The receipt number is shown trimmed with an MRT - prefix, so mno 57 becomes
                    ' MRT -57.
                    myform.MSHFlexGrid1.set_TextMatrix(rowposition, 2, "MRT -" & LTrim(RTrim(CType(MONEYDETAIL.Fields("mno").Value, String))))
                    If rsaaa.State = 1 Then rsaaa.Close()
                    ' The money header for this receipt supplies pay mode, instrument details and
                    ' narration. Mode C is shown as Cash, D as Draft and H as Chq. Only D and H
                    ' fill the number and date columns, and any other code leaves columns 4 to 6
                    ' blank.
                    rsaaa.Open("select * from [money] where mno='" & MONEYDETAIL.Fields("mno").Value & "'", constr, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsaaa.RecordCount > 0 Then
                        If rsaaa.Fields("mop").Value = "C" Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 4, "Cash")
                        ElseIf rsaaa.Fields("mop").Value = "D" Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 4, "Draft")
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 5, rsaaa.Fields("mopno").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 6, Format(rsaaa.Fields("mopdate").Value, "dd/MM/yy"))
                        ElseIf rsaaa.Fields("mop").Value = "H" Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 4, "Chq.")
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 5, rsaaa.Fields("mopno").Value)
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 6, Format(rsaaa.Fields("mopdate").Value, "dd/MM/yy"))
                        End If
                    End If
                    ' Invoice adjustment columns 7 to 9 are filled only for lines with a positive
                    ' paid value; for other lines they stay empty.
                    If MONEYDETAIL.Fields("paid").Value > 0 Then
                        ' ********************* WORK STARTED ON 01-06-2009
                        ' ************************* INVESTER NO
                        Dim str20091 As String
                        Dim InvestmentAmount As Double
                        Dim str200912 As String
                        str20091 = ""
                        InvestmentAmount = 0
                        str200912 = ""
                        If rsadjust.State = 1 Then rsadjust.Close()
                        ' Finds the adjustments that settle this receipt. Type 11 rows name the
                        ' receipt in tono and the invoice in fromno, while type 15 rows name it in
                        ' fromno and the invoice in tono. The orderby column fixes the order in
                        ' which invoices are listed.
                        rsadjust.Open("select adjustvalue.* from adjustvalue where ((tono ='" & LTrim(RTrim(mno)) & "' and type=11) or (fromno ='" & LTrim(RTrim(mno)) & "' and type=15)) order by orderby", constr, ADODB.CursorTypeEnum.adOpenStatic)
                        If rsadjust.RecordCount > 0 Then
                            rsadjust.MoveFirst()
                        End If
                        Do While rsadjust.EOF = False
                            If rsadjust.Fields("type").Value = 11 Then    ' ************* Work Satarted 20101122
                                ' A comma goes onto both lists before every entry after the first,
                                ' even when no date is found, so the nth number and the nth date
                                ' stay in step. For example, numbers D101,O5 pair with dates
                                ' 12/04/10,01/04/10.
                                If Len(LTrim(RTrim(str20091))) > 0 Then
                                    str20091 = str20091 & ","
                                End If
                                If Len(LTrim(RTrim(str200912))) > 0 Then
                                    str200912 = str200912 & ","
                                End If
                                ' For OPENING, the number gets an O prefix. The date comes from
                                ' the openingbalance row of type Distribution whose no1 is this
                                ' receipt's mno, not the adjusted number.
                                If UCase(LTrim(RTrim(CType(rsadjust.Fields("totype").Value, String)))) = "OPENING" Then
                                    str20091 = str20091 & "O" & LTrim(RTrim(CType(rsadjust.Fields("fromno").Value, String)))
                                    Opening = rsadjust.Fields("fromno").Value
                                    If RSPARTYSHARE.State = 1 Then RSPARTYSHARE.Close()
                                    RSPARTYSHARE.Open("select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(mno)) & "' and type='Distribution'", constr, ADODB.CursorTypeEnum.adOpenStatic)
                                    If RSPARTYSHARE.RecordCount > 0 Then
                                        RSPARTYSHARE.MoveFirst()
                                    End If
                                    str200912 = str200912 & LTrim(RTrim(Format(CType(RSPARTYSHARE.Fields("date").Value, Date), "dd/MM/yy")))
                                ElseIf UCase(LTrim(RTrim(CType(rsadjust.Fields("totype").Value, String)))) = "DISTRIBUTION" Then
                                    str20091 = str20091 & "D" & LTrim(RTrim(CType(rsadjust.Fields("fromno").Value, String)))
                                    If RSSALE.State = 1 Then RSSALE.Close()
                                    RSSALE.Open("select * from sale where invno='" & rsadjust.Fields("fromno").Value & "'", constr, ADODB.CursorTypeEnum.adOpenStatic)
                                    If RSSALE.RecordCount > 0 Then
                                        If RSPARTYSHARE.RecordCount > 0 Then
                                            RSPARTYSHARE.MoveFirst()
                                        End If
                                        str200912 = str200912 & LTrim(RTrim(Format(CType(RSSALE.Fields("invdate").Value, Date), "dd/MM/yy")))
                                    End If
                                Else
                                    ' Any other totype adds the bare number with no date, leaving
                                    ' an empty slot in the date list.
                                    str20091 = str20091 & LTrim(RTrim(CType(rsadjust.Fields("fromno").Value, String)))
                                End If
                                ' Val turns the amount into a number, giving 0 for text it cannot
                                ' read. Every adjustment adds to the invoice total whatever its
                                ' totype.
                                InvestmentAmount += Val(rsadjust.Fields("amount").Value)
                            ElseIf rsadjust.Fields("type").Value = 15 Then
                                If Len(LTrim(RTrim(str20091))) > 0 Then
                                    str20091 = str20091 & ","
                                End If
                                If Len(LTrim(RTrim(str200912))) > 0 Then
                                    str200912 = str200912 & ","
                                End If
                                If UCase(LTrim(RTrim(CType(rsadjust.Fields("totype").Value, String)))) = "OPENING" Then
                                    ' Str puts a leading space before a positive number, which
                                    ' LTrim removes.
                                    str20091 = str20091 & "O" & LTrim(RTrim(Str(rsadjust.Fields("tono").Value)))
                                    Opening = rsadjust.Fields("tono").Value
                                    If RSPARTYSHARE.State = 1 Then RSPARTYSHARE.Close()
                                    RSPARTYSHARE.Open("select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(mno)) & "' and type='Distribution'", constr, ADODB.CursorTypeEnum.adOpenStatic)
                                    If RSPARTYSHARE.RecordCount > 0 Then
                                        RSPARTYSHARE.MoveFirst()
                                    End If
                                    str200912 = str200912 & LTrim(RTrim(Format(CType(RSPARTYSHARE.Fields("date").Value, Date), "dd/MM/yy")))
                                ElseIf UCase(LTrim(RTrim(CType(rsadjust.Fields("totype").Value, String)))) = "DISTRIBUTION" Then
                                    str20091 = str20091 & "D" & LTrim(RTrim(Str(rsadjust.Fields("tono").Value)))
                                    If RSSALE.State = 1 Then RSSALE.Close()
                                    RSSALE.Open("select * from sale where invno='" & rsadjust.Fields("tono").Value & "'", constr, ADODB.CursorTypeEnum.adOpenStatic)
                                    If RSSALE.RecordCount > 0 Then
                                        str200912 = str200912 & LTrim(RTrim(Format(CType(RSSALE.Fields("invdate").Value, Date), "dd/MM/yy")))
                                    End If
                                    ' ********* WORK END HERE 20101122
                                Else
                                    str20091 = str20091 & LTrim(RTrim(Str(rsadjust.Fields("tono").Value)))
                                End If
                                InvestmentAmount += Val(rsadjust.Fields("amount").Value)
                            End If
                            rsadjust.MoveNext()
                        Loop
                        ' Column 7 lists the invoice numbers, column 8 their dates and column 9
                        ' the summed adjusted amount for this receipt.
                        myform.MSHFlexGrid1.set_TextMatrix(rowposition, 7, str20091)
                        myform.MSHFlexGrid1.set_TextMatrix(rowposition, 8, str200912)    ' ************** Work Started 20101122
                        myform.MSHFlexGrid1.set_TextMatrix(rowposition, 9, Format(InvestmentAmount, "########0.00"))
                    End If
                    ' Narration comes from the money header looked up above for this receipt.
                    myform.MSHFlexGrid1.set_TextMatrix(rowposition, 10, rsaaa.Fields("narration").Value)
                    If PARTY.State = 1 Then PARTY.Close()
                    ' Among all lines of this receipt, a line whose party has accounttype 17
                    ' supplies the name written into the Bank Name column. When several exist, the
                    ' first one returned is used.
                    PARTY.Open("select moneydetail.* from moneydetail where (mno ='" & LTrim(RTrim(mno)) & "' and pcode in (select party.pcode from party where accounttype=17))", constr, ADODB.CursorTypeEnum.adOpenStatic)
                    If PARTY.RecordCount > 0 Then
                        If rs6.State = 1 Then rs6.Close()
                        rs6.Open("select * from party where pcode=" & PARTY.Fields("pcode").Value, constr, ADODB.CursorTypeEnum.adOpenStatic)
                        If rs6.RecordCount > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(rowposition, 11, rs6.Fields("pname").Value)
                        End If
                    End If
                    ' Advance only after writing, and grow the grid so the next line has a row.
                    rowposition = rowposition + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                End If
                ' The cursor advances for every line, written or skipped, so the loop always
                ' reaches EOF.
                MONEYDETAIL.MoveNext()
            Loop
        End With
        ' Skipping a row leaves a blank line between the data and the totals row. With three
        ' written lines, rowposition ends at 4 and the total goes on row 5. Column 2 then shows 5
        ' - 2 = 3 as the line count, and Str adds a leading space.
        rowposition = rowposition + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(rowposition, 1, "Total : ")
        myform.MSHFlexGrid1.set_TextMatrix(rowposition, 2, Str(rowposition - 2))
        myform.MSHFlexGrid1.set_TextMatrix(rowposition, 3, Format(Amount, "#########0.00"))
        ' The form is shown once the grid is complete. The log gets the window title and at most
        ' the first 200 characters of the caption.
        myform.Show()
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, loginoperator)
    End Sub
End Class

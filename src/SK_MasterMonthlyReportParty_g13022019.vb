' Builds a party-by-month report of sales, transfers, credit notes, secondary sales, collections,
' inventory and outstandings. It settles the date range from the caller, the company year or a
' date dialog, then opens the SK_FrmCusparty picker for sale sources, parties, months and report
' types. The ticked months become the columns of myform's grid and the quoted IN list used by
' every query. One SELECT with the same nine columns is written per source, and the selected ones
' are joined with UNION into Ans1. The report is logged in DispRecord and handed with Ans1 to
' MasterMonthlyReportPartySub, and DispStack and DispRecord are returned through retval11.
Imports System.Object
Imports System.Math
Imports Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' DispRecord is an array, so rows written into it are seen by the caller even though it is
    ''' passed ByVal; DispStack is only changed locally and reaches the caller through the returned
    ''' retval11. Every early exit returns Nothing.
    ''' </summary>
    Function SK_MasterMonthlyReportParty_g13022019(myform As Object, constring As String, UseReportDateUniv As Object,
                                   cddt1 As Date, cddt2 As Date, DispStack As Object, DispRecord As Object(,),
                                   LoginOperator As String, Optional RptMenuPath As String = "",
                                   Optional RptLegend As String = "")

' An error never stops the method; the failing statement is skipped, so a failed query or grid
' read leaves later variables at their defaults and execution carries on.
On Error Resume Next
        Dim RstC As ADODB.Recordset
        Dim Conn5 As New ADODB.Connection
        Dim SqlStr As String
        ' Conn5 is the one connection for the whole call; each exit path below closes it before
        ' leaving.
        Conn5.Open(constring)

        ' cdt1 and cdt2 are not local variables, so the range settled here outlives this call and
        ' is what later steps and the dialog work from.
        cdt1 = cddt1
        cdt2 = cddt2
        ' With UseReportDateUniv False, the company row is always read and the date dialog is
        ' always shown; otherwise the dialog appears only when a date is missing.
        If UseReportDateUniv = False Then
            RstC = New ADODB.Recordset
            Dim ureport3 As Date
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            RstC.Open(SqlStr, Conn5, ADODB.CursorTypeEnum.adOpenStatic)

            ' Comparing a Date with "12:00:00 AM" converts the string to the default Date, so this
            ' catches a date that was never set, and the company financial-year bounds are used
            ' instead.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                'in case of quick launch
                cdt1 = RstC.Fields("yearfrom").Value 'this is a special approach
                cdt1.AddDays(-1)
                cdt2 = RstC.Fields("yearto").Value
                cdt1.AddDays(1)
                ureport3 = RstC.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            RstC.Close()
            ' A return value of 5 from Sk_CallDateDialog ends the report here, closing the
            ' connection and returning Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then Conn5.Close() : Exit Function
        Else
            ' Only a missing start or end date brings up the dialog in this branch; valid dates
            ' pass straight through.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then Conn5.Close() : Exit Function
            End If
        End If

        Dim Ans1 As String
        Dim Ans6 As String
        Dim x As Integer
        Dim Character As Integer
        Dim MCol, Cnt1 As Integer
        Dim UtoDate As String
        Dim UfDate As String
        Dim Cnt2 As Integer
        Dim Cnt4 As Integer
        Dim BrkVar3 As Integer
        Dim multistr As String
        Dim multistr3 As String
        Dim multistr4 As String
        Dim Action As Integer
        Dim Cstr1 As String
        Dim Cstr2 As String
        Dim SelectStr As String
        Dim StrType As String
        Dim TableIndex As String
        Dim FrmSelectStr As String
        Dim BaseSql As String
        Dim StrType2 As String
        Dim FrmSelectStr2 As String
        Dim StrType3 As String
        Dim SelectStr5 As String
        Dim FrmSelectStr5 As String
        Dim UserDate1 As String
        Dim UserDate2 As String
        Dim titlestr As String
        Dim SqlStr1 As String
        Dim SqlStr4 As String
        Dim SqlStr5 As String
        Dim Swaper As String
        Dim Swaper5 As String
        Dim ADDOUT As String
        ' UfDate and UtoDate are fixed strings in month/day/year order, taken after any dialog,
        ' and later stored in DispRecord.
        UfDate = Format(cdt1, "MM/dd/yyyy")
        UtoDate = Format(cdt2, "MM/dd/yyyy")
        ' Writing back into the ByVal parameters makes the settled range the one passed on to
        ' MasterMonthlyReportPartySub.
        cddt1 = cdt1
        cddt2 = cdt2
        'HQ.REGIONAL PARTY
        SelectStr = "|SL|SALE,TRANSFEROUT"
        StrType = "1"
        TableIndex = "3000"
        FrmSelectStr = "SELECT SALE TYPE"
        ' This party-list query is consumed by Sk_LoadCusparty before BaseSql is reused for report
        ' queries further down.
        BaseSql = "select pname, pcode from party  order by pname"
        StrType2 = "3000,1000"
        FrmSelectStr2 = "SELECT PARTY NAME,PCODE"
        Dim MonthFrom_Fdt As Date
        Dim MonthFrm_Tdt As Date
        ' Starting from day 1 of the start month ensures that month is listed even when cdt1 falls
        ' late in it.
        MonthFrom_Fdt = DateSerial(Year(cdt1), Month(cdt1), 1)
        MonthFrm_Tdt = cdt2
        ' One "MMM yy" entry per month, stepping one month at a time from the first day of the
        ' start month while it is not past the end date. E.g. 15 Jan 19 to 10 Mar 19 gives
        ' "Jan 19,Feb 19,Mar 19".
        Do While MonthFrom_Fdt <= MonthFrm_Tdt
            If multistr = "" Then
                multistr = Format(MonthFrom_Fdt, "MMM yy")
            Else
                multistr = multistr & "," & Format(MonthFrom_Fdt, "MMM yy")
            End If
            MonthFrom_Fdt = DateAdd("m", 1, MonthFrom_Fdt)
        Loop
        StrType3 = "SELECT MONTHS"
        ' The seven report types listed here line up with the Action numbers 1 to 7 used when Ans1
        ' is assembled.
        SelectStr5 = "|SL|PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"
        FrmSelectStr5 = "SELECT TYPE"
        ' The picker fills the SK_FrmCusparty grids that everything below reads: MSHFlexGrid1
        ' sources, MSHFlexGrid2 parties, MSHFlexGrid3 months, MSHFlexGrid4 report types.
        Sk_LoadCusparty(SelectStr, 1, FrmSelectStr, TableIndex, StrType, 1, Conn5, 0, "", "Show Head Qtr Total", BaseSql, 0, FrmSelectStr2, TableIndex, StrType, 1, Conn5, multistr, 1, StrType3, multistr3, multistr4, 1, Conn5, SelectStr5, 1, FrmSelectStr5, "2000", "1", 1, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' Rejecting the picker ends the report with nothing built.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Conn5.Close()
            Exit Function
        End If

        ' And binds tighter than Or, so both sources ticked or both unticked give BrkVar3 3 (sales
        ' and transfers); only SALE gives 1, only TRANSFEROUT gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            BrkVar3 = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                BrkVar3 = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    BrkVar3 = 2
                End If
            End If
        End If
        Character = 0
        ' A grid with just its header row offers nothing to choose, so the report stops.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            Conn5.Close()
            Exit Function
        End If
        ' Column 1 holds the tick (1 when ticked) and column 2 the value; each pick is quoted and
        ' comma-joined.
        For x = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 1) = 1 Then
                If Cstr1 = "" Then
                    Cstr1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                Else
                    Cstr1 = Cstr1 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                End If
                Cnt2 = Cnt2 + 1
                Character = Character + 1
            End If
        Next
        ' When no row is ticked, every row is taken, as if all had been ticked.
        If Character = 0 Then
            For x = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Cstr1 = "" Then
                    Cstr1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                Else
                    Cstr1 = Cstr1 & "," & "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(x, 2) & "'"
                End If
                Cnt2 = Cnt2 + 1

            Next
        End If

        Character = 0

        ' The output grid is reset to one fixed name column; a month column is appended per chosen
        ' month, then a TOTAL column.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)
        Cnt1 = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        ' With no months available, the report ends after the grid has been reset.
        If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
            Conn5.Close()
            Exit Function
        End If
        ' Each ticked month adds a grid column and an entry in Cstr2; ticking Jan 19 and Feb 19
        ' gives Cstr2 = 'Jan 19','Feb 19', matching the 'MMM yy' text every query compares
        ' against.
        For x = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 1) = 1 Then
                MCol = myform.MSHFlexGrid1.get_Cols
                myform.MSHFlexGrid1.set_Cols(MCol + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, MCol, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 2))
                myform.MSHFlexGrid1.set_ColWidth(MCol, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(MCol, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(MCol, 7)
                Cnt1 = Cnt1 + 1
                If Cstr2 = "" Then
                    Cstr2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 2) & "'"
                Else
                    Cstr2 = Cstr2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 2) & "'"
                End If
                Cnt2 = Cnt2 + 1
                Character = Character + 1
            End If
        Next
        ' When no month is ticked, all listed months become columns and enter Cstr2.
        If Character = 0 Then
            For x = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                MCol = myform.MSHFlexGrid1.get_Cols
                myform.MSHFlexGrid1.set_Cols(MCol + 1)
                myform.MSHFlexGrid1.set_TextMatrix(0, MCol, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 2))
                myform.MSHFlexGrid1.set_ColWidth(MCol, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(MCol, 7)
                myform.MSHFlexGrid1.set_ColAlignmentFixed(MCol, 7)
                Cnt1 = Cnt1 + 1
                If Cstr2 = "" Then
                    Cstr2 = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 2) & "'"
                Else
                    Cstr2 = Cstr2 & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(x, 2) & "'"
                End If
                Cnt2 = Cnt2 + 1
            Next
        End If


        ' TOTAL is always the last column, one past the final month column.
        MCol = myform.MSHFlexGrid1.get_Cols
        myform.MSHFlexGrid1.set_Cols(MCol + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, MCol, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(MCol, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(MCol, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(MCol, 7)

        If SK_FrmCusparty.Check1.Checked = True Then
            Cnt4 = 1
        Else
            Cnt4 = 0
        End If


        ' The month before the start is kept as "MMM yy" for the opening-stock query; a start of
        ' 15 Mar 19 gives 15 Feb 19 and UserDate2 "Feb 19".
        UserDate1 = DateAdd("M", -1, cdt1)
        UserDate2 = Format(Date.Parse(UserDate1), "MMM yy") 'like july 08
        titlestr = "Daily A/C Report" & cdt1 & " To " & cdt2


        ' Ans1 starts as a query limited to Party.Pcode 0, so Ans1 is never empty and every
        ' selected block below is appended through the UNION branch.
        Ans1 = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
"Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
"FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Sale.Invdate,'MMM yy') In (" & Cstr2 & ") And Party.Pcode = (0) GROUP BY Sale.Invdate, district.districtname, Party.Pname"
        ' Grouping is by invoice month, so one party returns one row per sMonth. Sdate ("yyyyMM",
        ' e.g. "201902") sorts in date order, whereas sMonth does not.
        BaseSql = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
"Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
"FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Sale.Invdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"
        ' Transfers are the second sale source. Type3 differs for every block, so under UNION a
        ' sale row and a transfer row with the same party, month and amount stay as two rows
        ' instead of merging.
        SqlStr1 = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
"Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
"FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Transferout.Invdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"
        ' Swaper is fixed here, before BaseSql and SqlStr1 are reassigned for the next sections;
        ' moving these choices below those reassignments would pick up the wrong queries.
        If BrkVar3 = 1 Then
            'master report
            Swaper = BaseSql
        Else
            If BrkVar3 = 2 Then
                'master report
                Swaper = SqlStr1
            Else
                If BrkVar3 = 3 Then
                    'master report
                    Swaper = (BaseSql & " UNION " & SqlStr1) & ""
                End If
            End If
        End If
        ' Credit notes sum Amount less discount per credit detail row, grouped by credit month.
        SqlStr4 = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth," & _
"Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
"FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Credit.Creditdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"

        ' BaseSql, SqlStr, SelectStr and SqlStr1 are reused for several sections, so each
        ' combination has to be built before its strings are overwritten.
        BaseSql = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
"Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
"FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Sale.Invdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"
        SqlStr = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
"Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
"FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Transferout.Invdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"
        SelectStr = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth," & _
"Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
"FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Credit.Creditdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"

        ' Net sale unions the chosen sources ('A') with credits ('B'); the credit part is included
        ' for every BrkVar3 value.
        If BrkVar3 = 1 Then
            'master report
            Swaper5 = (BaseSql & " UNION " & SelectStr) & ""
        Else
            If BrkVar3 = 2 Then
                'master report
                Swaper5 = (SqlStr & " UNION " & SelectStr) & ""
            Else
                If BrkVar3 = 3 Then
                    'master report
                    Swaper5 = (BaseSql & " UNION " & SqlStr & " UNION " & SelectStr) & ""
                End If
            End If
        End If

        ' Within sec sale, sales and transfers are 'A', credits 'B', opening inventory 'C' and
        ' inventory inside the months, the closing stock, 'D'.
        BaseSql = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
"Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
"FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Sale.Invdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"
        ' Same transfer block as for primary sale, but tagged Type3 9 and Type1 5 so its rows
        ' belong to the sec sale section.
        SqlStr1 = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
"Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
"FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Transferout.Invdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"
        ' Sec sale credits are tagged 'B'.
        SelectStr = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth," & _
"Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
"FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Credit.Creditdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"
        ' The opening stock compares against the single month UserDate2, not the chosen month
        ' list, so it always covers the month before the range.
        SqlStr5 = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth," & _
"Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount " & _
"FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(inventory.dateofinventory,'MMM yy') = '" & UserDate2 & "'  GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"
        ' Closing stock uses the chosen months; Ans6 takes this SqlStr before it is reassigned for
        ' the inventory report.
        SqlStr = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth," & _
"Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount " & _
"FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(inventory.dateofinventory,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"

        ' Every sec sale mix carries credits, the opening stock and the closing stock; only the
        ' sale sources change with BrkVar3.
        If BrkVar3 = 1 Then
            'master report
            Ans6 = (BaseSql & " UNION " & SelectStr & " UNION " & SqlStr5 & " UNION " & SqlStr) & ""
        Else
            If BrkVar3 = 2 Then
                'master report
                Ans6 = (SqlStr1 & " UNION " & SelectStr & " UNION " & SqlStr5 & " UNION " & SqlStr) & ""
            Else
                If BrkVar3 = 3 Then
                    'master report
                    Ans6 = (BaseSql & " UNION " & SqlStr1 & " UNION " & SelectStr & " UNION " & SqlStr5 & " UNION " & SqlStr) & ""
                End If
            End If
        End If


        ' Collection sums Cramount straight from Moneydetail by payment month, with no header or
        ' detail table.
        SelectStr5 = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM yy') As sMonth," & _
"Format(Moneydetail.mdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Moneydetail.Cramount) AS Amount " & _
"FROM (Moneydetail LEFT JOIN Party On Moneydetail.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Moneydetail.mdate,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(Moneydetail.mdate,'MMM yy'), Format(Moneydetail.mdate,'yyyyMM'), district.districtname, Party.Pname"
        ' Reassigning SqlStr here is safe because Swaper5 and Ans6 have already taken its earlier
        ' values.
        SqlStr = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth," & _
"Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount " & _
"FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(inventory.dateofinventory,'MMM yy') In (" & Cstr2 & ")  GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"
        ' Outstandings sum Gross minus Paid from invoice headers, leaving out detail rows so each
        ' invoice counts once, and only for invoices not fully paid.
        SelectStr = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
"Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount " & _
"FROM (Sale LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Sale.Invdate,'MMM yy') In (" & Cstr2 & ") " & _
" And Sale.Gross > Sale.Paid GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

        SqlStr1 = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
"Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount " & _
"FROM (Transferout LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
"Where Format(Transferout.Invdate,'MMM yy') In (" & Cstr2 & ") " & _
" And Transferout.Gross > Transferout.Paid GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

        ' The sale sources chosen for outstandings follow the same BrkVar3 rule as primary sale.
        If BrkVar3 = 1 Then
            'master report
            ADDOUT = SelectStr
        Else
            If BrkVar3 = 2 Then
                'master report
                ADDOUT = SqlStr1
            Else
                If BrkVar3 = 3 Then
                    'master report
                    ADDOUT = (SelectStr & " UNION " & SqlStr1) & ""
                End If
            End If
        End If
        Character = 0
        ' With no report type rows, the report ends before anything is assembled.
        If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
            Conn5.Close()
            Exit Function
        End If
        ' Action 1 adds primary sale, 2 credit note, 3 net sale, 4 sec sale, 5 collection, 6
        ' inventory and 7 outstandings; each is added at most once, in that order, whatever the
        ' order of ticking.
        For Action = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(Action, 1) = 1 Then
                If Action = 1 Then
                    If Ans1 = "" Then
                        Ans1 = Swaper
                    Else
                        Ans1 = Ans1 & " UNION " & Swaper & ""
                    End If
                Else
                    If Action = 2 Then
                        If Ans1 = "" Then
                            Ans1 = SqlStr4
                        Else
                            Ans1 = Ans1 & " UNION " & SqlStr4 & ""
                        End If
                    Else
                        If Action = 3 Then
                            If Ans1 = "" Then
                                Ans1 = Swaper5
                            Else
                                Ans1 = Ans1 & " UNION " & Swaper5 & ""
                            End If

                        Else
                            If Action = 4 Then
                                If Ans1 = "" Then
                                    Ans1 = Ans6
                                Else
                                    Ans1 = Ans1 & " UNION " & Ans6 & ""
                                End If
                            Else
                                If Action = 5 Then
                                    If Ans1 = "" Then
                                        Ans1 = SelectStr5
                                    Else
                                        Ans1 = Ans1 & " UNION " & SelectStr5 & ""
                                    End If

                                Else
                                    If Action = 6 Then
                                        If Ans1 = "" Then
                                            Ans1 = SqlStr
                                        Else
                                            Ans1 = Ans1 & " UNION " & SqlStr & ""
                                        End If
                                    Else
                                        If Action = 7 Then
                                            If Ans1 = "" Then
                                                Ans1 = ADDOUT
                                            Else
                                                Ans1 = Ans1 & " UNION " & ADDOUT & ""
                                            End If

                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If

                End If
                ' Character counts ticked types so the fallback below knows whether any were
                ' chosen.
                Character = Character + 1
            End If
        Next
        ' When no type is ticked, all seven blocks are added, one per grid row.
        If Character = 0 Then
            For Action = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If Action = 1 Then
                    If Ans1 = "" Then
                        Ans1 = Swaper
                    Else
                        Ans1 = Ans1 & " UNION " & Swaper & ""
                    End If
                Else
                    If Action = 2 Then
                        If Ans1 = "" Then
                            Ans1 = SqlStr4
                        Else
                            Ans1 = Ans1 & " UNION " & SqlStr4 & ""
                        End If
                    Else
                        If Action = 3 Then
                            If Ans1 = "" Then
                                Ans1 = Swaper5
                            Else
                                Ans1 = Ans1 & " UNION " & Swaper5 & ""
                            End If
                        Else
                            If Action = 4 Then
                                If Ans1 = "" Then
                                    Ans1 = Ans6
                                Else
                                    Ans1 = Ans1 & " UNION " & Ans6 & ""
                                End If
                            Else
                                If Action = 5 Then
                                    If Ans1 = "" Then
                                        Ans1 = SelectStr5
                                    Else
                                        Ans1 = Ans1 & " UNION " & SelectStr5 & ""
                                    End If

                                Else
                                    If Action = 6 Then
                                        If Ans1 = "" Then
                                            Ans1 = SqlStr
                                        Else
                                            Ans1 = Ans1 & " UNION " & SqlStr & ""
                                        End If
                                    Else
                                        If Action = 7 Then
                                            If Ans1 = "" Then
                                                Ans1 = ADDOUT
                                            Else
                                                Ans1 = Ans1 & " UNION " & ADDOUT & ""
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
                Cnt2 = Cnt2 + 1

            Next
        End If
        ' The report takes the next slot on the display stack; DispRecord must have room for index
        ' DispStack in its first dimension.
        DispStack = DispStack + 1
        ' Column 0 names the entry, 1 to 2 keep the form and connection string, 3 to 4 the
        ' formatted dates and 5 to 6 the raw dates as text.
        DispRecord(DispStack, 0) = "Master Monthly Report Party|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = UfDate
        DispRecord(DispStack, 4) = UtoDate
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        ' BrkVar3 and the assembled Ans1 go to MasterMonthlyReportPartySub together with the
        ' written-back dates.
        MasterMonthlyReportPartySub(myform, constring, cddt1, cddt2, BrkVar3, Ans1, LoginOperator, "", "")
        ' The form is closed only after the report has read its Check1.
        SK_FrmCusparty.Close()
        ' retval11 is cleared first so values from an earlier call don't remain, then the new
        ' DispStack and DispRecord are added with "1" and "2" and it is returned.
        retval11.Clear() : retval11.Add("1", DispStack) : retval11.Add("2", DispRecord) : SK_MasterMonthlyReportParty_g13022019 = retval11

        ' The connection is closed last, after the report and the return value have been set.
        Conn5.Close()
    End Function

End Class

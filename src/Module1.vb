''' <summary>
''' Values shared by the report entries: the dates the date dialog sets, the company connection
''' and the host's operator.
''' </summary>
Public Module Module1
    Public cdt1, cdt2 As Date
    Public h_cdt1 As Date
    Public ADOStrcnn As String
    Public G_con As ADODB.Connection
    Public P_MasterStr As String
    Public LoginOperator As String
    Public LotNoSuffixRequired As String
    Public ErrorIntTr As Integer
    Public mdlZone1 As Integer = 5
    Public PPhead As String = "PMS"
    Public ReportSerial As Integer = 5
End Module

''' <summary>The report kind kept after "|PMS|" in the back-navigation record.</summary>
Public Enum ReportType
    Report = 5
    SALES = 5
End Enum

''' <summary>The list the host's report menu shows a report under.</summary>
Public Enum Sk_ListBoxId
    Sk_reports = 5
End Enum

''' <summary>The report the host calls through an interface.</summary>
Public Interface IPmsMGTReportNet4
    ''' <summary>
    ''' Hosts call this report through the interface; when omitted, RptMenuPath and RptLegend
    ''' default to empty strings and letterformat defaults to 0.
    ''' </summary>
    Sub ContributionOverallVsParty(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal ALL_PARTY As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
End Interface

Partial Public Class PmsMGTReportNet4
    Implements IPmsMGTReportNet4
End Class

Namespace Global.CallaZa
    ''' <summary>Joins CallaZa to the report class whose bodies its entry calls.</summary>
    Partial Public Class CallaZa
        Inherits Global.PmsMGTReportNet4.PmsMGTReportNet4
    End Class
End Namespace

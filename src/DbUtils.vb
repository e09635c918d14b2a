Namespace Global.DbUtilsModule
    Public Class DbUtils
        ' Quoted MySQL literals, pasted straight into the SQL by the callers.
        Public Shared Function FormatDate(ByVal value As Date) As String
            Return value.ToString("\'yyyy-MM-dd\'", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function FormatDateTime(ByVal value As Date) As String
            Return value.ToString("\'yyyy-MM-dd HH:mm:ss\'", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace

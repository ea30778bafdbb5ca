' Returns a SQL expression, in the dialect picked by the GlobalData flags, that counts whole
' sDaySpan-day periods from January 1 of the chart year to SampleDate.
Partial Module Calendar_ASP

    Private Function SQLDateDiff(ByVal sDaySpan As String) As String
        Dim sStartYear As String
        ' Addition runs before concatenation, so an sChartYear of "-1" in 2024 gives 2023-01-01.
        sStartYear = GlobalData.Pound & Now.Year + Val(sChartYear) & "-01-01" & GlobalData.Pound
        If GlobalData.UseMySQL Then
            Return "FLOOR(DateDiff(SampleDate," & sStartYear & ")/" & sDaySpan & ")"
        ElseIf GlobalData.UseSQL Then
            Return "CONVERT(INT,DATEDIFF(day," & sStartYear & ",[SampleDate])/" & sDaySpan & ")"
        ElseIf GlobalData.UseSQLite Then
            Return "CAST((julianday(SampleDate)-julianday(" & sStartYear & "))/" & sDaySpan & " AS INTEGER)"
        Else
            Return "INT(DateDiff(""d""," & sStartYear & ",[SampleDate])/" & sDaySpan & ")"
        End If
    End Function
End Module

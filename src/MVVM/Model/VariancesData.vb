Namespace MVVM.Model

    ''' <summary>
    ''' Data container for the Variances report.
    ''' </summary>
    Public Class VariancesData

        ''' <summary>
        ''' Neither list is created here, so both are Nothing until assigned.
        ''' </summary>
        Public Property Tasks As List(Of VariancesTaskData)
        Public Property BaseTasks As List(Of ReportTaskData)

    End Class

End Namespace

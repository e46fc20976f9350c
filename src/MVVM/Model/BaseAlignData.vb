Namespace MVVM.Model

    Public Class BaseAlignData

        ''' <summary>
        ''' Summary tasks selected by the user.
        ''' </summary>
        ''' <returns></returns>
        Public Property Summaries As List(Of ReportTaskData)

        ''' <summary>
        ''' Child tasks immediately underneath each summary
        ''' </summary>
        ''' <returns></returns>
        Public Property Children As List(Of ReportTaskData)

        ''' <summary>
        ''' No member stands for an aligned summary, so every value in SummaryAlignmentMap marks
        ''' some misalignment.
        ''' </summary>
        Public Enum MisalignmentType
            Start
            Finish
            Both
            Missing
        End Enum

        ''' <summary>
        ''' Summary tasks as keys, types of misalignment as values
        ''' </summary>
        ''' <returns></returns>
        Public Property SummaryAlignmentMap As Dictionary(Of Long, MisalignmentType)

    End Class

End Namespace

' Models task rows for a variance report, keeping prior-file and baseline dates next to untyped
' variance values. After CreateFromBase copies the shared fields, SetAdditionalProperties takes
' four raw date values and stores them as date-only values. The four variance properties are not
' set here.
Namespace MVVM.Model

    Public Class VariancesTaskData
        Inherits ReportTaskData

        Public Property PriorStart() As Date?
        Public Property PriorFinish() As Date?
        Public Property VarBaselineStart() As Date?
        Public Property VarBaselineFinish() As Date?

        Public Property PriorStartVariance() As Object
        Public Property PriorFinishVariance() As Object
        Public Property BaselineStartVariance() As Object
        Public Property BaselineFinishVariance() As Object


        Public Shared Function CreateFromBase([base] As ReportTaskData) As VariancesTaskData
            Return New VariancesTaskData() With {.UID = [base].UID, .ID = [base].ID, .Name = [base].Name, .BaselineStart = [base].BaselineStart, .BaselineFinish = [base].BaselineFinish, .Start = [base].Start, .Finish = [base].Finish, .ActualStart = [base].ActualStart, .ActualFinish = [base].ActualFinish, .Duration = [base].Duration, .TotalSlack = [base].TotalSlack, .DurationDisplay = [base].DurationDisplay, .TotalSlackDisplay = [base].TotalSlackDisplay, .Summary = [base].Summary, .OutlineChildren = [base].OutlineChildren, .CustomValues = [base].CustomValues, .OutlineLevel = [base].OutlineLevel}
        End Function


        ''' <summary>
        ''' Each argument becomes a date only if IsDate accepts it, and .Date drops the time. A
        ''' value at 17:30 on some day is stored as that day at midnight, while Nothing or non-date
        ''' text leaves the property Nothing.
        ''' </summary>
        Public Sub SetAdditionalProperties(ByVal ps As Object,
                                           ByVal pf As Object,
                                           ByVal vbs As Object,
                                           ByVal vbf As Object)
            Try
                ' All four dates are cleared first, so a value from an earlier call does not
                ' survive when the new input is not a date.
                PriorStart = Nothing
                PriorFinish = Nothing
                VarBaselineStart = Nothing
                VarBaselineFinish = Nothing

                'Set the prior start date.
                If IsDate(ps) Then PriorStart = CDate(ps).Date

                'Set the prior finish date.
                If IsDate(pf) Then PriorFinish = CDate(pf).Date

                'Set the task baseline start date.
                If IsDate(vbs) Then VarBaselineStart = CDate(vbs).Date

                'Set the task baseline finish date.
                If IsDate(vbf) Then VarBaselineFinish = CDate(vbf).Date
            Catch ex As Exception
                ' Any conversion error goes back to the caller unchanged.
                Throw
            End Try

        End Sub

    End Class

End Namespace

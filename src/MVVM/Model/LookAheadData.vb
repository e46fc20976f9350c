' Models rows of a look-ahead task list. CreateFromBase copies each row from a ReportTaskData,
' then SetAdditionalProperties adds the row's interval, its impact, empty comments, the project
' task's notes and optional custom columns. LookAheadData only holds the finished list.
Imports ScheduleAssistant.Core
Imports MSProj = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model

    Public Class LookAheadTaskData
        Inherits ReportTaskData

        Public Property Comments As String

        Public Property Notes As String

        Public Property IntervalName As String

        Public Property IntervalFinish As Date


        Public Shared Function CreateFromBase(ByVal [base] As ReportTaskData) As LookAheadTaskData
            Return New LookAheadTaskData() With {.UID = [base].UID, .ID = [base].ID, .Name = [base].Name, .BaselineStart = [base].BaselineStart, .BaselineFinish = [base].BaselineFinish, .Start = [base].Start, .Finish = [base].Finish, .ActualStart = [base].ActualStart, .ActualFinish = [base].ActualFinish, .Duration = [base].Duration, .TotalSlack = [base].TotalSlack, .DurationDisplay = [base].DurationDisplay, .TotalSlackDisplay = [base].TotalSlackDisplay, .Summary = [base].Summary, .OutlineChildren = [base].OutlineChildren, .CustomValues = [base].CustomValues, .OutlineLevel = [base].OutlineLevel}
        End Function


        Public Sub SetAdditionalProperties(ByVal project As MSProj.Project,
                                           ByVal intervalName As String,
                                           ByVal intervalFinish As Date,
                                           ByVal minImpactThreshold As UInteger,
                                           ByVal maxImpactThreshold As UInteger,
                                           Optional ByVal customFieldIDs As List(Of ProjFieldData) = Nothing)

            ' The interval values, impact and empty Comments are set before the task lookup, so
            ' they are kept even when the lookup fails and the method returns early without Notes
            ' or custom columns.
            With project.Tasks

                'Set required properties from the actual project that aren't included in the base report task data.
                Me.IntervalName = intervalName
                Me.IntervalFinish = intervalFinish

                SetImpact(project, minImpactThreshold, maxImpactThreshold)

                Comments = ""

                'set custom fields
                Dim projTask As MSProj.Task

                Try
                    projTask = .UniqueID(UID)
                Catch pEx As Exception
                    Return
                End Try

                Notes = projTask.Notes

                ' Custom columns are skipped when no field list is passed, which is the default.
                If customFieldIDs IsNot Nothing Then
                    SetCustomColumnData(projTask, customFieldIDs)
                End If

            End With

        End Sub


    End Class


    Public Class LookAheadData

        Public Property Tasks() As List(Of LookAheadTaskData)

    End Class

End Namespace

' Models the tasks-needing-status list. CreateFromBase copies a ReportTaskData into a
' StatusTaskData with Comments set to an empty string. SetAdditionalProperties then fills custom
' columns from the project task that has the same unique ID. TasksNeedingStatusData keeps the
' converted rows next to a list of base ReportTaskData rows.
Imports ScheduleAssistant.Core
Imports MSProj = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model

    ''' <summary>
    ''' Add custom fields to store > 1 field/task
    ''' </summary>
    Public Class StatusTaskData
        Inherits ReportTaskData

        Public Property Required() As String

        Public Property Comments() As String


        Public Shared Function CreateFromBase(ByVal [base] As ReportTaskData) As StatusTaskData
            Return New StatusTaskData() With {.UID = [base].UID, .ID = [base].ID, .Name = [base].Name, .BaselineStart = [base].BaselineStart, .BaselineFinish = [base].BaselineFinish, .Start = [base].Start, .Finish = [base].Finish, .ActualStart = [base].ActualStart, .ActualFinish = [base].ActualFinish, .Duration = [base].Duration, .TotalSlack = [base].TotalSlack, .DurationDisplay = [base].DurationDisplay, .TotalSlackDisplay = [base].TotalSlackDisplay, .Summary = [base].Summary, .OutlineChildren = [base].OutlineChildren, .Comments = "", .CustomValues = [base].CustomValues, .OutlineLevel = [base].OutlineLevel}
        End Function


        Public Sub SetAdditionalProperties(ByVal project As MSProj.Project, ByVal customFields As List(Of ProjFieldData))

            Dim projTask As MSProj.Task

            'Stop here if the task cannot be read from MS Project.
            Try
                ' A lookup failure returns early and leaves the custom columns unset. Required is
                ' not set anywhere in this class.
                projTask = project.Tasks.UniqueID(UID)
            Catch pEx As Exception
                Return
            End Try

            SetCustomColumnData(projTask, customFields)

        End Sub


    End Class


    Public Class TasksNeedingStatusData

        Public Property Tasks() As List(Of StatusTaskData)

        Public Property BaseTasks() As List(Of ReportTaskData)

    End Class

End Namespace

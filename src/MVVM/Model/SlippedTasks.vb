' Models slipped-task rows. CreateFromBase copies the shared fields, including PercentComplete,
' from a ReportTaskData. SetAdditionalProperties then reads the live project task to fill the CAM
' percent, core issue, impact, risk text, slip type and slip variance. If the lookup by unique ID
' throws or finds nothing, all of these stay unset. SlippedTasksData only holds the resulting
' list.
Imports ScheduleAssistant.Core
Imports MSProj = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model

    ''' <summary>
    ''' Add the properties specific to slipped tasks to the base report task data.
    ''' </summary>
    Public Class SlipTaskData
        Inherits ReportTaskData

        Public Property TaskAtRiskText() As String

        Public Property CamPC() As Integer

        Public Property SlipVariance() As String

        Public Property SlipType() As String


        Public Shared Function CreateFromBase(ByVal [base] As ReportTaskData) As SlipTaskData
            Return New SlipTaskData() With {.UID = [base].UID, .ID = [base].ID, .Name = [base].Name, .BaselineStart = [base].BaselineStart, .BaselineFinish = [base].BaselineFinish, .Start = [base].Start, .Finish = [base].Finish, .ActualStart = [base].ActualStart, .ActualFinish = [base].ActualFinish, .Duration = [base].Duration, .TotalSlack = [base].TotalSlack, .DurationDisplay = [base].DurationDisplay, .TotalSlackDisplay = [base].TotalSlackDisplay, .Summary = [base].Summary, .OutlineChildren = [base].OutlineChildren, .CustomValues = [base].CustomValues, .PercentComplete = [base].PercentComplete, .OutlineLevel = [base].OutlineLevel}
        End Function


        Public Sub SetAdditionalProperties(ByVal project As MSProj.Project,
                                           ByVal camPcFieldID As Long,
                                           ByVal riskThreshold As UInteger,
                                           ByVal minImpactThreshold As UInteger,
                                           ByVal maxImpactThreshold As UInteger)

            'Set required properties from the actual project that aren't included in the base report task data.
            Dim projTask As MSProj.Task

            Try
                projTask = project.Tasks.UniqueID(UID)
            Catch cEx As Exception
                Return
            End Try

            If projTask Is Nothing Then Return

            'get custom field value for CAM %C
            If camPcFieldID <= 0 Then
                ' -1 marks that no CAM field is configured, and the risk check below skips any
                ' negative CamPC.
                CamPC = -1
            Else
                ' The field text is converted to Integer, so the configured field must hold
                ' numeric text.
                CamPC = CType(projTask.GetField(camPcFieldID), Integer)
            End If

            'task at risk
            SetCoreIssue(projTask)
            SetImpact(project, minImpactThreshold, maxImpactThreshold)


            ' A task is at risk when the two percentages differ by more than the threshold. For
            ' example, CamPC 60 and PercentComplete 45 differ by 15, which is more than a
            ' threshold of 10, so the text is set. With a threshold of 15 no text is set, and
            ' TaskAtRiskText keeps its earlier value.
            If CamPC >= 0 AndAlso Math.Abs(CamPC - PercentComplete) > CLng(riskThreshold) Then
                Dim durDisp As String = Common.FormatDuration(CType(projTask.Duration, Long), project)
                Dim remDurDisp As String = Common.FormatDuration(CType(projTask.RemainingDuration, Long), project)

                TaskAtRiskText = String.Format("Est%={0} | %CAM={1} | Dur={2} | Rem={3}",
                                        CStr(PercentComplete), CStr(CamPC), durDisp, remDurDisp)
            End If

            SetTypeAndVariance(project)

        End Sub


        ''' <summary>
        ''' A task with no baseline start, or one that has already started, is measured as a finish
        ''' slip from baseline finish to current finish. An unstarted task with a baseline start is
        ''' measured as a start slip. DateDifference returns the working minutes between the two
        ''' dates, so a later current date gives a positive variance.
        ''' </summary>
        Private Sub SetTypeAndVariance(ByVal project As MSProj.Project)
            If BaselineStart Is Nothing OrElse ActualStart IsNot Nothing Then
                'Finish slip
                SlipType = "Finish"
                SlipVariance = Common.FormatDuration(project.Application.DateDifference(BaselineFinish, Finish), project)
            Else
                SlipType = "Start"
                SlipVariance = Common.FormatDuration(project.Application.DateDifference(BaselineStart, Start), project)
            End If
        End Sub

    End Class


    Public Class SlippedTasksData

        Public Property Slips() As List(Of SlipTaskData)

    End Class

End Namespace

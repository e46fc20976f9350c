' Extends the shared report task data with dashboard fields: a count for each dependency type, a
' slack bin, the constraint type, and text forms of these for display. An instance is built in two
' steps. CreateFromBase copies the common fields from a ReportTaskData into a new object.
' SetAdditionalProperties then looks the task up in the Project by its copied UID and fills in the
' counts, the constraint and the slack bin. TaskType, ConstraintTypeText and SlackBinText are
' worked out on each read from the stored fields.
Imports System.Runtime.Serialization
Imports Microsoft.Office.Interop


Namespace MVVM.Model

    <DataContract(Name:="DashboardTaskData")>
    Public Class DashboardTaskData
        Inherits ReportTaskData

        ''' <summary>
        ''' Orders 1 to 7 number only this class's members; the data contract serializer writes the
        ''' inherited members first.
        ''' </summary>
        <DataMember(Name:="FSCount", Order:=1)>
        Public Property FSCount As Long

        <DataMember(Name:="FFCount", Order:=2)>
        Public Property FFCount As Long

        <DataMember(Name:="SSCount", Order:=3)>
        Public Property SSCount As Long

        <DataMember(Name:="SFCount", Order:=4)>
        Public Property SFCount As Long

        <DataMember(Name:="SlackBin", Order:=5)>
        Public Property SlackBin As SlackBins

        <DataMember(Name:="ConstraintType", Order:=6)>
        Public Property ConstraintType As MSProject.PjConstraint

        <DataMember(Name:="TaskType", Order:=7)>
        Public ReadOnly Property TaskType As String
            Get
                ' Summary is tested first, so a summary task is labelled Summary whatever its
                ' duration; otherwise a Duration that evaluates to false, such as zero, gives
                ' Milestone.
                If Summary Then
                    Return "Summary"
                ElseIf Duration Then
                    Return "Task"
                Else
                    Return "Milestone"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Not serialized because it is derived from ConstraintType, so only the enum value is
        ''' stored.
        ''' </summary>
        <IgnoreDataMember>
        Public ReadOnly Property ConstraintTypeText As String
            Get
                Dim constraintText As String
                ' Set constraint type to something useful.
                Select Case ConstraintType
                    Case MSProject.PjConstraint.pjSNLT
                        constraintText = "SNLT"
                    Case MSProject.PjConstraint.pjSNET
                        constraintText = "SNET"
                    Case MSProject.PjConstraint.pjFNLT
                        constraintText = "FNLT"
                    Case MSProject.PjConstraint.pjFNET
                        constraintText = "FNET"
                    Case MSProject.PjConstraint.pjALAP
                        constraintText = "ALAP"
                    Case MSProject.PjConstraint.pjASAP
                        constraintText = "ASAP"
                    Case MSProject.PjConstraint.pjMSO
                        constraintText = "MSO"
                    Case MSProject.PjConstraint.pjMFO
                        constraintText = "MFO"
                    Case Else
                        constraintText = ""
                End Select
                Return constraintText
            End Get
        End Property

        <IgnoreDataMember>
        Public ReadOnly Property SlackBinText As String
            Get
                Select Case SlackBin
                    Case SlackBins.Negative
                        Return " < 0d"
                    Case SlackBins.Zero
                        Return "0d"
                    Case SlackBins.LessThanTen
                        Return "0d - 10d"
                    Case SlackBins.TenPlus
                        Return "10+d"
                    ' SlackBins.None falls here and gives an empty string, so finished tasks show
                    ' no slack label.
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Copies the shared fields below from base into a new instance and reads nothing from the
        ''' current one. Link counts start at zero, and SlackBin and ConstraintType start at their
        ''' defaults, so SetAdditionalProperties must follow.
        ''' </summary>
        Public Function CreateFromBase(ByVal base As ReportTaskData) As DashboardTaskData

            Dim newTask As DashboardTaskData = New DashboardTaskData() With {
                    .UID = base.UID,
                    .ID = base.ID,
                    .Name = base.Name,
                    .BaselineStart = base.BaselineStart,
                    .BaselineFinish = base.BaselineFinish,
                    .Start = base.Start,
                    .Finish = base.Finish,
                    .ActualStart = base.ActualStart,
                    .ActualFinish = base.ActualFinish,
                    .Duration = base.Duration,
                    .TotalSlack = base.TotalSlack,
                    .DurationDisplay = base.DurationDisplay,
                    .TotalSlackDisplay = base.TotalSlackDisplay,
                    .Summary = base.Summary,
                    .OutlineChildren = base.OutlineChildren,
                    .CustomValues = base.CustomValues,
                    .PercentComplete = base.PercentComplete,
                    .OutlineLevel = base.OutlineLevel
                }

            Return newTask

        End Function
        ''' <summary>
        ''' Common procedures to set extra properties on all task data objects.
        ''' </summary>
        ''' <param name="project">The source project.</param>
        Public Sub SetAdditionalProperties(ByVal project As MSProject.Project)

            ' Get the source task from the project.
            Dim sourceTask As MSProject.Task
            Try
                ' The lookup uses the UID copied from the base data, so the UID must be set before
                ' this is called.
                sourceTask = project.Tasks.UniqueID(Me.UID)
            Catch ex As Exception
                ' A failed lookup is rethrown with the UID and project name in its message, and
                ' the original exception is kept as the inner exception.
                Throw New Exception("Task UID " & Me.UID & " not found in project " & project.Name & ".", ex)
            End Try

            ' Set constraint type.
            Me.ConstraintType = CInt(sourceTask.ConstraintType)

            ' Set link counts.
            For Each d As MSProject.TaskDependency In sourceTask.TaskDependencies
                ' Each dependency adds one to its link type's counter. The counters are never
                ' reset, so calling this twice on one instance doubles them.
                Select Case d.Type
                    Case MSProject.PjTaskLinkType.pjFinishToStart
                        Me.FSCount += 1
                    Case MSProject.PjTaskLinkType.pjFinishToFinish
                        Me.FFCount += 1
                    Case MSProject.PjTaskLinkType.pjStartToStart
                        Me.SSCount += 1
                    Case MSProject.PjTaskLinkType.pjStartToFinish
                        Me.SFCount += 1
                End Select
            Next

            ' If this is a live task then set slack bins.
            If Not IsDate(sourceTask.ActualFinish) Then

                ' Calculate slack in days.
                Dim totalSlackDays As Double = Me.TotalSlack / (60 * project.HoursPerDay)

                ' If it's a negative number or exactly zero then set the flags.
                If totalSlackDays < 0 Then
                    ' TotalSlack is in minutes. At 8 hours per day, 2400 / 480 = 5 days gives
                    ' LessThanTen, and 4800 / 480 = 10 gives TenPlus.
                    Me.SlackBin = SlackBins.Negative
                ElseIf totalSlackDays = 0 Then
                    ' Only an exact zero lands here; even one minute of slack divides to a small
                    ' positive fraction.
                    Me.SlackBin = SlackBins.Zero

                    ' If fraction of a day, set to less than 10 days bin
                ElseIf totalSlackDays > 0 And totalSlackDays < 10 Then
                    ' At 8 hours per day, 240 minutes gives 240 / 480 = 0.5 days, which falls in
                    ' this bin.
                    Me.SlackBin = SlackBins.LessThanTen

                    ' Set the flag for tasks with more than 10 days slack.
                ElseIf totalSlackDays >= 10 Then
                    ' The boundary is inclusive, so exactly 10 days goes here.
                    Me.SlackBin = SlackBins.TenPlus
                End If

            Else
                ' A task whose ActualFinish is a date counts as finished and gets None.
                Me.SlackBin = SlackBins.None
            End If

        End Sub

    End Class

End Namespace

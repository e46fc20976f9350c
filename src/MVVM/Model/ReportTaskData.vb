' Builds a serializable snapshot of a Microsoft Project task for reporting. GetBaseFromProject
' copies core fields from an interop Task, then the Set methods add optional data to the same
' instance: field text, duration display strings, outline children, an impact level from slack,
' and a core-issue list from walking unfinished predecessors. The walk keeps its working
' dictionary per instance and clears it on each call.
Imports System.Runtime.Serialization
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.Core

Namespace MVVM.Model
<DataContract(Name:="ReportTaskData")>
Public Class ReportTaskData
	'used to represent a task on a given sheet, across all sheets where the task is present
	'data includes a subset of the most commonly needed information for reporting
	<DataMember(Name:="UID", Order:=1)>
	Public Property UID As Long
	<DataMember(Name:="ID", Order:=2)>
	Public Property ID As Long
	<DataMember(Name:="Name", Order:=3)>
	Public Property Name As String
	<DataMember(Name:="BaselineStart", Order:=4)>
	Public Property BaselineStart As Date?
	<DataMember(Name:="BaselineFinish", Order:=5)>
	Public Property BaselineFinish As Date?
	<DataMember(Name:="Start", Order:=6)>
	Public Property Start As Date
	<DataMember(Name:="Finish", Order:=7)>
	Public Property Finish As Date
	<DataMember(Name:="ActualStart", Order:=8)>
	Public Property ActualStart As Date?
	<DataMember(Name:="ActualFinish", Order:=9)>
	Public Property ActualFinish As Date?
	<DataMember(Name:="TotalSlack", Order:=10)>
	Public Property TotalSlack As Long
	''' <summary>
	''' Excluded from the contract; this and DurationDisplay are filled only by
	''' SetDisplayTextForDurations.
	''' </summary>
	<IgnoreDataMember>
	Public Property TotalSlackDisplay As String
	<DataMember(Name:="Duration", Order:=11)>
	Public Property Duration As Long
	<IgnoreDataMember>
	Public Property DurationDisplay As String
	<DataMember(Name:="Summary", Order:=12)>
	Public Property Summary As Boolean
	<DataMember(Name:="PercentComplete", Order:=13)>
	Public Property PercentComplete As UInteger
	<DataMember(Name:="OutlineChildren", Order:=14)>
	Public Property OutlineChildren As List(Of ReportTaskData)
	<DataMember(Name:="CustomValues", Order:=15)>
	Public Property CustomValues As List(Of String)
	<DataMember(Name:="CoreIssue", Order:=16)>
	Public Property CoreIssue As String
	<DataMember(Name:="Impact", Order:=17)>
	Public Property Impact As ImpactLevel
	<DataMember(Name:="ExcludeFieldValue", Order:=18)>
	Public Property ExcludeFieldValue As String
	<DataMember(Name:="EVT", Order:=19)>
	Public Property EVT As String
	<DataMember(Name:="OutlineLevel", Order:=20)>
	Public Property OutlineLevel As Short

	''' <summary>
	''' Per-task entry for the predecessor walk: whole-number total slack, and whether no
	''' predecessor's ActualFinish text reads "NA".
	''' </summary>
	Private Structure CoreStorageData
		Public Slack As Long
		Public NoPreds As Boolean
		Public Sub New(slack As Long, noPreds As Boolean)
			Me.Slack = slack
			Me.NoPreds = noPreds
		End Sub
	End Structure

	''' <summary>
	''' EVT, CustomValues, OutlineChildren, CoreIssue, Impact and the display strings keep their
	''' defaults until the matching Set method runs.
	''' </summary>
	Public Shared Function GetBaseFromProject(task As Task, Optional ExclusionFieldId As Long = -1) As ReportTaskData
		Dim data As New ReportTaskData With {
			.UID = task.UniqueID,
			.ID = task.ID,
			.Name = task.Name,
			.Summary = CBool(task.Summary),
			.Start = CDate(task.Start),
			.Finish = CDate(task.Finish),
			.TotalSlack = CLng(task.TotalSlack),
			.Duration = CLng(task.Duration),
			.PercentComplete = CUInt(task.PercentComplete),
			.OutlineLevel = task.OutlineLevel,
			.ExcludeFieldValue = ""
		}

		' IsDate guards each nullable date, so a non-date value leaves the property as Nothing
		' instead of failing a conversion.
		If IsDate(task.BaselineStart) Then data.BaselineStart = task.BaselineStart
		If IsDate(task.BaselineFinish) Then data.BaselineFinish = task.BaselineFinish
		If IsDate(task.ActualStart) Then data.ActualStart = task.ActualStart
		If IsDate(task.ActualFinish) Then data.ActualFinish = task.ActualFinish

		' With the default of -1 ("Not Applicable"), ExcludeFieldValue stays empty, so the reports'
		' exclusion filters exclude no task.
		If ExclusionFieldId > 0 Then 'exclude field is used to mark task that are to be excluded from processing in a project
			' CInt narrows the id before the PjField cast, so an id outside Integer range throws
			' here.
			data.ExcludeFieldValue = task.GetField(CType(CInt(ExclusionFieldId), PjField))
		End If

		Return data
	End Function

	''' <summary>
	''' Any exception while reading or converting the field, including a Nothing result, leaves EVT
	''' empty.
	''' </summary>
	Public Sub SetEVT(task As Task, evtFieldID As Long)
		Try
			Me.EVT = task.GetField(CType(CInt(evtFieldID), PjField)).ToString
		Catch ex As Exception
			Me.EVT = ""
		End Try
	End Sub

	Public Sub SetDisplayTextForDurations(projectWithDisplaySettings As Project)
		'duration is translated to string values "1d, 3d, 1w 3d" etc - makes it easy to see and to test (converting from long to string inside XML to Excel for testing is clunky)
		'the full Excel report will use this info to correctly display durations according to settings in the project for abbreviations that differ from std MSP
		Me.DurationDisplay = Common.FormatDuration(Me.Duration, projectWithDisplaySettings)
		Me.TotalSlackDisplay = Common.FormatDuration(Me.TotalSlack, projectWithDisplaySettings)
	End Sub

	Public Sub SetCustomColumnData(task As Task, customFields As List(Of ProjFieldData))
		Me.CustomValues = New List(Of String)
		' Sorting into a new list leaves the caller's order alone and makes CustomValues(i) match
		' the i-th field by CustomSortID.
		customFields = (From t In customFields Order By t.CustomSortID).ToList
		For i As Integer = 0 To customFields.Count - 1
			Dim value As String
			' With no task, one empty string per field is still added, so the value count equals
			' the field count.
			If task Is Nothing Then
				value = ""
			Else
				value = task.GetField(CType(CInt(customFields(i).FieldID), PjField)).ToString
			End If
			Me.CustomValues.Add(value)
		Next
	End Sub

	Public Sub SetOutlineChildren(task As Task)
		' Any task that is not an active summary with children gets Nothing rather than an empty
		' list.
		If task Is Nothing OrElse
			CBool(Not task.Active) OrElse
			CBool(Not task.Summary) OrElse
			task.OutlineChildren Is Nothing OrElse
			task.OutlineChildren.Count = 0 Then
			Me.OutlineChildren = Nothing
			Exit Sub
		End If

		Me.OutlineChildren = New List(Of ReportTaskData)
		Dim child As Task
		For Each child In task.OutlineChildren
			If child Is Nothing OrElse CBool(Not child.Active) Then Continue For
			' Children are built without an exclusion field id and without their own children, so
			' the list is one level deep; if every child is inactive it stays empty.
			Me.OutlineChildren.Add(GetBaseFromProject(child))
		Next
	End Sub

	Public Sub SetImpact(project As Project, min As UInteger, max As UInteger)
		Dim HoursPerDay As Double = project.HoursPerDay

		' TotalSlack is divided by 60 times HoursPerDay and rounded to one decimal: with 8 hours
		' per day, 2400 gives 5.0, so min 3 and max 10 yield Medium, while -480 gives -1.0 and
		' yields High.
		Dim totSlackDays As Double = Math.Round((Me.TotalSlack / (60 * HoursPerDay)), 1)

		If totSlackDays < min Then
			Impact = ImpactLevel.High
		ElseIf totSlackDays >= min And totSlackDays < max Then
			Impact = ImpactLevel.Medium
		ElseIf totSlackDays >= max Then
			Impact = ImpactLevel.Low
		End If
	End Sub

	''' <summary>
	''' Created on first read, so callers never see Nothing here.
	''' </summary>
	Private Property CoreUidSlackStorage As Dictionary(Of Long, CoreStorageData)
		Get
			If _coreUidSlackStorage Is Nothing Then _coreUidSlackStorage = New Dictionary(Of Long, CoreStorageData)
			Return _coreUidSlackStorage
		End Get
		Set
			_coreUidSlackStorage = Value
		End Set
	End Property
	Private _coreUidSlackStorage As Dictionary(Of Long, CoreStorageData)

	Public Sub SetCoreIssue(task As Task)
		' Summary tasks and tasks with a dated actual finish exit without touching CoreIssue,
		' keeping any earlier value.
		If task Is Nothing OrElse CBool(task.Summary) OrElse IsDate(task.ActualFinish) Then Exit Sub

		CoreUidSlackStorage.Clear()
		PopulateCoreStorage(task)

		If CoreUidSlackStorage.Count = 0 Then
			Me.CoreIssue = ""
			Exit Sub
		End If

		' The walk records the task itself, so it is removed to keep it out of its own result.
		If CoreUidSlackStorage.Remove(task.UniqueID) Then
			If CoreUidSlackStorage.Count = 0 Then
				Me.CoreIssue = ""
				Exit Sub
			End If
		End If

		' Example: A (slack 0, NoPreds True), B (slack 0, NoPreds False) and C (slack 480) give
		' minimum 0 and CoreIssue "A"; if no minimum-slack entry has NoPreds True, CoreIssue is
		' empty.
		Dim minValue = (From t In CoreUidSlackStorage Select t.Value.Slack).Min

		Dim uidList As List(Of Long) = (From kvp In CoreUidSlackStorage
										Where kvp.Value.Slack = minValue AndAlso kvp.Value.NoPreds
										Select kvp.Key).ToList

		Me.CoreIssue = String.Join(", ", uidList)
	End Sub

	Private Sub PopulateCoreStorage(task As Task)
		If task Is Nothing Then Exit Sub
		' The entry is added before recursing, so this check stops revisits of shared predecessors
		' and loops in the links.
		If CoreUidSlackStorage.ContainsKey(task.UniqueID) Then Exit Sub

		Dim noPreds As Boolean = True
		For Each pred As Task In task.PredecessorTasks
			If pred.ActualFinish.ToString = "NA" Then
				noPreds = False
				Exit For
			End If
		Next

		CoreUidSlackStorage.Add(task.UniqueID, New CoreStorageData(CLng(task.TotalSlack), noPreds))

		For Each pred As Task In task.PredecessorTasks
			' Predecessors with a dated actual finish are neither recorded nor walked past, which
			' ends the chain at completed work.
			If Not IsDate(pred.ActualFinish) Then
				PopulateCoreStorage(pred)
			End If
		Next
	End Sub

End Class
End Namespace

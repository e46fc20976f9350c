' Models per-report-period trend rows and hit task detail rows, each passing its report period
' string to the ReportPeriodData base. BeiData groups one list of each.
Namespace MVVM.Model
Public Class BeiTrendData
	Inherits ReportPeriodData

	Public Sub New(reportPeriod As String)
		MyBase.New(reportPeriod)
	End Sub

	''' <summary>
	''' Read-only and fixed at 1, so every trend row carries the same target.
	''' </summary>
	Public ReadOnly Property Target As Integer = 1
	Public Property HitPlanCount As Integer
	Public Property HitHitCount As Integer
	Public Property BeiPlanCount As Integer
	''' <summary>
	''' Unlike the Integer counts, these two are typed as Object and can hold any value, including
	''' Nothing.
	''' </summary>
	Public Property BeiCompleteCount As Object
	Public Property BeiForecastCount As Object
	Public Property Index As Single
	Public Property HTI As Single
End Class
Public Class BeiHitTaskDetail
	Inherits ReportPeriodData

	Public Sub New(reportPeriod As String)
		MyBase.New(reportPeriod)
	End Sub

	Public Property UID As Long
	Public Property Name As String
	Public Property ActualFinish As Date
End Class
Public Class BeiData
	Public Property HitTaskDetail As List(Of BeiHitTaskDetail)
	Public Property Trend As List(Of BeiTrendData)
End Class
End Namespace

' Pairs a task UID with dates; the constructor fills both, though either may later be Nothing.
Namespace MVVM.Model
Public Class ProjectedTaskData

	Public Sub New(uid As Long, start As Date, finish As Date)
		Me.UID = uid
		Me.Start = start
		Me.Finish = finish
	End Sub

	Public Property UID As Long
	Public Property Start As Date?
	Public Property Finish As Date?
End Class
End Namespace

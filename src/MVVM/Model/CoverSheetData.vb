' Plain container for cover-sheet values; the nullable calendar dates can be left unset.
Namespace MVVM.Model
Public Class CoverSheetData

	Public Property ReportCreated As Date
	Public Property ProjectFileName As String
	Public Property ProjectFileStatusDate As Date
	Public Property CalendarMonth As String
	Public Property CalendarStart As Date?
	Public Property CalendarFinish As Date?

End Class
End Namespace

' Keeps at most one window per view entry, opening it on first request and bringing it forward on
' later ones. The lazily built dictionary pairs each ViewManagerViews value with the window type
' to create and the live window; ShowOrFocusView fills that slot and the window's Closed handler
' calls ResetView to empty it. When no tracked window remains loaded, ResetView revokes the
' message filter, and CloseAllForms closes every tracked window through the same path.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports System.Windows.Threading
Imports ScheduleAssistant.MVVM.View

Namespace Core
Public Class ViewManager
	''' <summary>
	''' Pairs the window type to construct with the currently open instance, which is Nothing while
	''' the view is closed.
	''' </summary>
	Private Class TypeAndWindow
		Public Property Type() As Type
		Public Property Window() As Window

		Public Sub New(type As Type, window As Window)
			Me.Type = type
			Me.Window = window
		End Sub
	End Class

	''' <summary>
	''' Builds a new list on every call from the windows that ViewsToWindows holds, one entry per
	''' view, and views that are not open appear as Nothing.
	''' </summary>
	Public ReadOnly Property AllForms As List(Of Object)
		Get
			Return ViewsToWindows.Values.Select(Function(entry) CObj(entry.Window)).ToList()
		End Get
	End Property

	Private _aboutView As AboutView
	Private _addCommonLinksView As AddCommonLinksView
	Private _addAffixView As AddAffixView
	Private _titleCaseTextView As TitleCaseTextView
	Private _findUidView As FindUIDView
	Private _getUpdateView As GetUpdateView
	Private _inspectScheduleView As InspectScheduleView
	Private _navigateTasksView As NavigateTasksView
	Private _networkTraceView As NetworkTraceView
	Private _replaceTextView As ReplaceTextView
	Private _taskImpactWatcherView As ImpactTrackerView
	Private _settingsView As SettingsView
	Private _setReleaseMilestonesView As SetReleaseMajorEventsView
	Private _messageFilter As ExcelOleMessageFilter
	Private _reportsView As ReportsView
	Private _ExclusionMgmtView As ExclusionMgmtView

	Private _viewsToWindows As Dictionary(Of ViewManagerViews, TypeAndWindow)
	Private ReadOnly Property ViewsToWindows As Dictionary(Of ViewManagerViews, TypeAndWindow)
		Get
			If _viewsToWindows Is Nothing Then
				' Built on first access from the current field values; afterwards windows live in
				' these entries, not in the fields. Each key gets its own TypeAndWindow, so the
				' four Inspect Schedule keys and the three exclusion keys can each hold a separate
				' window of the same type.
				_viewsToWindows = New Dictionary(Of ViewManagerViews, TypeAndWindow) From {
					{ViewManagerViews.AboutView, New TypeAndWindow(GetType(AboutView), _aboutView)},
			 {ViewManagerViews.AddCommonLinksView, New TypeAndWindow(GetType(AddCommonLinksView), _addCommonLinksView)},
			 {ViewManagerViews.AddAffixView, New TypeAndWindow(GetType(AddAffixView), _addAffixView)},
			 {ViewManagerViews.TitleCaseTextView, New TypeAndWindow(GetType(TitleCaseTextView), _titleCaseTextView)},
			 {ViewManagerViews.FindUidView, New TypeAndWindow(GetType(FindUIDView), _findUidView)},
			 {ViewManagerViews.GetUpdateView, New TypeAndWindow(GetType(GetUpdateView), _getUpdateView)},
			 {ViewManagerViews.InspectScheduleView_All, New TypeAndWindow(GetType(InspectScheduleView), _inspectScheduleView)},
			 {ViewManagerViews.InspectScheduleView_DCMA, New TypeAndWindow(GetType(InspectScheduleView), _inspectScheduleView)},
			 {ViewManagerViews.InspectScheduleView_DECM, New TypeAndWindow(GetType(InspectScheduleView), _inspectScheduleView)},
			 {ViewManagerViews.InspectScheduleView_OBTEREL, New TypeAndWindow(GetType(InspectScheduleView), _inspectScheduleView)},
			 {ViewManagerViews.NavigateTasksView, New TypeAndWindow(GetType(NavigateTasksView), _navigateTasksView)},
			 {ViewManagerViews.NetworkTraceView, New TypeAndWindow(GetType(NetworkTraceView), _networkTraceView)},
			 {ViewManagerViews.ReplaceTextView, New TypeAndWindow(GetType(ReplaceTextView), _replaceTextView)},
			 {ViewManagerViews.ReportsView, New TypeAndWindow(GetType(ReportsView), _reportsView)},
			 {ViewManagerViews.ImpactTrackerView, New TypeAndWindow(GetType(ImpactTrackerView), _taskImpactWatcherView)},
			 {ViewManagerViews.SettingsView, New TypeAndWindow(GetType(SettingsView), _settingsView)},
			 {ViewManagerViews.SetReleaseMilestonesView, New TypeAndWindow(GetType(SetReleaseMajorEventsView), _setReleaseMilestonesView)},
						{ViewManagerViews.ExclusionMgmtView_All, New TypeAndWindow(GetType(ExclusionMgmtView), _ExclusionMgmtView)},
						{ViewManagerViews.ExclusionMgmtView_InspectSchedule, New TypeAndWindow(GetType(ExclusionMgmtView), _ExclusionMgmtView)},
						{ViewManagerViews.ExclusionMgmtView_ScheduleReports, New TypeAndWindow(GetType(ExclusionMgmtView), _ExclusionMgmtView)}
			 }
			End If
			Return _viewsToWindows
		End Get
	End Property


	''' <summary>
	''' Checked right after a new view is constructed; when True the new window is dropped unshown
	''' and the flag resets to False for the next call.
	''' </summary>
	Public Property CancelWindowShow() As Boolean = False

	Public Sub ShowOrFocusView(view As ViewManagerViews, Optional ByVal showAsDialog As Boolean = False)
		Try
			If Not AddinModule.CurrentInstance.IsActivated Then Return
			Dim viewType = ViewsToWindows(view).Type
			If viewType Is Nothing Then
				Return
			End If

			If ViewsToWindows(view).Window IsNot Nothing Then
				Dim wind As Window = ViewsToWindows(view).Window
				' An existing window is restored from minimized, shown and activated on its own
				' dispatcher at ApplicationIdle priority.
				wind.Dispatcher.BeginInvoke(
					Sub()
						If wind.WindowState = WindowState.Minimized Then
							wind.WindowState = WindowState.Normal
						End If
						wind.Show()
						wind.Activate()
					End Sub, DispatcherPriority.ApplicationIdle)
			Else
				' The four Inspect Schedule views pass the view value to their constructor, and all
				' others use the parameterless constructor.
				If view >= ViewManagerViews.InspectScheduleView_All AndAlso view <= ViewManagerViews.InspectScheduleView_OBTEREL Then ViewsToWindows(view).Window = DirectCast(Activator.CreateInstance(viewType, view), Window) Else ViewsToWindows(view).Window = DirectCast(Activator.CreateInstance(viewType), Window)
				If CancelWindowShow Then
					ViewsToWindows(view).Window = Nothing
					CancelWindowShow = False
					Return
				End If
				' Clearing the entry on close makes the next request construct a fresh window.
				AddHandler ViewsToWindows(view).Window.Closed, Sub(sender2, e2) ResetView(view)
				If showAsDialog Then
					' ShowDialog blocks until the window closes, and by then the Closed handler
					' has already cleared the entry.
					ViewsToWindows(view).Window.ShowDialog()
				Else
					ViewsToWindows(view).Window.Show()

					' Activation is queued at idle priority so it runs after higher-priority work
					' queued by Show.
					ViewsToWindows(view).Window.Dispatcher.BeginInvoke(
						Sub()
							ViewsToWindows(view).Window.Activate()
						End Sub, DispatcherPriority.ApplicationIdle)
				End If
			End If
		Catch ex As Exception
			' Any failure while creating or showing a view is logged rather than passed to the
			' caller.
			Dim logger As New ErrorLogger(Nothing)
			logger.LogException(ex, False)
		End Try

	End Sub

	Public Sub ResetView(view As ViewManagerViews)
		ViewsToWindows(view).Window = Nothing
		' Closing the settings view reloads the profile list and current profile in the add-in.
		If view = ViewManagerViews.SettingsView Then
			AddinModule.CurrentInstance.GetProfileList()
			AddinModule.CurrentInstance.SetCurrentProfile()
		End If

		' The message filter is revoked only when no tracked window is still loaded.
		Dim canRevoke As Boolean = True
		For Each win As Window In AllForms
			If win IsNot Nothing AndAlso win.IsLoaded Then
				canRevoke = False
			End If
		Next
		If canRevoke AndAlso _messageFilter IsNot Nothing Then
			_messageFilter.Revoke()
		End If

	End Sub

	Public Sub CloseAllForms()
		Try
			' AllForms is built once before the loop, so each Close raising ResetView and clearing
			' its entry does not disturb the iteration; an exception from any Close ends the loop
			' silently.
			For Each wnd As Window In AllForms
				If wnd IsNot Nothing Then wnd.Close()
			Next
		Catch
		End Try
	End Sub

End Class
End Namespace

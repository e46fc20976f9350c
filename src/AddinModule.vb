' Hosts the add-in inside Microsoft Project through Add-in Express. It builds the ribbon tab,
' sends each ribbon button and keyboard shortcut to a view opened by ViewManager, and runs a few
' schedule actions directly against the Project object model. Each handler first runs the license
' check while IsActivated is still False. Settings profiles are XML files in
' SettingsViewModel.SettingsFilePath: GetProfileList loads their names into the Profile drop-down,
' SetCurrentProfile selects the one stored in the project's custom document property, and
' CurrentProfileName reads that selection back for SetPriorStartFinish. Window-activation and save
' events check whether the active project has tasks, then enable or disable the buttons and reload
' the profiles.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.ViewModel

''' <summary>
''' The Guid and ProgId give the add-in class its fixed COM identity, and the registration functions
''' below write them to the registry, so changing either makes Project see a different add-in.
''' </summary>
<Guid("C7EEBE74-4663-4EE3-B6A9-0A5E03BFF1F0"),
    ProgId("ScheduleAssistant.AddinModule")>
Public Class AddinModule
    Inherits ADXAddinModule

    Private objActv As Object
    ''' <summary>
    ''' Starts False, so the first ribbon action of a session runs CheckActivation, which stores the
    ''' license result here through CurrentInstance.
    ''' </summary>
    Public Property IsActivated As Boolean
    Public HELPURL As String = "https://docs.example/wiki/doku.php?id=msproject_addin"

#Region " Add-in Express automatic code "

    ' Required by Add-in Express - do not modify
    ' the methods within this region

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()

        ' Visual styles must be enabled before any control is created, so they are turned on ahead
        ' of InitializeComponent for every form the add-in later opens.
        System.Windows.Forms.Application.EnableVisualStyles()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns the designer container and creates it on the first call if none exists yet. Dispose
    ''' later disposes whatever it holds.
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If
        GetContainer = components
    End Function

    ''' <summary>
    ''' Runs when the assembly is registered for COM and hands the work to Add-in Express.
    ''' </summary>
    <ComRegisterFunctionAttribute()>
    Public Shared Sub AddinRegister(ByVal t As Type)
        ADXAddinModule.ADXRegister(t)
    End Sub

    ''' <summary>
    ''' The counterpart of AddinRegister, run when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunctionAttribute()>
    Public Shared Sub AddinUnregister(ByVal t As Type)
        ADXAddinModule.ADXUnregister(t)
    End Sub

    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

#End Region

    ''' <summary>
    ''' Controls the profile reload at the end of CheckRibbonIsEnabled. AddinInitialize sets it to
    ''' True.
    ''' </summary>
    Public Property SetProfileOnWindowActivate As Boolean

    ''' <summary>
    ''' Shadows the base accessor so callers get this module's own type without a cast.
    ''' CheckActivation reads the host window and writes IsActivated through it.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
        Get
            Return CType(ADXAddinModule.CurrentInstance, ScheduleAssistant.AddinModule)
        End Get
    End Property

    ' return Microsoft Project Application object
    Public ReadOnly Property MSProjectApp As Microsoft.Office.Interop.MSProject._MSProject
        Get
            ' Gives early-bound access to the Project interop interface; other methods in this
            ' module call HostApplication late-bound instead.
            Return CType(HostApplication, Microsoft.Office.Interop.MSProject._MSProject)
        End Get
    End Property

    Private _viewWindowManager As ViewManager

    Public Property ViewWindowManager() As ViewManager
        Get
            ' Created on first use, so all handlers share one ViewManager for the session unless
            ' the setter replaces it.
            If _viewWindowManager Is Nothing Then
                _viewWindowManager = New ViewManager()
            End If
            Return _viewWindowManager
        End Get
        Set(ByVal value As ViewManager)
            _viewWindowManager = value
        End Set
    End Property

    ''' <summary>
    ''' Collapses every summary task whose ActualFinish holds a date, then reselects the task that
    ''' was active before, when it can. It first records the selected task's Unique ID and the
    ''' Unique IDs of all its outline ancestors. If a collapsed summary is one of those ancestors,
    ''' the selected row is now folded inside it and the reselect is skipped. Example: for a
    ''' selected task with Unique ID 57 under summaries 12 and 3, the list is {12, 3}, and
    ''' collapsing a completed summary 3 cancels the Find.
    ''' </summary>
    Private Sub CollapseCompletedSummaries()
        Dim myApp As Microsoft.Office.Interop.MSProject.Application = HostApplication

        Dim myProject As Microsoft.Office.Interop.MSProject.Project = Nothing
        Dim myTasks As Microsoft.Office.Interop.MSProject.Tasks = Nothing

        Try
            myProject = myApp.ActiveProject
            Dim idsNotToHide As New List(Of Long)
            Dim selectToCollapse As Boolean = True

            ' Both empty cases warn and return before screen updating is switched off. The Finally
            ' block still runs on these returns.
            If myProject Is Nothing Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs("There is no active project to collapse.", "OBTEREL Schedule Assistant", MessageBoxButtons.OK, MessageBoxIcon.Warning), Nothing)
                Return
            End If

            myTasks = myProject.Tasks
            If myTasks Is Nothing OrElse myTasks.Count = 0 Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs("There are no tasks in the active project to collapse.", "OBTEREL Schedule Assistant", MessageBoxButtons.OK, MessageBoxIcon.Warning), Nothing)
                Return
            End If

            ' Screen redraw is paused for the loop over the tasks. The Finally block turns it back
            ' on, even after a logged exception.
            myApp.ScreenUpdating = False

            Dim finalTask As Microsoft.Office.Interop.MSProject.Task
            Dim finalTaskId As Long
            'Add currently selected task and its parents to list
            If myApp.ActiveCell?.Task IsNot Nothing Then
                ' finalTaskId is set only here. With no selected task it keeps its default of 0
                ' and the ancestor list stays empty, so no summary can cancel the search later.
                finalTaskId = myApp.ActiveCell.Task.UniqueID

                finalTask = myApp.ActiveCell.Task.OutlineParent
                ' The walk gathers every ancestor below the project summary task (Unique ID 0).
                While finalTask IsNot Nothing AndAlso finalTask.UniqueID > 0
                    idsNotToHide.Add(finalTask.UniqueID)
                    finalTask = finalTask.OutlineParent
                End While
            End If

            For Each task As Microsoft.Office.Interop.MSProject.Task In myTasks
                ' Only a summary whose ActualFinish converts to a date is collapsed, so summaries
                ' without an actual finish stay expanded. Nothing entries in the collection, such
                ' as blank rows, are skipped.
                If task IsNot Nothing AndAlso task.Summary AndAlso IsDate(task.ActualFinish) Then
                    ' A completed ancestor is still collapsed; only the reselect afterwards is
                    ' cancelled.
                    If idsNotToHide.Contains(task.UniqueID) Then
                        selectToCollapse = False
                    End If
                    task.OutlineHideSubTasks()
                End If
            Next
            If selectToCollapse Then
                ' Moving to the first row before Find lets the forward search cover the whole view
                ' on its way to the remembered Unique ID.
                myApp.SelectBeginning()
                myApp.Find("Unique ID", "equals", finalTaskId, True, False)
            End If

        Catch ex As Exception
            ' Failures are logged rather than shown, and the Return still passes through Finally.
            Dim oErrorLogger As New ErrorLogger(Nothing)
            oErrorLogger.LogException(ex, False)
            Return
        Finally
            ' Only the Tasks and Project wrappers fetched here are released; the Application
            ' reference belongs to the host and is kept.
            myApp.ScreenUpdating = True
            If myTasks IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(myTasks)
            End If
            If myProject IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(myProject)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Puts the active view into a known state: all tasks shown without a filter, sorted by ID, the
    ''' full outline expanded, and the first row selected. On Error Resume Next lets each later step
    ''' run even when an earlier one raises an error.
    ''' </summary>
    Public Sub InitializeProject()

        On Error Resume Next
        HostApplication.FilterApply("All Tasks")
        HostApplication.Sort(Key1:="ID", Renumber:=False) 'this will fix the Characteristic failed to load?? error in 2013 and up
        HostApplication.OutlineShowAllTasks()
        ' RowRelative False makes Row 1 an absolute position, the top row of the view, instead of
        ' an offset from the current selection.
        HostApplication.SelectRow(Row:=1, RowRelative:=False)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' After a Yes/No confirmation, copies each task's current Start and Finish into the two custom
    ''' fields named in the active profile's settings file. The file path is SettingsFilePath, a
    ''' separator, CurrentProfileName and .xml, so the profile Default Profile reads Default
    ''' Profile.xml. A missing file, an unreadable file or an unassigned field ends the method with
    ''' a message, and the project is left unchanged.
    ''' </summary>
    Private Sub SetPriorStartFinish()
        Dim myApp As Microsoft.Office.Interop.MSProject.Application = HostApplication
        Dim settingsName As String
        Dim settingsFileInfo As IO.FileInfo
        Dim settingsFromXml As New MVVM.ViewModel.SettingsViewModel.SettingsProfile

        If myApp Is Nothing Then
            Exit Sub 'do not run macro unless there is an active project in MS Project
        Else 'get important constants from the user settings file
            settingsName = SettingsViewModel.SettingsFilePath & IO.Path.DirectorySeparatorChar & CurrentProfileName & ".xml"
            If Not IO.File.Exists(settingsName) Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The settings file for profile {0} could not be found. Please check your settings and try again.", CurrentProfileName), "OBTEREL Schedule Assistant", MessageBoxButtons.OK, MessageBoxIcon.Exclamation), Nothing)
                Exit Sub
            End If
            settingsFileInfo = New IO.FileInfo(settingsName)
            Try
                settingsFromXml = settingsFromXml.Read(settingsFileInfo)
            Catch ex As Exception
                Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The settings file for profile {0} could not be loaded. Please check your settings and try again.", CurrentProfileName), "OBTEREL Schedule Assistant", MessageBoxButtons.OK, MessageBoxIcon.Exclamation), Nothing)
                Exit Sub
            End Try
            ' A field ID of 0 counts as unassigned. Both fields are written as a pair, so either
            ' one missing stops the backup.
            If settingsFromXml.PriorStartFieldId = 0 Or settingsFromXml.PriorFinishFieldId = 0 Then
                Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Format("The settings profile {0} did not have a Prior Start or Prior Finish assigned. Please check your settings and try again.", CurrentProfileName), "OBTEREL Schedule Assistant", MessageBoxButtons.OK, MessageBoxIcon.Exclamation), Nothing)
                Exit Sub
            End If
        End If
        Dim mbIPMSetPrior As New ShowMessageBoxArgs("Are you sure you want to backup your current forecast Start/Finish dates for all tasks?", "Set Prior Start/Finish", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        Core.Message.ShowMessage(mbIPMSetPrior, Nothing)
        ' ShowMessage puts the user's answer into the args object, which is why this instance is
        ' kept and its Result is read afterwards.
        If mbIPMSetPrior.Result = DialogResult.Yes Then
            Try
                ' For each field the formula is set first, then the field properties are applied
                ' twice. The first call sets the formula attribute and rolls up summary rows by
                ' minimum (maximum for the Finish field on the matching lines below). The second
                ' call sets the attribute to none and the summary calculation to formula. Keep
                ' this order, because the final call is the one that leaves the field without the
                ' formula attribute.
                myApp.CustomFieldSetFormula(settingsFromXml.PriorStartFieldId, "[Start]")
                myApp.CustomFieldPropertiesEx(settingsFromXml.PriorStartFieldId, Microsoft.Office.Interop.MSProject.PjCustomFieldAttribute.pjFieldAttributeFormula, Microsoft.Office.Interop.MSProject.PjSummaryCalc.pjCalcMin, False, , False) 'Minimum
                myApp.CustomFieldPropertiesEx(settingsFromXml.PriorStartFieldId, Microsoft.Office.Interop.MSProject.PjCustomFieldAttribute.pjFieldAttributeNone, Microsoft.Office.Interop.MSProject.PjSummaryCalc.pjCalcFormula, False, , False)
                myApp.CustomFieldSetFormula(settingsFromXml.PriorFinishFieldId, "[Finish]")
                myApp.CustomFieldPropertiesEx(settingsFromXml.PriorFinishFieldId, Microsoft.Office.Interop.MSProject.PjCustomFieldAttribute.pjFieldAttributeFormula, Microsoft.Office.Interop.MSProject.PjSummaryCalc.pjCalcMax, False, , False) 'Maximum
                myApp.CustomFieldPropertiesEx(settingsFromXml.PriorFinishFieldId, Microsoft.Office.Interop.MSProject.PjCustomFieldAttribute.pjFieldAttributeNone, Microsoft.Office.Interop.MSProject.PjSummaryCalc.pjCalcFormula, False, , False)
                ' FieldConstantToFieldName turns the stored numeric field constants into the field
                ' names shown in the confirmation.
                Core.Message.ShowMessage(New ShowMessageBoxArgs(String.Concat(String.Format("Start dates backed up to Prior Start field '{0}'.", myApp.FieldConstantToFieldName(settingsFromXml.PriorStartFieldId)), vbNewLine, vbNewLine,
                                                                        String.Format("Finish dates backed up to Prior Finish field '{0}'.", myApp.FieldConstantToFieldName(settingsFromXml.PriorFinishFieldId))), "OBTEREL Schedule Assistant", MessageBoxButtons.OK, MessageBoxIcon.Information), Nothing)
            Catch ex As Exception
                ' An error in any field call is logged, and the success message after it in the
                ' Try is skipped.
                Dim oError As New ErrorLogger(Nothing)
                oError.LogException(ex, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the profile name saved with the active project, or Options when there is none. Older
    ''' files kept the name in the Keywords document property after an IPM: marker. When that marker
    ''' is found, the name is moved to the IPM_Profile custom property and removed from Keywords, so
    ''' later calls take the custom-property branch.
    ''' </summary>
    Public Function GetProfileTag() As String
        Dim myProject As Microsoft.Office.Interop.MSProject.Project = Nothing
        Dim docProperties As Microsoft.Office.Core.DocumentProperties = Nothing
        Dim docProperty As Microsoft.Office.Core.DocumentProperty = Nothing

        Try
            myProject = HostApplication.ActiveProject
            docProperties = myProject.BuiltinDocumentProperties
            docProperty = docProperties.Item("Keywords")

            Dim tempString As String = docProperty.Value
            ' Every IPM: occurrence is removed to form the name. Example: Keywords holding only
            ' IPM:Alpha gives Alpha, which is stored in IPM_Profile and then cut from Keywords,
            ' leaving it empty.
            If tempString <> "" And InStr(tempString, "IPM:") > 0 Then
                'legacy migration
                tempString = Replace(tempString, "IPM:", "")
                Call SetCustomDocumentProperty("IPM_Profile", tempString, docType:=Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString)

                ' The first Keywords wrapper is released before Keywords is fetched again, so the
                ' Finally block releases only the second one.
                If docProperty IsNot Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(docProperty)
                End If
                docProperty = docProperties.Item("Keywords")
                ' Removes the marker and the name together; any other text in Keywords is kept.
                docProperty.Value = Replace(docProperty.Value, "IPM:" & tempString, "")

                GetProfileTag = tempString
            Else
                ' GetCustomDocumentProperty returns an empty string when the property is absent,
                ' which leads to the Options fallback.
                tempString = GetCustomDocumentProperty("IPM_Profile")
                If tempString = "" Then
                    GetProfileTag = "Options"
                Else
                    GetProfileTag = tempString
                End If
            End If
        Catch ex As NullReferenceException
            MessageBox.Show("GetProfileTag function failed to retrieve settings profile because there is no active project. Please contact OBTEREL for assistance.", "IPM Utilities", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GetProfileTag = "Options"
        Finally
            ' Wrappers are released from the innermost outward: the property, then the collection,
            ' then the project.
            If docProperty IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(docProperty)
            End If

            If docProperties IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(docProperties)
            End If

            If myProject IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(myProject)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a custom document property on the active project and creates it when it is absent.
    ''' The code treats an ArgumentException from the name indexer as the sign that the property
    ''' does not exist, and then adds it with the given type and value, not linked to content.
    ''' Callers therefore need no separate existence check, and writing the same name twice updates
    ''' one property instead of adding a second.
    ''' </summary>
    Public Sub SetCustomDocumentProperty(ByVal strPropertyName As String, ByVal varValue As Object, ByVal docType As Microsoft.Office.Core.MsoDocProperties)
        Dim myProject As Microsoft.Office.Interop.MSProject.Project = Nothing

        Try
            myProject = HostApplication.ActiveProject

            myProject.CustomDocumentProperties(strPropertyName).Value = varValue

        Catch ex As NullReferenceException
            MessageBox.Show("Cannot set custom document property because there is no active project. Please contact OBTEREL for assistance.", "IPM Utilities", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As ArgumentException
            ' This runs inside the Catch, so if Add itself fails, the error goes to the caller
            ' after Finally releases the project.
            myProject.CustomDocumentProperties.Add(Name:=strPropertyName, LinkToContent:=False, Type:=docType, Value:=varValue)
        Finally
            If myProject IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(myProject)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the external activation component and copies its IsActivated answer into the module
    ''' property. The ribbon handlers call this only while IsActivated is False. The object is
    ''' late-bound, so each property set below is resolved at run time, and a misspelt member name
    ''' fails only when this code runs.
    ''' </summary>
    Private Sub CheckActivation()

        Dim blnIsActivated = False
        Dim act As Object

        'LICENSE CODE
        act = New OBTERELActCom64.ActivationObject()
        ' Centres the activation form on the host window, in units twenty times the host's: Top*20
        ' + Height*10 equals (Top + Height/2)*20. Example: Top 100 and Height 600 give 2000 + 6000
        ' = 8000, which is 400 host units, the middle of a window running from 100 to 700. The
        ' left position works the same way with Left and Width.
        act.FormTopPosition = (CurrentInstance.HostApplication.Top * 20) + (CurrentInstance.HostApplication.Height * 10)
        act.FormLeftPosition = (CurrentInstance.HostApplication.Left * 20) + (CurrentInstance.HostApplication.Width * 10)
        act.MaxUsesNumber = 30
        act.SupportEmailAddress = "support@vendor.example"
        act.SupportPhoneNumber = "555-0100"
        ' The version parts come from the add-in assembly, so the component sees the version that
        ' is actually running.
        act.VersionNumberMajor = My.Application.Info.Version.Major.ToString
        act.VersionNumberMinor = My.Application.Info.Version.Minor.ToString
        act.VersionNumberRev = My.Application.Info.Version.Revision.ToString
        act.DisplayName = "OBTEREL Schedule Assistant"
        act.ApplicationName = "ScheduleAssistant"

        If act.UpdateAvailable = "Not Connected" Then 'work offline
        End If

        blnIsActivated = act.IsActivated
        ' Once activation succeeds, storing the result here lets later handler calls skip the
        ' check.
        CurrentInstance.IsActivated = blnIsActivated
        act = Nothing

    End Sub

    ''' <summary>
    ''' Looks up a custom document property by name and returns its Value. It returns an empty
    ''' string when the property is missing or there is no active project. Each non-matching wrapper
    ''' is released as the loop passes it. On a match the value is read before the release, and the
    ''' variable is cleared so the Finally block does not release it again.
    ''' </summary>
    Public Function GetCustomDocumentProperty(ByVal propName As String) As Object
        Dim myProject As Microsoft.Office.Interop.MSProject.Project = Nothing
        Dim docProperty As Microsoft.Office.Core.DocumentProperty = Nothing
        Dim docProperties As Microsoft.Office.Core.DocumentProperties = Nothing

        Try
            myProject = HostApplication.ActiveProject
            ' The empty default is set before any COM call, so it holds when the collection has no
            ' entries.
            GetCustomDocumentProperty = ""
            docProperties = myProject.CustomDocumentProperties
            For Each docProperty In docProperties
                If docProperty.Name = propName Then
                    GetCustomDocumentProperty = docProperty.Value
                    Runtime.InteropServices.Marshal.ReleaseComObject(docProperty)
                    docProperty = Nothing
                    Exit For
                Else
                    Runtime.InteropServices.Marshal.ReleaseComObject(docProperty)
                End If
            Next
        Catch ex As NullReferenceException
            GetCustomDocumentProperty = ""
        Finally
            If docProperty IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(docProperty)
            End If

            If docProperties IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(docProperties)
            End If

            If myProject IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(myProject)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Each view handler has the same shape: run the license check if not yet activated, then pass
    ''' the view and a per-button flag to ViewManager.ShowOrFocusView.
    ''' </summary>
    Private Sub rbnbtnNavigateTasks_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnNavigateTasks.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.NavigateTasksView, False)
    End Sub

    ''' <summary>
    ''' The split button's main face and its Show All menu entry open the same all-checks view.
    ''' </summary>
    Private Sub rbnbtnInspectSchedule_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnInspectSchedule.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.InspectScheduleView_All, False)
    End Sub

    Private Sub rbnbtnInspSchedAll_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnInspSchedAll.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.InspectScheduleView_All, False)
    End Sub

    Private Sub rbnbtnInspSchedDCMA_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnInspSchedDCMA.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.InspectScheduleView_DCMA, False)
    End Sub

    Private Sub rbnbtnInspSchedDECM_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnInspSchedDECM.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.InspectScheduleView_DECM, False)
    End Sub

    Private Sub rbnbtnInspSchedOBTEREL_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnInspSchedOBTEREL.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.InspectScheduleView_OBTEREL, False)
    End Sub

    Private Sub rbnbtnFindUID_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnFindUID.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.FindUIDView, False)
    End Sub

    ''' <summary>
    ''' Ctrl+Shift+F opens the same view as the Find UID button. HandleShortcuts on the module lets
    ''' Add-in Express send the keystroke here.
    ''' </summary>
    Private Sub AdxShortcut_Ctrl_Shift_F_Action(sender As Object) Handles AdxShortcut_Ctrl_Shift_F.Action
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.FindUIDView, False)
    End Sub

    ''' <summary>
    ''' Ctrl+Shift+H opens the Replace Text view, the same one as its ribbon button.
    ''' </summary>
    Private Sub AdxShortcut_Ctrl_Shift_H_Action(sender As Object) Handles AdxShortcut_Ctrl_Shift_H.Action
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ReplaceTextView, False)
    End Sub

    ''' <summary>
    ''' Unlike the view buttons, this action and the Collapse and Set Priors actions test
    ''' IsActivated again after the check and do nothing when activation failed.
    ''' </summary>
    Private Sub rbnbtnInitialize_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnInitialize.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        If IsActivated Then
            InitializeProject()
        End If
    End Sub

    Private Sub rbnbtnCollapseSumms_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnCollapseSumms.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        If IsActivated Then
            CollapseCompletedSummaries()
        End If
    End Sub

    Private Sub rbnbtnSetRelease_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnSetRelease.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.SetReleaseMilestonesView, True)
    End Sub

    Private Sub rbnbtnSettings_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnSettings.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.SettingsView, True)
    End Sub

    Private Sub rbnbtnAddCommonLinks_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnAddCommonLinks.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.AddCommonLinksView, False)
    End Sub

    Private Sub rbnbtnTitleCaseText_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnTitleCaseText.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.TitleCaseTextView, False)
    End Sub

    Private Sub rbnbtnReplaceText_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnReplaceText.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ReplaceTextView, False)
    End Sub

    Private Sub rbnbtnImpactTracker_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnImpactTracker.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ImpactTrackerView, False)
    End Sub

    Private Sub rbnbtnAddPreSuff_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnAddPreSuff.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.AddAffixView, False)
    End Sub

    ''' <summary>
    ''' The busy cursor is restored in Finally, and any exception that escapes SetPriorStartFinish
    ''' is logged here.
    ''' </summary>
    Private Sub rbnbtnSetPriors_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnSetPriors.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        If IsActivated Then
            Cursor.Current = Cursors.AppStarting
            Try
                SetPriorStartFinish()
            Catch ex As Exception
                Dim oErrorLogger As New ErrorLogger(Nothing)
                oErrorLogger.LogException(ex, False)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub rbnbtnAbout_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnAbout.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.AboutView, False)
    End Sub

    ''' <summary>
    ''' Help needs no activation check. Any failure while launching it is ignored, so this click
    ''' never raises an error.
    ''' </summary>
    Private Sub rbnbtnHelp_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnHelp.OnClick
        Try
            DocumentationManager.Instance.LaunchHelp("")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub rbnbtnUpdate_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean)
        If Not IsActivated Then
            CheckActivation()
        End If
        ViewWindowManager.ShowOrFocusView(ViewManagerViews.GetUpdateView, False)
    End Sub

    Private Sub rbnbtnReports_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnReports.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ReportsView, True)
    End Sub

    ''' <summary>
    ''' As with Inspect Schedule, the split button face and its Show All entry open the same view.
    ''' </summary>
    Private Sub rbnbtnExclusionMgmt_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnExclusionMgmt.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ExclusionMgmtView_All, False)
    End Sub

    Private Sub rbnbtnExMgmtAll_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnExMgmtAll.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ExclusionMgmtView_All, False)
    End Sub

    Private Sub rbnbtnExMgmtInspSched_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnExMgmtInspSched.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ExclusionMgmtView_InspectSchedule, False)
    End Sub

    Private Sub rbnbtnExMgmtSchedReports_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnExMgmtSchedReports.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.ExclusionMgmtView_ScheduleReports, False)
    End Sub

    Private Sub rbnbtnNetworkTrace_OnClick(sender As Object, control As IRibbonControl, pressed As Boolean) Handles rbnbtnNetworkTrace.OnClick
        If Not IsActivated Then
            CheckActivation()
        End If

        ViewWindowManager.ShowOrFocusView(ViewManagerViews.NetworkTraceView, True)
    End Sub

    ''' <summary>
    ''' Switching windows and saving both rerun the enablement check, so the buttons follow
    ''' whichever project is current.
    ''' </summary>
    Private Sub adxProjectEvents_WindowActivate(sender As Object, hostObj As Object) Handles adxProjectEvents.WindowActivate
        CheckRibbonIsEnabled()
    End Sub

    Private Sub adxProjectEvents_ProjectAfterSave(sender As Object, e As EventArgs) Handles adxProjectEvents.ProjectAfterSave
        CheckRibbonIsEnabled()
    End Sub

    ''' <summary>
    ''' Enables the working buttons only when an active project exists and has at least one task.
    ''' Then, if SetProfileOnWindowActivate is set, it reloads the profile drop-down and selects the
    ''' project's profile. COM wrappers are released before the ribbon is touched. There is no
    ''' Catch, so an error while reading the project propagates after Finally.
    ''' </summary>
    Private Sub CheckRibbonIsEnabled()
        Dim myProject As Microsoft.Office.Interop.MSProject.Project = Nothing
        Dim myTasks As Microsoft.Office.Interop.MSProject.Tasks = Nothing
        Dim enableTab As Boolean = False

        Try
            myProject = HostApplication.ActiveProject
            If myProject IsNot Nothing Then
                myTasks = myProject.Tasks
                enableTab = myTasks IsNot Nothing AndAlso myTasks.Count > 0
            End If
        Finally
            If myTasks IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(myTasks)
            End If
            If myProject IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(myProject)
            End If
        End Try

        ' Help, About and the Profile drop-down are not in this list, so this method leaves them
        ' usable even with no project open.
        Me.rbnbtnFindUID.Enabled = enableTab
        Me.rbnbtnInspectSchedule.Enabled = enableTab
        Me.rbnbtnNavigateTasks.Enabled = enableTab
        Me.rbnbtnSetRelease.Enabled = enableTab
        Me.rbnbtnSettings.Enabled = enableTab
        Me.rbnbtnInitialize.Enabled = enableTab
        Me.rbnbtnAddPreSuff.Enabled = enableTab
        Me.rbnbtnTitleCaseText.Enabled = enableTab
        Me.rbnbtnReplaceText.Enabled = enableTab
        Me.rbnbtnCollapseSumms.Enabled = enableTab
        Me.rbnbtnAddCommonLinks.Enabled = enableTab
        Me.rbnbtnImpactTracker.Enabled = enableTab
        Me.rbnbtnSetPriors.Enabled = enableTab
        Me.rbnbtnReports.Enabled = enableTab
        Me.rbnbtnExclusionMgmt.Enabled = enableTab
        Me.rbnbtnNetworkTrace.Enabled = enableTab

        ' GetProfileList must run first, because SetCurrentProfile searches the items it has just
        ' rebuilt.
        If enableTab And SetProfileOnWindowActivate Then
            GetProfileList()
            SetCurrentProfile()
        End If
    End Sub

    ''' <summary>
    ''' The caption of the selected drop-down item, which is a settings file name without .xml; a
    ''' Nothing caption comes back as an empty string. SetPriorStartFinish builds its file path from
    ''' this value, and the drop-down's action handler saves it to the project.
    ''' </summary>
    Public ReadOnly Property CurrentProfileName As String
        Get
            Dim profileName As String = TryCast(rbndropProfiles.Items(rbndropProfiles.SelectedItemIndex), ADXRibbonItem).Caption
            If profileName Is Nothing Then
                Return ""
            Else
                Return profileName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the Profile drop-down from the XML files in the settings folder. It first makes
    ''' sure Default Profile.xml exists, so after a successful run the list contains at least that
    ''' profile.
    ''' </summary>
    Public Sub GetProfileList()
        Dim defaultSettingsFileName As String = IO.Path.Combine(SettingsViewModel.SettingsFilePath, "Default Profile" & ".xml")
        Dim projectSettingsFileNames() As String
        Dim adxDocItem As ADXRibbonItem

        If Not IO.Directory.Exists(SettingsViewModel.SettingsFilePath) Then
            'this is an oddity, somehow before adding add-in version checking, some users became without a settings folder even though settings delivered from the Install
            CreateDefaultProfile()
        End If

        If Not IO.File.Exists(defaultSettingsFileName) Then
            CreateDefaultProfile() 'Recreate missing default setting file
        End If

        ' Directory.GetFiles makes no promise about order, so the drop-down follows whatever order
        ' the file system returns.
        projectSettingsFileNames = IO.Directory.GetFiles(SettingsViewModel.SettingsFilePath, "*.xml") 'get all xml files in Settings directory

        ' Removing from the last index down keeps each remaining index valid while the list
        ' shrinks.
        For t = rbndropProfiles.Items.Count - 1 To 0 Step -1
            rbndropProfiles.Items.RemoveAt(t)
        Next

        For Each projectSettingFileName In projectSettingsFileNames
            adxDocItem = New ADXRibbonItem
            ' The file name without its extension becomes the caption. SetCurrentProfile matches
            ' on this caption, and SetPriorStartFinish turns it back into a path.
            adxDocItem.Caption = IO.Path.GetFileNameWithoutExtension(projectSettingFileName)
            rbndropProfiles.Items.Add(adxDocItem)
        Next

    End Sub

    ''' <summary>
    ''' Writes a fresh default SettingsProfile to Default Profile.xml. The name must match both the
    ''' file GetProfileList checks for and the fallback in SetCurrentProfile.
    ''' </summary>
    Private Sub CreateDefaultProfile()
        Dim settings As New MVVM.ViewModel.SettingsViewModel.SettingsProfile()

        settings.ProfileName = "Default Profile"
        settings.Save(New IO.FileInfo(IO.Path.Combine(SettingsViewModel.SettingsFilePath, "Default Profile" & ".xml"))) 'create a default profile if missing
    End Sub

    ''' <summary>
    ''' Selects the drop-down item named by the project's OSA_Profile property, using Default
    ''' Profile when the property is empty. It then writes the name back, so the project carries the
    ''' property from then on. Inside this method the local CurrentProfileName hides the module
    ''' property of the same name. If no item matches, SelectedItemIndex keeps its previous value.
    ''' Example: a project without the property gets Default Profile stored and the Default Profile
    ''' item selected.
    ''' </summary>
    Public Sub SetCurrentProfile()
        Dim CurrentProfileName As String = ""

        CurrentProfileName = GetCustomDocumentProperty("OSA_Profile")

        If CurrentProfileName = "" Then
            CurrentProfileName = "Default Profile"
        End If

        SetCustomDocumentProperty("OSA_Profile", CurrentProfileName, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString)

        For i = 0 To rbndropProfiles.Items.Count - 1
            If CType(rbndropProfiles.Items(i), ADXRibbonItem).Caption = CurrentProfileName Then
                rbndropProfiles.SelectedItemIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves the newly chosen profile to the project straight away, reading it from the drop-down
    ''' through CurrentProfileName.
    ''' </summary>
    Private Sub rbndropProfiles_OnAction(sender As Object, Control As IRibbonControl, selectedId As String, selectedIndex As Integer) Handles rbndropProfiles.OnAction
        SetCustomDocumentProperty("OSA_Profile", CurrentProfileName, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString) 'saves the name of the selected profile
    End Sub

    ''' <summary>
    ''' Closes the add-in's open views before the project goes away. Errors are swallowed, so this
    ''' handler never holds up the close.
    ''' </summary>
    Private Sub adxProjectEvents_ProjectBeforeClose(sender As Object, e As ADXHostBeforeActionEventArgs) Handles adxProjectEvents.ProjectBeforeClose
        Try
            ViewWindowManager.CloseAllForms()
        Catch
            'proceed anyway
        End Try
    End Sub

    Private Sub AddinModule_AddinInitialize(sender As Object, e As EventArgs) Handles MyBase.AddinInitialize
        ' Profile loading on window activation is switched on once the add-in has initialized.
        SetProfileOnWindowActivate = True
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The Component Designer requires the following procedure
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        Me.AdxRibbonTab = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup3 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.AdxRibbonButtonGroup1 = New AddinExpress.MSO.ADXRibbonButtonGroup(Me.components)
        Me.rbnbtnHelp = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnAbout = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonLabel2 = New AddinExpress.MSO.ADXRibbonLabel(Me.components)
        Me.rbndropProfiles = New AddinExpress.MSO.ADXRibbonDropDown(Me.components)
        Me.rbnbtnSettings = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbngrpOBTEREL = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbnbtnNavigateTasks = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnFindUID = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnNetworkTrace = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnCollapseSumms = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnInitialize = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.AdxRibbonGroup1 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbnbtnImpactTracker = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnReplaceText = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnTitleCaseText = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnSetPriors = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnAddPreSuff = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnAddCommonLinks = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnSetRelease = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxRibbonGroup2 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.rbnbtnInspectSchedule = New AddinExpress.MSO.ADXRibbonSplitButton(Me.components)
        Me.rbnmnuInspectScheduleOpts = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
        Me.rbnbtnInspSchedAll = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnInspSchedDCMA = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnInspSchedDECM = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnInspSchedOBTEREL = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnReports = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnExclusionMgmt = New AddinExpress.MSO.ADXRibbonSplitButton(Me.components)
        Me.rbnmnuExclusionMgmtOpts = New AddinExpress.MSO.ADXRibbonMenu(Me.components)
        Me.rbnbtnExMgmtAll = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnExMgmtInspSched = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.rbnbtnExMgmtSchedReports = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.AdxShortcut_Ctrl_Shift_F = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        Me.adxProjectEvents = New AddinExpress.MSO.ADXProjectAppEvents(Me.components)
        Me.AdxShortcut_Ctrl_Shift_H = New AddinExpress.MSO.ADXKeyboardShortcut(Me.components)
        '
        'AdxRibbonTab
        '
        Me.AdxRibbonTab.Caption = "Schedule Assistant"
        Me.AdxRibbonTab.Controls.Add(Me.AdxRibbonGroup3)
        Me.AdxRibbonTab.Controls.Add(Me.rbngrpOBTEREL)
        Me.AdxRibbonTab.Controls.Add(Me.AdxRibbonGroup1)
        Me.AdxRibbonTab.Controls.Add(Me.AdxRibbonGroup2)
        Me.AdxRibbonTab.Id = "adxRibbonTab_a7c4e2d91f3b4b0fa82e5c746ab1d8e2"
        Me.AdxRibbonTab.InsertAfterIdMso = "TabFormat"
        Me.AdxRibbonTab.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.AdxRibbonTab.Shared = True
        '
        'AdxRibbonGroup3
        '
        Me.AdxRibbonGroup3.Caption = "Settings"
        Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonButtonGroup1)
        Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonLabel2)
        Me.AdxRibbonGroup3.Controls.Add(Me.rbndropProfiles)
        Me.AdxRibbonGroup3.Id = "adxRibbonGroup_f157f9db15004d1a95485ca00c76378f"
        Me.AdxRibbonGroup3.Image = 2
        Me.AdxRibbonGroup3.ImageList = Me.ImageList
        Me.AdxRibbonGroup3.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup3.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'AdxRibbonButtonGroup1
        '
        Me.AdxRibbonButtonGroup1.Controls.Add(Me.rbnbtnHelp)
        Me.AdxRibbonButtonGroup1.Controls.Add(Me.rbnbtnAbout)
        Me.AdxRibbonButtonGroup1.Id = "adxRibbonButtonGroup_edab19c1def3493883a9b4ce3cbeb86e"
        Me.AdxRibbonButtonGroup1.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnHelp
        '
        Me.rbnbtnHelp.Caption = "Help  "
        Me.rbnbtnHelp.Glyph = CType(resources.GetObject("rbnbtnHelp.Glyph"), Object)
        Me.rbnbtnHelp.Id = "adxRibbonButton_687be561bfb54ebc91e5fe7da3ace729"
        Me.rbnbtnHelp.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnHelp.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnAbout
        '
        Me.rbnbtnAbout.Caption = "About "
        Me.rbnbtnAbout.Glyph = CType(resources.GetObject("rbnbtnAbout.Glyph"), Object)
        Me.rbnbtnAbout.Id = "adxRibbonButton_fe9998dc8fdc4877aadb5b8dd2623004"
        Me.rbnbtnAbout.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnAbout.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'AdxRibbonLabel2
        '
        Me.AdxRibbonLabel2.Caption = " "
        Me.AdxRibbonLabel2.Id = "adxRibbonLabel_9afdde27b3f44436a200744e68b9fce7"
        Me.AdxRibbonLabel2.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbndropProfiles
        '
        Me.rbndropProfiles.Caption = "Profile:"
        Me.rbndropProfiles.Controls.Add(Me.rbnbtnSettings)
        Me.rbndropProfiles.Glyph = CType(resources.GetObject("rbndropProfiles.Glyph"), Object)
        Me.rbndropProfiles.Id = "adxRibbonDropDown_874daa6093294a83aa7070da67d0f5e9"
        Me.rbndropProfiles.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbndropProfiles.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbndropProfiles.SelectedItemIndex = 0
        Me.rbndropProfiles.SizeString = "wDefault Profilew"
        '
        'rbnbtnSettings
        '
        Me.rbnbtnSettings.Caption = "More Settings..."
        Me.rbnbtnSettings.Id = "adxRibbonButton_b9a3f92a50d54f85acffb9d5a9794423"
        Me.rbnbtnSettings.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnSettings.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbngrpOBTEREL
        '
        Me.rbngrpOBTEREL.Caption = "Navigation"
        Me.rbngrpOBTEREL.Controls.Add(Me.rbnbtnNavigateTasks)
        Me.rbngrpOBTEREL.Controls.Add(Me.rbnbtnFindUID)
        Me.rbngrpOBTEREL.Controls.Add(Me.rbnbtnNetworkTrace)
        Me.rbngrpOBTEREL.Controls.Add(Me.rbnbtnCollapseSumms)
        Me.rbngrpOBTEREL.Controls.Add(Me.rbnbtnInitialize)
        Me.rbngrpOBTEREL.Id = "adxRibbonGroup_2510edef59ca4b54b82107ae099bbcc3"
        Me.rbngrpOBTEREL.Image = 2
        Me.rbngrpOBTEREL.ImageList = Me.ImageList
        Me.rbngrpOBTEREL.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbngrpOBTEREL.InsertAfterId = "adxRibbonGroup_78a5fc2498ea42bba392e80aa2d0a0a7"
        Me.rbngrpOBTEREL.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnNavigateTasks
        '
        Me.rbnbtnNavigateTasks.Caption = "Navigate Tasks"
        Me.rbnbtnNavigateTasks.Glyph = CType(resources.GetObject("rbnbtnNavigateTasks.Glyph"), Object)
        Me.rbnbtnNavigateTasks.Id = "adxRibbonButton_2b79ebda918041a08fb20a7031bbf5f9"
        Me.rbnbtnNavigateTasks.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnNavigateTasks.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnbtnNavigateTasks.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtnFindUID
        '
        Me.rbnbtnFindUID.Caption = "Find UID"
        Me.rbnbtnFindUID.Glyph = CType(resources.GetObject("rbnbtnFindUID.Glyph"), Object)
        Me.rbnbtnFindUID.Id = "adxRibbonButton_a70e447fae3143a3a12b67ffb81c39ac"
        Me.rbnbtnFindUID.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnFindUID.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnbtnFindUID.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtnNetworkTrace
        '
        Me.rbnbtnNetworkTrace.Caption = "Network Trace"
        Me.rbnbtnNetworkTrace.Glyph = My.Resources.Resources.NetworkTraceIcon
        Me.rbnbtnNetworkTrace.Id = "adxRibbonButton_fde70c7e8070461bad43947ed70d92e1"
        Me.rbnbtnNetworkTrace.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnNetworkTrace.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnCollapseSumms
        '
        Me.rbnbtnCollapseSumms.Caption = "Collapse Completed"
        Me.rbnbtnCollapseSumms.Glyph = CType(resources.GetObject("rbnbtnCollapseSumms.Glyph"), Object)
        Me.rbnbtnCollapseSumms.Id = "adxRibbonButton_a4a750c5006f4adb94be38b524c4fc4a"
        Me.rbnbtnCollapseSumms.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnCollapseSumms.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnInitialize
        '
        Me.rbnbtnInitialize.Caption = "Initialize Project"
        Me.rbnbtnInitialize.Glyph = CType(resources.GetObject("rbnbtnInitialize.Glyph"), Object)
        Me.rbnbtnInitialize.Id = "adxRibbonButton_84c5ab0994984c59bb501d688648d7ed"
        Me.rbnbtnInitialize.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnInitialize.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'ImageList
        '
        Me.ImageList.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList.Images.SetKeyName(0, "SimpleSchedAsstLogo-16.png")
        Me.ImageList.Images.SetKeyName(1, "SimpleSchedAsstLogo-Full.png")
        Me.ImageList.Images.SetKeyName(2, "SimpleSchedAsstLogo-128.png")
        '
        'AdxRibbonGroup1
        '
        Me.AdxRibbonGroup1.Caption = "Efficiency Tools"
        Me.AdxRibbonGroup1.Controls.Add(Me.rbnbtnImpactTracker)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbnbtnReplaceText)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbnbtnTitleCaseText)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbnbtnSetPriors)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbnbtnAddPreSuff)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbnbtnAddCommonLinks)
        Me.AdxRibbonGroup1.Controls.Add(Me.rbnbtnSetRelease)
        Me.AdxRibbonGroup1.Id = "adxRibbonGroup_a7b35c2994dd438b8a69f4abc169ffd1"
        Me.AdxRibbonGroup1.Image = 2
        Me.AdxRibbonGroup1.ImageList = Me.ImageList
        Me.AdxRibbonGroup1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup1.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnImpactTracker
        '
        Me.rbnbtnImpactTracker.Caption = "Impact Tracker"
        Me.rbnbtnImpactTracker.Glyph = CType(resources.GetObject("rbnbtnImpactTracker.Glyph"), Object)
        Me.rbnbtnImpactTracker.Id = "adxRibbonButton_76a860fe68d348e1a6ffedc795eb21bd"
        Me.rbnbtnImpactTracker.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnImpactTracker.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnbtnImpactTracker.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtnReplaceText
        '
        Me.rbnbtnReplaceText.Caption = "Replace Text"
        Me.rbnbtnReplaceText.Glyph = CType(resources.GetObject("rbnbtnReplaceText.Glyph"), Object)
        Me.rbnbtnReplaceText.Id = "adxRibbonButton_5b3ea21e5100493f84df32cdf1a82325"
        Me.rbnbtnReplaceText.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnReplaceText.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnTitleCaseText
        '
        Me.rbnbtnTitleCaseText.Caption = "Title Case Text"
        Me.rbnbtnTitleCaseText.Glyph = CType(resources.GetObject("rbnbtnTitleCaseText.Glyph"), Object)
        Me.rbnbtnTitleCaseText.Id = "adxRibbonButton_88c80cc2fdc641c4acd404d313e798b5"
        Me.rbnbtnTitleCaseText.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnTitleCaseText.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnbtnTitleCaseText.ScreenTip = "Adjusts the Task Name text. Removes extra whitespace and capitalizes the first let" &
    "ter of each word."
        '
        'rbnbtnSetPriors
        '
        Me.rbnbtnSetPriors.Caption = "Set Prior Start/Finish"
        Me.rbnbtnSetPriors.Glyph = CType(resources.GetObject("rbnbtnSetPriors.Glyph"), Object)
        Me.rbnbtnSetPriors.Id = "adxRibbonButton_247f3c5b62e94f6cbd2f5766e9241fb6"
        Me.rbnbtnSetPriors.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnSetPriors.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnAddPreSuff
        '
        Me.rbnbtnAddPreSuff.Caption = "Add Prefix/Suffix"
        Me.rbnbtnAddPreSuff.Glyph = CType(resources.GetObject("rbnbtnAddPreSuff.Glyph"), Object)
        Me.rbnbtnAddPreSuff.Id = "adxRibbonButton_81220a3f6e034eddbda859f3d4fe18d3"
        Me.rbnbtnAddPreSuff.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnAddPreSuff.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnAddCommonLinks
        '
        Me.rbnbtnAddCommonLinks.Caption = "Add Common Links"
        Me.rbnbtnAddCommonLinks.Glyph = CType(resources.GetObject("rbnbtnAddCommonLinks.Glyph"), Object)
        Me.rbnbtnAddCommonLinks.Id = "adxRibbonButton_89f8802f2da04065b5eee47d62ef467d"
        Me.rbnbtnAddCommonLinks.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnAddCommonLinks.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnSetRelease
        '
        Me.rbnbtnSetRelease.Caption = "Set/Release Major Events"
        Me.rbnbtnSetRelease.Glyph = CType(resources.GetObject("rbnbtnSetRelease.Glyph"), Object)
        Me.rbnbtnSetRelease.Id = "adxRibbonButton_e29855e931cf4e87b7c5b205ea19cf4a"
        Me.rbnbtnSetRelease.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnSetRelease.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'AdxRibbonGroup2
        '
        Me.AdxRibbonGroup2.Caption = "Reporting && Compliance"
        Me.AdxRibbonGroup2.Controls.Add(Me.rbnbtnInspectSchedule)
        Me.AdxRibbonGroup2.Controls.Add(Me.rbnbtnReports)
        Me.AdxRibbonGroup2.Controls.Add(Me.rbnbtnExclusionMgmt)
        Me.AdxRibbonGroup2.Id = "adxRibbonGroup_6ed7712f5a694439a20bb2dff479ddff"
        Me.AdxRibbonGroup2.Image = 2
        Me.AdxRibbonGroup2.ImageList = Me.ImageList
        Me.AdxRibbonGroup2.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup2.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnInspectSchedule
        '
        Me.rbnbtnInspectSchedule.Caption = "Inspect Schedule"
        Me.rbnbtnInspectSchedule.Controls.Add(Me.rbnmnuInspectScheduleOpts)
        Me.rbnbtnInspectSchedule.Glyph = CType(resources.GetObject("rbnbtnInspectSchedule.Glyph"), Object)
        Me.rbnbtnInspectSchedule.Id = "adxRibbonSplitButton_a70ba1f6beb646eea7e88fdfbda132a6"
        Me.rbnbtnInspectSchedule.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnInspectSchedule.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnbtnInspectSchedule.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnmnuInspectScheduleOpts
        '
        Me.rbnmnuInspectScheduleOpts.Caption = "Inspect Schedule Options"
        Me.rbnmnuInspectScheduleOpts.Controls.Add(Me.rbnbtnInspSchedAll)
        Me.rbnmnuInspectScheduleOpts.Controls.Add(Me.rbnbtnInspSchedDCMA)
        Me.rbnmnuInspectScheduleOpts.Controls.Add(Me.rbnbtnInspSchedDECM)
        Me.rbnmnuInspectScheduleOpts.Controls.Add(Me.rbnbtnInspSchedOBTEREL)
        Me.rbnmnuInspectScheduleOpts.Id = "adxRibbonMenu_98994ad5587d4c0b93f25c8580a202dc"
        Me.rbnmnuInspectScheduleOpts.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnmnuInspectScheduleOpts.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnmnuInspectScheduleOpts.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtnInspSchedAll
        '
        Me.rbnbtnInspSchedAll.Caption = "Show All"
        Me.rbnbtnInspSchedAll.Id = "adxRibbonButton_1f6b3ff3f5374ce4a3d8324396bef1d1"
        Me.rbnbtnInspSchedAll.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnInspSchedAll.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnInspSchedDCMA
        '
        Me.rbnbtnInspSchedDCMA.Caption = "DCMA 14-Point"
        Me.rbnbtnInspSchedDCMA.Id = "adxRibbonButton_a25fde7608854a2f834d701e5ecd931f"
        Me.rbnbtnInspSchedDCMA.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnInspSchedDCMA.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnInspSchedDECM
        '
        Me.rbnbtnInspSchedDECM.Caption = "DECM"
        Me.rbnbtnInspSchedDECM.Id = "adxRibbonButton_779a0455fb1743acb93f2474866176a3"
        Me.rbnbtnInspSchedDECM.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnInspSchedDECM.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnInspSchedOBTEREL
        '
        Me.rbnbtnInspSchedOBTEREL.Caption = "OBTEREL"
        Me.rbnbtnInspSchedOBTEREL.Id = "adxRibbonButton_5f6e7d122dda4c94844279f3901d057c"
        Me.rbnbtnInspSchedOBTEREL.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnInspSchedOBTEREL.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnReports
        '
        Me.rbnbtnReports.Caption = "Schedule Reports"
        Me.rbnbtnReports.Glyph = CType(resources.GetObject("rbnbtnReports.Glyph"), Object)
        Me.rbnbtnReports.Id = "adxRibbonButton_2df7e1a75aaf48b99a6410e3fa623519"
        Me.rbnbtnReports.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnReports.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnbtnReports.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtnExclusionMgmt
        '
        Me.rbnbtnExclusionMgmt.Caption = "Manage Exclusions"
        Me.rbnbtnExclusionMgmt.Controls.Add(Me.rbnmnuExclusionMgmtOpts)
        Me.rbnbtnExclusionMgmt.Glyph = CType(resources.GetObject("rbnbtnExclusionMgmt.Glyph"), Object)
        Me.rbnbtnExclusionMgmt.Id = "adxRibbonSplitButton_5c5b26d6c39745e58b4214e0ec39ef3f"
        Me.rbnbtnExclusionMgmt.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnExclusionMgmt.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnbtnExclusionMgmt.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnmnuExclusionMgmtOpts
        '
        Me.rbnmnuExclusionMgmtOpts.Caption = "Manage Exclusions Options"
        Me.rbnmnuExclusionMgmtOpts.Controls.Add(Me.rbnbtnExMgmtAll)
        Me.rbnmnuExclusionMgmtOpts.Controls.Add(Me.rbnbtnExMgmtInspSched)
        Me.rbnmnuExclusionMgmtOpts.Controls.Add(Me.rbnbtnExMgmtSchedReports)
        Me.rbnmnuExclusionMgmtOpts.Id = "adxRibbonMenu_9a63d6782bc940359a45b38b00a4adc9"
        Me.rbnmnuExclusionMgmtOpts.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnmnuExclusionMgmtOpts.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        Me.rbnmnuExclusionMgmtOpts.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
        '
        'rbnbtnExMgmtAll
        '
        Me.rbnbtnExMgmtAll.Caption = "Show All"
        Me.rbnbtnExMgmtAll.Id = "adxRibbonButton_31d5577fd53048b98060b79217dbdb2f"
        Me.rbnbtnExMgmtAll.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnExMgmtAll.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnExMgmtInspSched
        '
        Me.rbnbtnExMgmtInspSched.Caption = "Inspect Schedule Checks"
        Me.rbnbtnExMgmtInspSched.Id = "adxRibbonButton_f5942b16a5e54ee3a80163fb4f5ac1fd"
        Me.rbnbtnExMgmtInspSched.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnExMgmtInspSched.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'rbnbtnExMgmtSchedReports
        '
        Me.rbnbtnExMgmtSchedReports.Caption = "Schedule Reports"
        Me.rbnbtnExMgmtSchedReports.Id = "adxRibbonButton_b61cfd3b85d949ffb4a3fe5d0cfea105"
        Me.rbnbtnExMgmtSchedReports.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.rbnbtnExMgmtSchedReports.Ribbons = AddinExpress.MSO.ADXRibbons.msoRibbonProject
        '
        'AdxShortcut_Ctrl_Shift_F
        '
        Me.AdxShortcut_Ctrl_Shift_F.ShortcutText = "Ctrl+Shift+F"
        Me.AdxShortcut_Ctrl_Shift_F.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaProject
        '
        'AdxShortcut_Ctrl_Shift_H
        '
        Me.AdxShortcut_Ctrl_Shift_H.ShortcutText = "Ctrl+Shift+H"
        Me.AdxShortcut_Ctrl_Shift_H.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaProject
        '
        'AddinModule
        '
        Me.AddinName = "ScheduleAssistant"
        Me.HandleShortcuts = True
        Me.Namespace = "OBTEREL"
        Me.RegisterForAllUsers = True
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaProject

    End Sub
    ''' <summary>
    ''' WithEvents on these designer fields is what lets the Handles clauses above bind ribbon
    ''' clicks, shortcuts and Project events to their handlers.
    ''' </summary>
    Friend WithEvents AdxRibbonTab As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents rbngrpOBTEREL As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbnbtnInspectSchedule As AddinExpress.MSO.ADXRibbonSplitButton
    Friend WithEvents rbnmnuInspectScheduleOpts As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents rbnbtnInspSchedAll As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnInspSchedOBTEREL As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnInspSchedDCMA As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnInspSchedDECM As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnNavigateTasks As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnFindUID As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnSetRelease As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnInitialize As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxShortcut_Ctrl_Shift_F As AddinExpress.MSO.ADXKeyboardShortcut
    ''' <summary>
    ''' Raises the WindowActivate, ProjectAfterSave and ProjectBeforeClose events handled above.
    ''' </summary>
    Friend WithEvents adxProjectEvents As AddinExpress.MSO.ADXProjectAppEvents
    Friend WithEvents rbnbtnAddPreSuff As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnReplaceText As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnAddCommonLinks As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnSetPriors As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnCollapseSumms As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnTitleCaseText As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxShortcut_Ctrl_Shift_H As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents rbnbtnImpactTracker As AddinExpress.MSO.ADXRibbonButton
    ''' <summary>
    ''' GetProfileList fills this drop-down's items, and CurrentProfileName reads its selection.
    ''' </summary>
    Friend WithEvents rbndropProfiles As AddinExpress.MSO.ADXRibbonDropDown
    Friend WithEvents rbnbtnSettings As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnAbout As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnHelp As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonButtonGroup1 As AddinExpress.MSO.ADXRibbonButtonGroup
    Friend WithEvents AdxRibbonLabel2 As AddinExpress.MSO.ADXRibbonLabel
    Friend WithEvents rbnbtnReports As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents ImageList As System.Windows.Forms.ImageList
    Friend WithEvents rbnbtnExclusionMgmt As AddinExpress.MSO.ADXRibbonSplitButton
    Friend WithEvents rbnmnuExclusionMgmtOpts As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents rbnbtnExMgmtAll As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnExMgmtInspSched As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnExMgmtSchedReports As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbnbtnNetworkTrace As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonGroup3 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents AdxRibbonGroup1 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents AdxRibbonGroup2 As AddinExpress.MSO.ADXRibbonGroup

End Class

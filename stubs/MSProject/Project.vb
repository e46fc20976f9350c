' Stand-in for Microsoft Project's object model (Microsoft.Office.Interop.MSProject): a project (schedule)
' held in memory - its tasks, links, calendars, document properties, custom field definitions, filters, and
' the sheet view (rows shown after filter, sort and outline, the selection) - and the plain calculation
' that works out dates and slack from durations, links, constraints and the calendar.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.MSProject

    ''' <summary>The document side of a project, as the add-in reaches it by casting a Project.</summary>
    Public Interface _IProjectDoc
        ReadOnly Property Tasks As Tasks
        Property StatusDate As Object
        Property Start As Object
        ReadOnly Property Finish As Object
        ReadOnly Property ActualDuration As Object
        ReadOnly Property RemainingDuration As Object
    End Interface

    Friend Class CustomFieldDefinition
        Public Formula As String = ""
        Public Attribute As PjCustomFieldAttribute = PjCustomFieldAttribute.pjFieldAttributeNone
        Public SummaryCalc As PjSummaryCalc = PjSummaryCalc.pjCalcNone
        Public GraphicalIndicators As Boolean
        Public Required As Boolean
        Public [Alias] As String = ""
    End Class

    Friend Class FilterCriterion
        Public FieldName As String
        Public Test As String
        Public Value As Object
        Public Operation As String
        Public Parenthesis As Boolean
    End Class

    Friend Class FilterDefinition
        Public Name As String
        Public TaskFilter As Boolean = True
        Public ShowInMenu As Boolean
        Public ShowSummaryTasks As Boolean
        Public ReadOnly Criteria As New List(Of FilterCriterion)
    End Class

    Public Class Project
        Implements _IProjectDoc

        Friend ReadOnly _app As Application
        Friend ReadOnly _tasks As New List(Of Task)
        Friend ReadOnly _links As New List(Of TaskDependency)
        Friend _start As Date
        Private _nextUid As Integer = 1
        Private _statusDate As Object
        Private _changed As Boolean = True
        Private _calculating As Boolean
        Private ReadOnly _customFields As New Dictionary(Of Integer, CustomFieldDefinition)
        Friend ReadOnly _filters As New Dictionary(Of String, FilterDefinition)(StringComparer.OrdinalIgnoreCase)
        Private _currentFilter As String = "All Tasks"
        Private _sortKeys As List(Of KeyValuePair(Of Integer, Boolean))
        Private _sortOutline As Boolean = True
        Private _rows As List(Of Task)
        Private _activeRow As Integer = 1
        Private _selection As New List(Of Task)
        Private ReadOnly _summaryTask As Task

        Friend Sub New(app As Application, name As String)
            _app = app
            _name = name
            _start = Date.Today.AddHours(8)
            BaseCalendars = New Calendars()
            Calendar = BaseCalendars("Standard")
            _summaryTask = New Task(Me, 0, name)
            ' Only these nine built-in properties are created, so any other built-in name is
            ' missing from the collection in this stub, whereas Project's own
            ' BuiltinDocumentProperties also holds entries such as Creation Date and Last Save
            ' Time.
            For Each builtIn In {"Title", "Subject", "Author", "Manager", "Company", "Category", "Keywords", "Comments", "Hyperlink Base"}
                BuiltinDocumentProperties.Add(builtIn, False, MsoDocProperties.msoPropertyTypeString, "")
            Next
        End Sub

#Region "Document"

        Public ReadOnly Property Application As Application
            Get
                Return _app
            End Get
        End Property

        Private _name As String
        ''' <summary>The file name, or "ProjectN" before the project is saved.</summary>
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>The folder of the file ("" before the project is saved).</summary>
        Public ReadOnly Property Path As String
            Get
                If FullName Is Nothing OrElse Not FullName.Contains(IO.Path.DirectorySeparatorChar) AndAlso Not FullName.Contains("\") Then Return ""
                Return FullName.Substring(0, Math.Max(FullName.LastIndexOf("\"c), FullName.LastIndexOf(IO.Path.DirectorySeparatorChar)))
            End Get
        End Property

        Private _fullName As String
        ''' <summary>The full path of the file, or the name before the project is saved.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return If(_fullName, Name)
            End Get
        End Property

        Friend Sub SetFile(fullPath As String)
            _fullName = fullPath
            _name = fullPath.Substring(Math.Max(fullPath.LastIndexOf("\"c), fullPath.LastIndexOf("/"c)) + 1)
        End Sub

        Public ReadOnly Property BuiltinDocumentProperties As New DocumentProperties
        Public ReadOnly Property CustomDocumentProperties As New DocumentProperties

        ''' <summary>Makes this the application's active project.</summary>
        Public Sub Activate()
            If Not _app._projects.Contains(Me) Then Throw New InvalidOperationException("The project " & Name & " is not open.")
            _app._activeProject = Me
        End Sub

#End Region

#Region "Schedule settings"

        Public ReadOnly Property Tasks As Tasks Implements _IProjectDoc.Tasks
            Get
                Return New Tasks(Me)
            End Get
        End Property

        ''' <summary>The project summary task (ID 0, Unique ID 0); it is not in Tasks.</summary>
        Public ReadOnly Property ProjectSummaryTask As Task
            Get
                Return _summaryTask
            End Get
        End Property

        Public Property HoursPerDay As Double = 8
        Public Property DefaultDurationUnits As PjUnit = PjUnit.pjDay
        Public Property DefaultStartTime As Object = #8:00:00 AM#
        Public Property DefaultFinishTime As Object = #5:00:00 PM#

        Public ReadOnly Property BaseCalendars As Calendars

        ''' <summary>The project calendar.</summary>
        Public Property Calendar As Calendar

        Friend Function CalendarOf(t As Task) As Calendar
            If t Is Nothing OrElse String.Equals(t.Calendar, "None", StringComparison.OrdinalIgnoreCase) Then Return Calendar
            Return BaseCalendars(t.Calendar)
        End Function

        ''' <summary>The status date, or "NA" when none is set.</summary>
        Public Property StatusDate As Object Implements _IProjectDoc.StatusDate
            Get
                Return If(_statusDate, CObj("NA"))
            End Get
            Set(value As Object)
                _statusDate = Fields.ToFieldValue(value, FieldKind.DateValue, HoursPerDay)
            End Set
        End Property

        ''' <summary>The project start; new tasks start here and calculation starts no task before it.</summary>
        Public Property Start As Object Implements _IProjectDoc.Start
            Get
                Return _start
            End Get
            Set(value As Object)
                _start = CDate(value)
                MarkChanged()
            End Set
        End Property

        Public ReadOnly Property Finish As Object Implements _IProjectDoc.Finish
            Get
                EnsureCalculated()
                Return _summaryTask._finish
            End Get
        End Property

        Public ReadOnly Property ProjectFinish As Date
            Get
                Return CDate(Finish)
            End Get
        End Property

        Public ReadOnly Property ActualDuration As Object Implements _IProjectDoc.ActualDuration
            Get
                Return _summaryTask.ActualDuration
            End Get
        End Property

        Public ReadOnly Property RemainingDuration As Object Implements _IProjectDoc.RemainingDuration
            Get
                Return _summaryTask.RemainingDuration
            End Get
        End Property

#End Region

#Region "Building"

        Friend Function AddTask(name As String, before As Integer, blank As Boolean) As Task
            Dim t As Task = Nothing
            If Not blank Then
                t = New Task(Me, _nextUid, name)
                _nextUid += 1
            End If
            If before >= 1 AndAlso before <= _tasks.Count Then
                Dim beforeTask = _tasks(before - 1)
                If t IsNot Nothing AndAlso beforeTask IsNot Nothing Then t._outlineLevel = beforeTask._outlineLevel
                _tasks.Insert(before - 1, t)
            Else
                Dim previous = _tasks.LastOrDefault(Function(x) x IsNot Nothing)
                If t IsNot Nothing AndAlso previous IsNot Nothing Then t._outlineLevel = previous._outlineLevel
                _tasks.Add(t)
            End If
            If _rows IsNot Nothing AndAlso (t IsNot Nothing OrElse IsAllTasks(_currentFilter)) Then _rows.Add(t)
            MarkChanged()
            Return t
        End Function

        Friend Function AddLink(fromTask As Task, toTask As Task, type As PjTaskLinkType, lag As Object) As TaskDependency
            If fromTask Is Nothing OrElse toTask Is Nothing Then Throw New ArgumentNullException(NameOf(fromTask), "Both linked tasks are needed.")
            If fromTask Is toTask Then Throw New ArgumentException("A task cannot be linked to itself.")
            If fromTask.Parent IsNot Me OrElse toTask.Parent IsNot Me Then Throw New ArgumentException("Both tasks must be in this project.")
            Dim link = _links.FirstOrDefault(Function(l) l.From Is fromTask AndAlso l.To Is toTask)
            If link Is Nothing AndAlso Reaches(toTask, fromTask) Then
                Throw New InvalidOperationException("The link would create a circular relationship (" & fromTask.ID & " to " & toTask.ID & ").")
            End If
            If link Is Nothing Then
                link = New TaskDependency(Me, fromTask, toTask)
                _links.Add(link)
            End If
            link.Type = type
            link.Lag = lag
            MarkChanged()
            Return link
        End Function

        ''' <summary>True when a chain of successor links leads from one task to the other.</summary>
        Private Function Reaches(fromTask As Task, toTask As Task) As Boolean
            Dim seen As New HashSet(Of Task)
            Dim pending As New Stack(Of Task)({fromTask})
            While pending.Count > 0
                Dim t = pending.Pop()
                If t Is toTask Then Return True
                If seen.Add(t) Then
                    For Each l In _links.Where(Function(x) x.From Is t)
                        pending.Push(l.To)
                    Next
                End If
            End While
            Return False
        End Function

        Friend Function IsFormulaField(id As Integer) As Boolean
            Dim def As CustomFieldDefinition = Nothing
            Return _customFields.TryGetValue(id, def) AndAlso def.Attribute = PjCustomFieldAttribute.pjFieldAttributeFormula
        End Function

        Friend Function CustomFieldDef(id As Integer) As CustomFieldDefinition
            Dim def As CustomFieldDefinition = Nothing
            If Not _customFields.TryGetValue(id, def) Then
                def = New CustomFieldDefinition()
                _customFields(id) = def
            End If
            Return def
        End Function

        ''' <summary>The field constant for a name: a custom field's alias first, then Project's field names.</summary>
        Friend Function FieldIdOf(fieldName As String) As Integer
            Dim byAlias = _customFields.FirstOrDefault(Function(p) p.Value.[Alias] <> "" AndAlso String.Equals(p.Value.[Alias], fieldName, StringComparison.OrdinalIgnoreCase))
            If byAlias.Value IsNot Nothing Then Return byAlias.Key
            Return Fields.IdOf(fieldName)
        End Function

#End Region

#Region "Calculation"

        Friend Sub MarkChanged()
            _changed = True
        End Sub

        ''' <summary>Calculates now when the application calculates automatically and something changed.</summary>
        Friend Sub EnsureCalculated()
            If _changed AndAlso Not _calculating AndAlso _app.Calculation = PjCalculation.pjAutomatic Then Calculate()
        End Sub

        ''' <summary>The leaf tasks under a summary task (all leaf tasks for the project summary task).</summary>
        Friend Function LeafTasks(summary As Task) As List(Of Task)
            Dim result As New List(Of Task)
            For Each child In summary.ChildList()
                If child.IsSummary Then result.AddRange(LeafTasks(child)) Else result.Add(child)
            Next
            Return result
        End Function

        Private Function LagFrom(d As Date, link As TaskDependency, sign As Integer) As Date
            Dim lag = CDbl(link.Lag) * sign
            If lag = 0 Then Return d
            If Fields.IsElapsed(link.LagType) Then Return d.AddMinutes(lag)
            Return CalendarOf(link.From).AddWork(d, lag)
        End Function

        ''' <summary>
        ''' Forward pass (earliest dates from the project start, set starts, actuals, constraints and links),
        ''' roll-up of summary tasks, backward pass (latest finishes from the project finish, successors,
        ''' finish-side constraints and deadlines), total slack, then the formula custom fields.
        ''' </summary>
        Friend Sub Calculate()
            ' Dates here come only from durations, links, constraints, deadlines, actuals and the
            ' task or project calendar. Project also schedules with the calendars of assigned
            ' resources and with resource leveling, which this stub never applies.
            _calculating = True
            Try
                Dim all = _tasks.Where(Function(t) t IsNot Nothing).ToList()
                Dim leaves = all.Where(Function(t) Not t.IsSummary).ToList()
                Dim leafSet = New HashSet(Of Task)(leaves)
                Dim order = TopologicalOrder(leaves)
                Dim incoming = _links.Where(Function(l) leafSet.Contains(l.From) AndAlso leafSet.Contains(l.To) AndAlso l.From.Active).ToLookup(Function(l) l.To)
                Dim outgoing = _links.Where(Function(l) leafSet.Contains(l.From) AndAlso leafSet.Contains(l.To) AndAlso l.To.Active).ToLookup(Function(l) l.From)

                For Each t In order
                    Dim cal = CalendarOf(t)
                    Dim dur = t._durationMinutes
                    If t.Manual Then
                        t._start = t._plannedStart
                    ElseIf t._actualStart IsNot Nothing Then
                        t._start = CDate(t._actualStart)
                    Else
                        Dim es = If(t._startSet, t._plannedStart, _start)
                        Dim cd = If(t._constraintDate Is Nothing, es, CDate(t._constraintDate))
                        Select Case t._constraintType
                            Case PjConstraint.pjSNET : If cd > es Then es = cd
                            Case PjConstraint.pjFNET
                                Dim s = cal.SubtractWork(cd, dur)
                                If s > es Then es = s
                        End Select
                        For Each l In incoming(t)
                            Dim p = l.From
                            Dim bound As Date
                            Select Case l.Type
                                Case PjTaskLinkType.pjFinishToStart : bound = LagFrom(p._finish, l, 1)
                                Case PjTaskLinkType.pjStartToStart : bound = LagFrom(p._start, l, 1)
                                Case PjTaskLinkType.pjFinishToFinish : bound = cal.SubtractWork(LagFrom(p._finish, l, 1), dur)
                                Case Else : bound = cal.SubtractWork(LagFrom(p._start, l, 1), dur)
                            End Select
                            If bound > es Then es = bound
                        Next
                        ' Only Must Start On and Must Finish On override the link-driven start. As
                        ' Late As Possible and the other constraint types leave the earliest date
                        ' in place, whereas Project schedules an As Late As Possible task as late
                        ' as its slack allows.
                        Select Case t._constraintType
                            Case PjConstraint.pjMSO : es = cd
                            Case PjConstraint.pjMFO : es = cal.SubtractWork(cd, dur)
                        End Select
                        t._start = If(dur > 0, cal.NextWorkStart(es), es)
                    End If
                    t._finish = If(t._actualFinish IsNot Nothing, CDate(t._actualFinish), cal.AddWork(t._start, dur))
                Next

                ' Summary tasks (deepest first) and the project summary task span their subtasks.
                For Each s In all.Where(Function(t) t.IsSummary).OrderByDescending(Function(t) t._outlineLevel).Append(_summaryTask)
                    Dim kids = s.ChildList().Where(Function(k) k.Active).ToList()
                    If kids.Count = 0 Then
                        s._start = _start
                        s._finish = _start
                    Else
                        s._start = kids.Min(Function(k) k._start)
                        s._finish = kids.Max(Function(k) k._finish)
                    End If
                Next

                Dim projectFinish = _summaryTask._finish
                For Each t In Enumerable.Reverse(order)
                    Dim cal = CalendarOf(t)
                    Dim dur = t._durationMinutes
                    Dim lf = projectFinish
                    Dim cd = If(t._constraintDate Is Nothing, lf, CDate(t._constraintDate))
                    Select Case t._constraintType
                        Case PjConstraint.pjFNLT, PjConstraint.pjMFO : If cd < lf Then lf = cd
                        Case PjConstraint.pjSNLT, PjConstraint.pjMSO
                            Dim f = cal.AddWork(cd, dur)
                            If f < lf Then lf = f
                    End Select
                    If t._deadline IsNot Nothing AndAlso CDate(t._deadline) < lf Then lf = CDate(t._deadline)
                    For Each l In outgoing(t)
                        Dim n = l.To
                        Dim nLateStart = CalendarOf(n).SubtractWork(n._lateFinish, n._durationMinutes)
                        Dim bound As Date
                        Select Case l.Type
                            Case PjTaskLinkType.pjFinishToStart : bound = LagFrom(nLateStart, l, -1)
                            Case PjTaskLinkType.pjStartToStart : bound = cal.AddWork(LagFrom(nLateStart, l, -1), dur)
                            Case PjTaskLinkType.pjFinishToFinish : bound = LagFrom(n._lateFinish, l, -1)
                            Case Else : bound = cal.AddWork(LagFrom(n._lateFinish, l, -1), dur)
                        End Select
                        If bound < lf Then lf = bound
                    Next
                    t._lateFinish = lf
                    t._totalSlack = cal.WorkBetween(t._finish, lf)
                Next
                For Each s In all.Where(Function(t) t.IsSummary).OrderByDescending(Function(t) t._outlineLevel).Append(_summaryTask)
                    Dim kids = s.ChildList()
                    s._totalSlack = If(kids.Count = 0, 0, kids.Min(Function(k) k._totalSlack))
                    s._lateFinish = If(kids.Count = 0, s._finish, kids.Max(Function(k) k._lateFinish))
                Next

                For Each pair In _customFields.Where(Function(p) p.Value.Attribute = PjCustomFieldAttribute.pjFieldAttributeFormula).ToList()
                    ApplyFormula(pair.Key)
                Next
                _changed = False
            Finally
                _calculating = False
            End Try
        End Sub

        ' Tasks ordered so that every predecessor comes before its successors; tasks in a loop follow in ID order.
        Private Function TopologicalOrder(leaves As List(Of Task)) As List(Of Task)
            Dim members = New HashSet(Of Task)(leaves)
            Dim links = _links.Where(Function(l) members.Contains(l.From) AndAlso members.Contains(l.To)).ToList()
            Dim waiting = leaves.ToDictionary(Function(t) t, Function(t) 0)
            For Each l In links
                waiting(l.To) += 1
            Next
            Dim successors = links.ToLookup(Function(l) l.From, Function(l) l.To)
            Dim result As New List(Of Task)
            Dim done As New HashSet(Of Task)
            Dim ready As New Queue(Of Task)(leaves.Where(Function(t) waiting(t) = 0))
            While done.Count < leaves.Count
                If ready.Count = 0 Then ready.Enqueue(leaves.First(Function(x) Not done.Contains(x)))
                Dim t = ready.Dequeue()
                If Not done.Add(t) Then Continue While
                result.Add(t)
                For Each n In successors(t)
                    waiting(n) -= 1
                    If waiting(n) = 0 AndAlso Not done.Contains(n) Then ready.Enqueue(n)
                Next
            End While
            Return result
        End Function

        ''' <summary>Fills a custom field from its formula: "[Field]" references, "text" and number literals joined by &amp;.</summary>
        Friend Sub ApplyFormula(id As Integer)
            Dim def = CustomFieldDef(id)
            Dim kind = Fields.KindOf(id)
            Dim all = _tasks.Where(Function(t) t IsNot Nothing).ToList()
            For Each t In all.Where(Function(x) Not x.IsSummary)
                t._values(id) = ConvertFormulaResult(EvaluateFormula(def.Formula, t), kind)
            Next
            For Each s In all.Where(Function(x) x.IsSummary).OrderByDescending(Function(x) x._outlineLevel)
                Select Case def.SummaryCalc
                    Case PjSummaryCalc.pjCalcFormula
                        s._values(id) = ConvertFormulaResult(EvaluateFormula(def.Formula, s), kind)
                    Case PjSummaryCalc.pjCalcRollupMin, PjSummaryCalc.pjCalcRollupMax, PjSummaryCalc.pjCalcRollupSum
                        Dim values = s.ChildList().Select(Function(k) k.FieldValue(id)).Where(Function(v) v IsNot Nothing).ToList()
                        If values.Count = 0 Then
                            s._values(id) = Fields.EmptyValue(kind)
                        ElseIf def.SummaryCalc = PjSummaryCalc.pjCalcRollupSum Then
                            s._values(id) = values.Sum(Function(v) CDbl(v))
                        ElseIf kind = FieldKind.DateValue Then
                            s._values(id) = If(def.SummaryCalc = PjSummaryCalc.pjCalcRollupMin, values.Min(Function(v) CDate(v)), values.Max(Function(v) CDate(v)))
                        ElseIf kind = FieldKind.Flag Then
                            s._values(id) = If(def.SummaryCalc = PjSummaryCalc.pjCalcRollupMin, values.All(Function(v) CBool(v)), values.Any(Function(v) CBool(v)))
                        ElseIf kind = FieldKind.Text Then
                            Dim texts = values.Select(Function(v) CStr(v)).OrderBy(Function(v) v, StringComparer.OrdinalIgnoreCase)
                            s._values(id) = If(def.SummaryCalc = PjSummaryCalc.pjCalcRollupMin, texts.First(), texts.Last())
                        Else
                            s._values(id) = If(def.SummaryCalc = PjSummaryCalc.pjCalcRollupMin, values.Min(Function(v) CDbl(v)), values.Max(Function(v) CDbl(v)))
                        End If
                End Select
            Next
        End Sub

        Private Function EvaluateFormula(formula As String, t As Task) As Object
            Dim parts As New List(Of Object)
            ' The stub's formula language accepts only field references in brackets, quoted text
            ' and unsigned numbers, joined by &. Project's formulas also allow arithmetic and
            ' comparison operators and functions such as IIf, and any such formula throws "cannot
            ' be read" here.
            Dim m = System.Text.RegularExpressions.Regex.Matches(If(formula, "").Trim(), "\s*(\[[^\]]*\]|""(?:[^""]|"""")*""|[0-9]+(?:\.[0-9]+)?)\s*(&|$)")
            Dim consumed = 0
            For Each part As System.Text.RegularExpressions.Match In m
                If part.Index <> consumed OrElse part.Length = 0 Then Exit For
                consumed += part.Length
                Dim token = part.Groups(1).Value
                If token.StartsWith("[") Then
                    Dim fieldId = FieldIdOf(token.Substring(1, token.Length - 2))
                    If fieldId < 0 Then Throw New ArgumentException("The formula names an unknown field: " & token)
                    parts.Add(t.FieldValue(fieldId))
                ElseIf token.StartsWith("""") Then
                    parts.Add(token.Substring(1, token.Length - 2).Replace("""""", """"))
                Else
                    parts.Add(Double.Parse(token, Globalization.CultureInfo.InvariantCulture))
                End If
            Next
            If consumed <> If(formula, "").Trim().Length OrElse parts.Count = 0 Then
                Throw New ArgumentException("The formula cannot be read: " & formula)
            End If
            If parts.Count = 1 Then Return parts(0)
            Return String.Concat(parts.Select(Function(p) If(TypeOf p Is Date, Fields.FormatDate(p, _app.DefaultDateFormat), If(p Is Nothing, "", CStr(p)))))
        End Function

        Private Function ConvertFormulaResult(value As Object, kind As FieldKind) As Object
            Select Case kind
                Case FieldKind.DateValue
                    If TypeOf value Is Date Then Return value
                    Return Fields.ToFieldValue(value, kind, HoursPerDay)
                Case FieldKind.Text
                    Return If(TypeOf value Is Date, Fields.FormatDate(value, _app.DefaultDateFormat), If(value Is Nothing, "", CStr(value)))
                Case FieldKind.Flag
                    If TypeOf value Is Boolean Then Return value
                    Return Fields.ToFieldValue(value, kind, HoursPerDay)
                Case Else
                    If TypeOf value Is Double Then Return value
                    If value Is Nothing OrElse CStr(value) = "" Then Return 0.0
                    Return Fields.ToFieldValue(value, kind, HoursPerDay)
            End Select
        End Function

#End Region

#Region "Filters and the sheet view"

        Friend Shared Function IsAllTasks(filterName As String) As Boolean
            Return String.Equals(filterName, "All Tasks", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The name of the filter applied to the sheet.</summary>
        Public ReadOnly Property CurrentFilter As String
            Get
                Return _currentFilter
            End Get
        End Property

        Friend Sub ApplyFilter(filterName As String)
            If Not IsAllTasks(filterName) AndAlso Not _filters.ContainsKey(filterName) Then
                Throw New ArgumentException("There is no filter named " & filterName & ".")
            End If
            _currentFilter = If(IsAllTasks(filterName), "All Tasks", _filters(filterName).Name)
            RefreshRows()
        End Sub

        Friend Sub SortRows(keys As List(Of KeyValuePair(Of Integer, Boolean)), outline As Boolean, renumber As Boolean)
            _sortKeys = keys
            _sortOutline = outline
            If renumber AndAlso outline Then
                Dim ordered = OrderedTasks()
                Dim blanks = _tasks.Where(Function(t) t Is Nothing).ToList()
                _tasks.Clear()
                _tasks.AddRange(ordered)
                _tasks.AddRange(blanks)
            End If
            RefreshRows()
        End Sub

        Friend Sub ShowAllSubtasks()
            For Each t In _tasks.Where(Function(x) x IsNot Nothing)
                t._collapsed = False
            Next
            RefreshRows()
        End Sub

        ' Tasks in sheet order before filtering: ID order, or the current sort (within each outline level when Outline).
        Private Function OrderedTasks() As List(Of Task)
            If _sortKeys Is Nothing Then Return _tasks.ToList()
            Dim byKeys = Generic.Comparer(Of Task).Create(AddressOf CompareBySortKeys)
            If Not _sortOutline Then
                Dim sorted = _tasks.Where(Function(t) t IsNot Nothing).ToList()
                StableSort(sorted, byKeys)
                Return sorted
            End If
            Dim result As New List(Of Task)
            AppendSorted(_summaryTask, byKeys, result)
            Return result
        End Function

        Private Sub AppendSorted(parentTask As Task, comparer As IComparer(Of Task), result As List(Of Task))
            Dim kids = parentTask.ChildList()
            StableSort(kids, comparer)
            For Each k In kids
                result.Add(k)
                AppendSorted(k, comparer, result)
            Next
        End Sub

        Private Shared Sub StableSort(items As List(Of Task), comparer As IComparer(Of Task))
            Dim sorted = items.Select(Function(t, i) New KeyValuePair(Of Task, Integer)(t, i)).ToList()
            sorted.Sort(Function(a, b)
                            Dim c = comparer.Compare(a.Key, b.Key)
                            Return If(c <> 0, c, a.Value.CompareTo(b.Value))
                        End Function)
            items.Clear()
            items.AddRange(sorted.Select(Function(p) p.Key))
        End Sub

        Private Function CompareBySortKeys(a As Task, b As Task) As Integer
            For Each sortKey In _sortKeys
                Dim va = a.FieldValue(sortKey.Key), vb = b.FieldValue(sortKey.Key)
                Dim c As Integer
                If va Is Nothing OrElse vb Is Nothing Then
                    c = If(va Is Nothing, If(vb Is Nothing, 0, 1), -1)
                ElseIf TypeOf va Is Date Then
                    c = CDate(va).CompareTo(CDate(vb))
                ElseIf TypeOf va Is Double Then
                    c = CDbl(va).CompareTo(CDbl(vb))
                ElseIf TypeOf va Is Boolean Then
                    c = CBool(vb).CompareTo(CBool(va))
                Else
                    c = String.Compare(CStr(va), CStr(vb), StringComparison.OrdinalIgnoreCase)
                End If
                If c <> 0 Then Return If(sortKey.Value, c, -c)
            Next
            Return 0
        End Function

        ''' <summary>Works out the rows shown: current sort, then the current filter, then collapsed outlines.</summary>
        Friend Sub RefreshRows()
            Dim ordered = OrderedTasks()
            Dim shown As HashSet(Of Task)
            Dim allTasks = IsAllTasks(_currentFilter)
            If allTasks Then
                shown = New HashSet(Of Task)(ordered.Where(Function(t) t IsNot Nothing))
            Else
                Dim filter = _filters(_currentFilter)
                shown = New HashSet(Of Task)(ordered.Where(Function(t) t IsNot Nothing AndAlso Matches(filter, t)))
                If filter.ShowSummaryTasks Then
                    For Each t In shown.ToList()
                        Dim p = t.OutlineParent
                        While p IsNot Nothing AndAlso Not p.IsProjectSummary
                            shown.Add(p)
                            p = p.OutlineParent
                        End While
                    Next
                End If
            End If
            _rows = New List(Of Task)
            For Each t In ordered
                If t Is Nothing Then
                    If allTasks Then _rows.Add(Nothing)
                    Continue For
                End If
                If Not shown.Contains(t) Then Continue For
                Dim hidden = False
                Dim p = t.OutlineParent
                While p IsNot Nothing AndAlso Not p.IsProjectSummary
                    If p._collapsed AndAlso shown.Contains(p) Then hidden = True
                    p = p.OutlineParent
                End While
                If Not hidden Then _rows.Add(t)
            Next
            SelectRows(1, 1)
        End Sub

        Private Function Matches(filter As FilterDefinition, t As Task) As Boolean
            Dim result As Boolean? = Nothing
            Dim pendingOperation As String = "And"
            Dim group As Boolean? = Nothing
            For Each c In filter.Criteria
                If String.IsNullOrEmpty(c.FieldName) Then Continue For
                Dim value = TestCriterion(t, c.FieldName, c.Test, c.Value, False)
                If group Is Nothing Then
                    group = value
                ElseIf c.Parenthesis Then
                    result = Combine(result, group.Value, pendingOperation)
                    pendingOperation = c.Operation
                    group = value
                Else
                    group = Combine(group, value, c.Operation)
                End If
            Next
            If group Is Nothing Then Return True
            Return Combine(result, group.Value, pendingOperation)
        End Function

        Private Shared Function Combine(left As Boolean?, right As Boolean, operation As String) As Boolean
            If left Is Nothing Then Return right
            If String.Equals(operation, "Or", StringComparison.OrdinalIgnoreCase) Then Return left.Value OrElse right
            Return left.Value AndAlso right
        End Function

        Friend Function TestCriterion(t As Task, fieldName As String, test As String, value As Object, matchCase As Boolean) As Boolean
            Dim id = FieldIdOf(fieldName)
            If id < 0 Then Throw New ArgumentException("There is no field named " & fieldName & ".")
            Dim kind = Fields.KindOf(id)
            If id = PjField.pjTaskConstraintType Then kind = FieldKind.Text
            Return Fields.TestValue(t.FieldValue(id), t.GetField(CType(id, PjField)), kind, test, value, matchCase, HoursPerDay)
        End Function

        ''' <summary>The rows shown in the sheet (Nothing for a blank row).</summary>
        Friend Function Rows() As List(Of Task)
            If _rows Is Nothing Then RefreshRows()
            Return _rows
        End Function

        ''' <summary>Selects rows first..last (1-based, clipped to the sheet) and makes the first the active row.</summary>
        Friend Sub SelectRows(first As Integer, last As Integer)
            Dim count = _rows.Count
            _selection = New List(Of Task)
            If count = 0 Then
                _activeRow = 0
                Return
            End If
            first = Math.Max(1, Math.Min(first, count))
            last = Math.Max(first, Math.Min(last, count))
            _activeRow = first
            For i = first To last
                _selection.Add(_rows(i - 1))
            Next
        End Sub

        Friend ReadOnly Property ActiveRow As Integer
            Get
                Rows()
                Return _activeRow
            End Get
        End Property

        Friend ReadOnly Property SelectedTasks As List(Of Task)
            Get
                Rows()
                Return _selection
            End Get
        End Property

#End Region

    End Class

    ''' <summary>The open projects.</summary>
    Public Class Projects
        Implements IEnumerable

        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _app._projects.Count
            End Get
        End Property

        ''' <summary>A project by position (1-based), name or full path.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Project
            Get
                If TypeOf Index Is String Then
                    Dim found = _app._projects.FirstOrDefault(Function(p) String.Equals(p.FullName, CStr(Index), StringComparison.OrdinalIgnoreCase) OrElse
                                                                          String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("There is no open project named " & CStr(Index) & ".")
                    Return found
                End If
                Return _app._projects(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Creates a new empty project and makes it the active project.</summary>
        Public Function Add() As Project
            ' Takes no arguments, unlike Project's Projects.Add, which accepts optional
            ' DisplayProjectInfo, Template and FileNewDialog arguments. No template can be applied
            ' here, and the new project always starts empty with the next ProjectN name.
            _app._projectCount += 1
            Dim p As New Project(_app, "Project" & _app._projectCount)
            _app._projects.Add(p)
            _app._activeProject = p
            Return p
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _app._projects.ToList().GetEnumerator()
        End Function
    End Class

End Namespace

Imports System.Globalization
Imports System.IO
Imports Xunit
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.Model
Imports ScheduleAssistant.MVVM.ViewModel
Imports Excel = Microsoft.Office.Interop.Excel
Imports MSProject = Microsoft.Office.Interop.MSProject

''' <summary>
''' Schedule Reports where Mono can run it: the workbook steps of ReportsModel.RunReports through
''' ExcelReportHelper against the Excel stand-in, the look-ahead intervals, the reporting calendar
''' and CEI trend data the reports save and read, and the Dashboard and Slipped Tasks rows.
''' ReportsModel, the report classes and ReportsSettings (whose known types are the reports) keep
''' the window, so they are not run here.
''' </summary>
Public Class ReportsTests

    Private Shared Function NewTempFolder() As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    End Function

    <Fact>
    Public Sub ARunWritesEachReportIntoTheBookOnItsOwnThreadAndThenTheCoverSheet()
        Dim excel As New Excel.Application()
        Dim book = excel.Workbooks.Add()
        Dim cover As Excel.Worksheet = book.Sheets(1)
        cover.Name = "Cover Sheet"
        Dim slipped As Excel.Worksheet = book.Sheets.Add(After:=cover)
        slipped.Name = "Slipped Tasks"
        book.Names.Add("ProjectFileName", "='Cover Sheet'!$B$2")
        book.Names.Add("CalendarMonth", "='Cover Sheet'!$B$4")
        Dim helper As New ExcelReportHelper("Schedule Report Template.xlsx") With {.ExcelApp = excel, .TargetBook = book}
        Dim progress As New List(Of String)

        ' As ReportsModel.RunReports runs each report, then fills the cover sheet; this template has
        ' no CalendarStartDate or CalendarFinishDate, so those are left out.
        helper.RunReportMethod(Sub(target, report)
                                   target.Sheets("Slipped Tasks").Range("A2").Value = "Pour Footings"
                                   report("Slipped Tasks - Writing the report...", True)
                               End Sub,
                               Sub(status, increment) progress.Add(status))
        helper.AddCoverSheet(New CoverSheetData With {.ProjectFileName = "Plant.mpp", .CalendarMonth = "202403", .CalendarStart = #3/1/2024#})

        Assert.Equal({"Pour Footings", "Plant.mpp", "202403"},
                     {CStr(slipped.Range("A2").Value), CStr(cover.Range("B2").Value), CStr(cover.Range("B4").Value)})
        Assert.Equal({"Slipped Tasks - Writing the report..."}, progress)
    End Sub

    <Fact>
    Public Sub AReportThatFailsOnItsThreadFailsTheRunThatCalledIt()
        Dim helper As New ExcelReportHelper("Schedule Report Template.xlsx") With {.TargetBook = New Excel.Application().Workbooks.Add()}

        Dim failure = Assert.Throws(Of InvalidOperationException)(
            Sub() helper.RunReportMethod(Sub(target, report) Throw New InvalidOperationException("no Slipped Tasks table"),
                                         Sub(status, increment)
                                         End Sub))

        Assert.Equal("no Slipped Tasks table", failure.Message)
    End Sub

    <Fact>
    Public Sub ADashboardWithoutAnExclusionFieldKeepsEveryTaskAndBinsOnlyTheLiveOnes()
        Dim project = New MSProject.Application().Projects.Add()
        Dim live = project.Tasks.Add("Pour Footings")
        Dim finished = project.Tasks.Add("Survey Site")
        finished.ActualFinish = #3/1/2024 5:00:00 PM#

        ' As ReportsModel reads the tasks with the profile's exclusion field, here "Not Applicable"
        ' (-1), and DashboardReport.SetReportData drops the excluded ones and builds each row.
        Dim tasks = {live, finished}.Select(Function(t) ReportTaskData.GetBaseFromProject(t, -1)).ToList()
        Dim rows = tasks.Where(Function(t) Not t.ExcludeFieldValue.Contains("{SLT}")).Select(Function(t) New DashboardTaskData().CreateFromBase(t)).ToList()
        rows.ForEach(Sub(row) row.SetAdditionalProperties(project))

        Assert.Equal({"0d", ""}, rows.Select(Function(row) row.SlackBinText))
    End Sub

    <Theory>
    <InlineData(60, Nothing)>
    <InlineData(75, "Est%=60 | %CAM=75 | Dur=1 day | Rem=0.4 days")>
    Public Sub ASlippedTaskIsAtRiskOnlyWhenItsCamPercentIsOffByMoreThanTheThreshold(camPercent As Integer, atRisk As String)
        Dim project = New MSProject.Application().Projects.Add()
        Dim task = project.Tasks.Add("Pour Footings")
        task.BaselineStart = #3/1/2024 8:00:00 AM#
        task.BaselineFinish = #3/1/2024 5:00:00 PM#
        task.PercentComplete = 60
        task.SetField(MSProject.PjField.pjTaskNumber1, camPercent)

        ' As SlippedTasksReport.SetReportData builds each slip, with a risk threshold of 10.
        Dim slip = SlipTaskData.CreateFromBase(ReportTaskData.GetBaseFromProject(task))
        slip.SetAdditionalProperties(project, MSProject.PjField.pjTaskNumber1, 10, 5, 10)

        Assert.Equal(atRisk, slip.TaskAtRiskText)
    End Sub

    <Theory>
    <InlineData("2024-03-08T17:00:00", "2024-03-22")>
    <InlineData("NA", "2000-01-01")>
    Public Sub ALookAheadIntervalEndsItsElapsedDaysAfterTheStatusDateOrKeepsItsEndWithoutOne(projectStatusDate As String, endDate As String)
        ' Project's StatusDate is a Date, or the text "NA" when the project has none.
        Dim statusDate As Object = If(projectStatusDate = "NA", projectStatusDate, CObj(Date.Parse(projectStatusDate, CultureInfo.InvariantCulture)))
        Dim interval As New ReportsViewModel.LookAheadInterval With {.Name = "2 weeks", .Duration = 2, .DurationUom = "weeks", .ElapsedDays = 14, .EndDate = #1/1/2000#}

        interval.CalculateEndDate(statusDate)

        Assert.Equal(Date.Parse(endDate, CultureInfo.InvariantCulture), interval.EndDate)
    End Sub

    <Fact>
    Public Sub ACeiPeriodSavedUnderItsCalendarPeriodIsReadBackByTheNextPeriodsReport()
        Dim root = NewTempFolder()
        Try
            ' The reporting calendar (7.xml) gives the period of the status date, inclusive of its last day.
            Dim calendarFile As New FileInfo(Path.Combine(root, "7.xml"))
            Dim calendar As New CalendarMgmtViewModel.CalendarSettings With {.CalendarMonthly = New List(Of CalendarMgmtViewModel.CalendarDataMonthly) From {
                New CalendarMgmtViewModel.CalendarDataMonthly With {.YYYYMM = 202403, .Start = #2/26/2024#, .Finish = #3/31/2024#},
                New CalendarMgmtViewModel.CalendarDataMonthly With {.YYYYMM = 202404, .Start = #4/1/2024#, .Finish = #4/28/2024#}}}
            calendar.Save(calendarFile)
            calendar = CType(New CalendarMgmtViewModel.CalendarSettings().Read(calendarFile), CalendarMgmtViewModel.CalendarSettings)
            Dim period = calendar.GetMonthlyDataFromDate(#3/31/2024 5:00:00 PM#).ReportPeriod

            ' As CeiReport saves the period's trend as <CEI folder>\<period>.xml and the next
            ' period's report reads the earlier one back.
            Dim trendFile As New FileInfo(Path.Combine(root, "CEI", period & ".xml"))
            Dim saved As New CeiTrendData(period) With {.Count = 8, .Hit = 6, .Miss = 2, .Index = 0.75F, .Selected = True}
            saved.Save(trendFile)
            Dim earlier = CType(New CeiTrendData(period).Read(trendFile), CeiTrendData)

            Assert.True(New TrendData With {.Period = period}.SortKey < New TrendData With {.Period = "202404"}.SortKey)
            Assert.Equal({"202403", "Mar-2024"}, {earlier.ReportPeriod, earlier.ReportPeriodDisplay})
            Assert.Equal({8, 6, 2}, {earlier.Count, earlier.Hit, earlier.Miss})
            Assert.Equal(0.75F, earlier.Index)
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Theory>
    <InlineData("202403-W1", 20240301)>
    <InlineData("202403-W12", 20240312)>
    <InlineData("202403", 20240399)>
    <InlineData("NA", 0)>
    Public Sub TrendPeriodsSortWeeksBeforeTheirMonth(period As String, sortKey As Long)
        Assert.Equal(sortKey, New TrendData With {.Period = period}.SortKey)
    End Sub

    <Theory>
    <InlineData("202403", "Mar-2024")>
    <InlineData("202403-W2", "Mar-2024 Week 2")>
    <InlineData("2024", Nothing)>
    Public Sub ATrendPeriodIsShownAsItsMonthAndWeek(period As String, display As String)
        Assert.Equal(display, New CeiTrendData(period).ReportPeriodDisplay)
    End Sub

End Class

' Models the Cei data as per-period trend rows that are serialized through data contracts, plus
' detail task lists that stay out of serialization. Detail rows are built in two steps:
' CreateFromBase copies the shared task fields from a ReportTaskData, then SetAdditionalProperties
' finds the matching project task by unique ID to fill custom columns. CeiTrendData holds the
' counts and index for one report period and exposes fixed index thresholds as shared values.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports ScheduleAssistant.Core
Imports MSProj = Microsoft.Office.Interop.MSProject

Namespace MVVM.Model

    ''' <summary>
    ''' Extends ReportTaskData to add the date fields used by the CeiDetailsViewModel class.
    ''' </summary>
    Public Class CeiDetailData
        Inherits ReportTaskData

        ''' <summary>
        ''' CreateFromBase leaves both of these Nothing, and nothing in this class sets them.
        ''' </summary>
        Public Property PriorFileStart As Date?
        Public Property PriorFileFinish As Date?


        ''' <summary>
        ''' Copies the shared task fields into a new detail row. PercentComplete and the two
        ''' prior-file dates are not copied, so they keep their defaults.
        ''' </summary>
        Public Shared Function CreateFromBase(ByVal [base] As ReportTaskData) As CeiDetailData
            Return New CeiDetailData() With {.UID = [base].UID, .ID = [base].ID, .Name = [base].Name, .BaselineStart = [base].BaselineStart, .BaselineFinish = [base].BaselineFinish, .Start = [base].Start, .Finish = [base].Finish, .ActualStart = [base].ActualStart, .ActualFinish = [base].ActualFinish, .Duration = [base].Duration, .TotalSlack = [base].TotalSlack, .DurationDisplay = [base].DurationDisplay, .TotalSlackDisplay = [base].TotalSlackDisplay, .Summary = [base].Summary, .OutlineChildren = [base].OutlineChildren, .CustomValues = [base].CustomValues, .OutlineLevel = [base].OutlineLevel}
        End Function


        ''' <summary>
        ''' Sets extra properties that aren't needed for the report tasks.  Call after creating the CeiDetailData objects via CreateFromBase()
        ''' </summary>
        ''' <param name="project"></param>
        ''' <param name="customCols"></param>
        Public Sub SetAdditionalProperties(ByVal project As MSProj.Project,
                                           ByVal customCols As List(Of ProjFieldData))

            'set custom fields
            Dim projTask As MSProj.Task

            ' A failed lookup is caught and turned into Nothing instead of ending the call, so
            ' SetCustomColumnData is reached for every row, even when its task cannot be read.
            Try
                projTask = project.Tasks.UniqueID(UID)
            Catch pEx As Exception
                projTask = Nothing
            End Try

            SetCustomColumnData(projTask, customCols)

        End Sub

    End Class

    <DataContract(Name:="CeiTrendData")>
    Public Class CeiTrendData
        Inherits ReportPeriodData

        ''' <summary>
        ''' Fixed index thresholds, ordered from green at 1.0 down to red at 0.7.
        ''' </summary>
        Private Const THRESH_GREEN As Double = 1.0
        Private Const THRESH_YELLOW As Double = 0.8
        Private Const THRESH_RED As Double = 0.7

        ''' <summary>
        ''' Name sets the element name and Order sets the element order in the serialized contract,
        ''' so renaming a property leaves stored data readable.
        ''' </summary>
        <DataMember(Name:="Count", Order:=1)>
        Public Property Count As Integer?

        <DataMember(Name:="Hit", Order:=2)>
        Public Property Hit As Integer?

        <DataMember(Name:="Miss", Order:=3)>
        Public Property Miss As Integer?

        <DataMember(Name:="Index", Order:=4)>
        Public Property Index As Single?

        <DataMember(Name:="Forecast", Order:=5)>
        Public Property Forecast As Integer?

        <DataMember(Name:="EarlyFinishCount", Order:=6)>
        Public Property EarlyFinishCount As Integer?

        <DataMember(Name:="PriorStatusDate", Order:=7)>
        Public Property PriorStatusDate As Date?

        <DataMember(Name:="CurrentStatusDate", Order:=8)>
        Public Property CurrentStatusDate As Date?

        <DataMember(Name:="Selected", Order:=9)>
        Public Property Selected As Boolean


        <IgnoreDataMember>
        Public Shared ReadOnly Property GreenThreshold As Single
            Get
                ' CSng converts the Double constant to Single, the type of Index. 0.8 and 0.7 have
                ' no exact binary form, so the Single result differs slightly from the Double.
                Return CSng(THRESH_GREEN)
            End Get
        End Property

        <IgnoreDataMember>
        Public Shared ReadOnly Property YellowThreshold As Single
            Get
                Return CSng(THRESH_YELLOW)
            End Get
        End Property

        <IgnoreDataMember>
        Public Shared ReadOnly Property RedThreshold As Single
            Get
                Return CSng(THRESH_RED)
            End Get
        End Property

        ''' <summary>
        ''' The report period text goes straight to the ReportPeriodData base, and every other
        ''' property starts as Nothing or False.
        ''' </summary>
        Public Sub New(ByVal reportPeriod As String)
            MyBase.New(reportPeriod)
        End Sub

    End Class


    <DataContract(Name:="CeiData")>
    Public Class CeiData
        Inherits SettingsBase

        <DataMember(Name:="Trend", Order:=1)>
        Public Property Trend As List(Of CeiTrendData)


        ''' <summary>
        ''' Both detail lists are marked IgnoreDataMember, so only Trend is written when CeiData is
        ''' serialized.
        ''' </summary>
        <IgnoreDataMember>
        Public Property CurrDetail As List(Of CeiDetailData)


        <IgnoreDataMember>
        Public Property NextDetail As List(Of ReportTaskData)

    End Class

End Namespace

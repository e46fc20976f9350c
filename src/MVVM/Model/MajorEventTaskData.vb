Imports System.Runtime.Serialization

Namespace MVVM.Model

    ''' <summary>
    ''' Lightly extends the base ReportTaskData class by adding two string properties for the major event name and field value.
    ''' </summary>
    <DataContract(Name:="MajorEventTaskData")>
    Public Class MajorEventTaskData
        Inherits ReportTaskData

        <DataMember(Name:="MajorEvent", Order:=1)>
        Public Property MajorEvent As String


        ''' <summary>
        ''' This is a non-nullable Date and is filled from the base Finish.
        ''' </summary>
        <DataMember(Name:="CurrentFileFinish", Order:=2)>
        Public Property CurrentFileFinish As Date


        ''' <summary>
        ''' Unlike the other report types, only identity, finish, slack and ExcludeFieldValue are
        ''' copied. Baseline and actual dates, durations and custom values stay unset.
        ''' </summary>
        Public Shared Function CreateFromBase(ByVal [base] As ReportTaskData, ByVal majorEvent As String) As MajorEventTaskData
            Return New MajorEventTaskData() With {.UID = [base].UID, .ID = [base].ID, .Name = [base].Name, .MajorEvent = majorEvent, .CurrentFileFinish = [base].Finish, .TotalSlack = [base].TotalSlack, .TotalSlackDisplay = [base].TotalSlackDisplay, .ExcludeFieldValue = [base].ExcludeFieldValue}
        End Function

    End Class


    ''' <summary>
    ''' A class for storing <see cref="MajorEventTaskData"/> objects for each selected Major Event field.
    ''' </summary>
    <DataContract(Name:="MajorEventSummaryData")>
    Public Class MajorEventSummaryData
        Inherits Core.SettingsBase

        ''' <summary>
        ''' Both the task list and the selection flag are saved with the report settings.
        ''' </summary>
        <DataMember(Name:="MajorEvents", Order:=1)>
        Public Property MajorEvents As List(Of MajorEventTaskData)


        <DataMember(Name:="Selected", Order:=2)>
        Public Property Selected As Boolean

    End Class

End Namespace

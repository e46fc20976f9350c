' Holds the dashboard report's output as a data contract: lists of the top worst and best major
' events, dashboard data for every task, the source project, project durations, four nullable
' Single values named CEI, BEI, HTI and CPLI, and start, status and finish text. The constructor
' stores the project and creates the three lists empty, so callers can add to them at once. Every
' other member stays at its default until a caller sets it.
Imports System.Runtime.Serialization
Imports Microsoft.Office.Interop.MSProject

Namespace MVVM.Model

    ''' <summary>
    ''' Dashboard report output.
    ''' </summary>
    <DataContract(Name:="DashboardData")>
    Public Class DashboardData
        Implements IExtensibleDataObject

        ''' <summary>
        ''' Orders 1 to 13 fix the member sequence in serialized output, and the Name arguments keep
        ''' serialized names stable even if a property is renamed.
        ''' </summary>
        <DataMember(Name:="TopWorstMajorEvents", Order:=1)>
        Public Property TopWorstMajorEvents As List(Of ReportTaskData)
        <DataMember(Name:="TopBestMajorEvents", Order:=2)>
        Public Property TopBestMajorEvents As List(Of ReportTaskData)
        <DataMember(Name:="AllTasks", Order:=3)>
        Public Property AllTasks As List(Of DashboardTaskData)
        <DataMember(Name:="ThisProject", Order:=4)>
        Public Property ThisProject As Project
        <DataMember(Name:="ActualProjectDuration", Order:=5)>
        Public Property ActualProjectDuration As Long
        <DataMember(Name:="RemainingProjectDuration", Order:=6)>
        Public Property RemainingProjectDuration As Long
        <DataMember(Name:="CEI", Order:=7)>
        Public Property CEI As Single?
        <DataMember(Name:="BEI", Order:=8)>
        Public Property BEI As Single?
        <DataMember(Name:="HTI", Order:=9)>
        Public Property HTI As Single?
        <DataMember(Name:="CPLI", Order:=10)>
        Public Property CPLI As Single?
        <DataMember(Name:="ProjectStart", Order:=11)>
        Public Property ProjectStart As String
        <DataMember(Name:="ProjectStatus", Order:=12)>
        Public Property ProjectStatus As String
        <DataMember(Name:="ProjectFinish", Order:=13)>
        Public Property ProjectFinish As String
        ''' <summary>
        ''' Receives any incoming members this contract does not know, so they survive a
        ''' read-then-write round trip.
        ''' </summary>
        Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData

        Public Sub New(thisProject As Project)
            Me.ThisProject = thisProject
            Me.TopWorstMajorEvents = New List(Of ReportTaskData)
            Me.TopBestMajorEvents = New List(Of ReportTaskData)
            Me.AllTasks = New List(Of DashboardTaskData)()
        End Sub

    End Class

End Namespace

' Base for serialisable settings that carry a report period code and a readable label built from
' it once, in the constructor. Both values are data contract members, written in the order
' ReportPeriod, then ReportPeriodDisplay.
Imports System.Runtime.Serialization
Imports ScheduleAssistant.Core

Namespace MVVM.Model

    <DataContract(Name:="ReportPeriodData")>
    Public MustInherit Class ReportPeriodData
        Inherits SettingsBase

        Private _ReportPeriod As String
        Private _ReportPeriodDisplay As String

        <DataMember(Name:="ReportPeriod", Order:=1)>
        Public Property ReportPeriod() As String
            Get
                Return Me._ReportPeriod
            End Get
            Set(ByVal value As String)
                Me._ReportPeriod = value
            End Set
        End Property

        <DataMember(Name:="ReportPeriodDisplay", Order:=2)>
        Public Property ReportPeriodDisplay() As String
            Get
                Return Me._ReportPeriodDisplay
            End Get
            Set(ByVal value As String)
                Me._ReportPeriodDisplay = value
            End Set
        End Property

        ''' <summary>
        ''' reportPeriod must not be Nothing, because its Length is read. Six characters are read as
        ''' yyyyMM: 202403 becomes 03/1/2024 and, under a month-first culture, Mar-2024.
        ''' </summary>
        Public Sub New(ByVal reportPeriod As String)
            Me.ReportPeriod = reportPeriod

            Dim oTempDate As DateTime
            If reportPeriod.Length = 6 Then
                If DateTime.TryParse(reportPeriod.Substring(4, 2) + "/1/" + reportPeriod.Substring(0, 4), oTempDate) Then
                    Me.ReportPeriodDisplay = String.Format("{0:MMM-yyyy}", oTempDate)
                End If
            ElseIf reportPeriod.Length > 6 Then
                ' Longer codes get a label only when they contain -W, and the month is still taken
                ' from characters 4 and 5: 202403-W2 gives Mar-2024 Week 2. Any other length, or a
                ' failed parse, leaves ReportPeriodDisplay unset.
                If reportPeriod.IndexOf("-W") > -1 Then

                    If DateTime.TryParse(reportPeriod.Substring(4, 2) + "/1/" + reportPeriod.Substring(0, 4), oTempDate) Then
                        Me.ReportPeriodDisplay = String.Format("{0:MMM-yyyy}", oTempDate) + " Week " + reportPeriod.Substring(reportPeriod.IndexOf("-W") + 2)
                    End If
                End If
            End If

        End Sub
    End Class
End Namespace

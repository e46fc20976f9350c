' Declares a private structure nested in InspectScheduleModel that holds an ID with ConstType,
' ConstDate and Deadline values, usable only inside this class.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.WindowsAPICodePack.Shell
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.ViewModel
Imports ScheduleAssistant.Resources
Imports ScheduleAssistant.Single_Instance
Imports System.IO.Compression
Imports System.Windows.Threading

Namespace MVVM.Model
    Partial Public Class InspectScheduleModel

        Private Structure Milestone
            Dim ID As Long
            Dim ConstType As Integer
            ''' <summary>
            ''' Object-typed, so ConstDate and Deadline can hold Nothing or any value without
            ''' conversion.
            ''' </summary>
            Dim ConstDate As Object
            Dim Deadline As Object
        End Structure

    End Class
End Namespace

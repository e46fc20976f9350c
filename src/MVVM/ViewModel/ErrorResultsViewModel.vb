Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Controls
Imports ScheduleAssistant.Core
Imports ScheduleAssistant.MVVM.View
Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.Timers

Namespace MVVM.ViewModel
Public Class ErrorResultsViewModel
  Inherits ObservableObject
  Private _displayData As ObservableCollection(Of Object)
  Private _okButtonText As String
  Private _cancelButtonText As String
  Private _messageText As String
  Private _copyButtonText As String
  Private WithEvents _copyTextTimer As Timers.Timer
  Const DEFAULTCOPYTEXT As String = "Copy to Clipboard"
  Public Property ViewWindow As ErrorResultsView
  Public Property OkCommand As RelayCommand
  Public Property CancelCommand As RelayCommand
  Public Property CopyCommand As RelayCommand
  Public Property DisplayData As ObservableCollection(Of Object)
    Get
      Return _displayData
    End Get
    Set(value As ObservableCollection(Of Object))
      _displayData = value
      OnPropertyChanged("DisplayData")
    End Set
  End Property
  Public Property OkButtonText As String
    Get
      Return _okButtonText
    End Get
    Set(value As String)
      _okButtonText = value
      OnPropertyChanged("OkButtonText")
    End Set
  End Property
  Public Property CancelButtonText As String
    Get
      Return _cancelButtonText
    End Get
    Set(value As String)
      _cancelButtonText = value
      OnPropertyChanged("CancelButtonText")
    End Set
  End Property
  Public Property MessageText As String
    Get
      Return _messageText
    End Get
    Set(value As String)
      _messageText = value
      OnPropertyChanged("MessageText")
    End Set
  End Property
  Public Property CopyButtonText As String
    Get
      Return _copyButtonText
    End Get
    Set(value As String)
      _copyButtonText = value
      OnPropertyChanged("CopyButtonText")
    End Set
  End Property
  Public Sub New(ByVal message As String, ByVal displayData As List(Of Object), ByVal okButtonText As String, ByVal cancelButtonText As String, ByVal viewWindow As ErrorResultsView)
    Me.MessageText = message
    Me.DisplayData = New ObservableCollection(Of Object)(displayData)
    Me.OkButtonText = okButtonText
    Me.CancelButtonText = cancelButtonText
    Me.ViewWindow = viewWindow
    Me.CopyButtonText = DEFAULTCOPYTEXT
    _copyTextTimer = New Timers.Timer()
    _copyTextTimer.AutoReset = True
    _copyTextTimer.Interval = 2000
    _copyTextTimer.Start()
    AddHandler viewWindow.Closed, Sub() _copyTextTimer.Dispose()
    OkCommand = New RelayCommand(Sub(obj) Me.CloseFormOk())
    CancelCommand = New RelayCommand(Sub(obj) Me.CloseFormCancel())
    CopyCommand = New RelayCommand(Sub(obj) Me.CopyDataGridToClipboard())
    ' Must run after ViewWindow is assigned, since it adds columns to that window's grid.
    SetupDataGridColumns(displayData)
  End Sub
  ''' <summary>
  ''' The timer runs from construction until the window closes, so this fires every 2000 ms regardless of
  ''' copying. A "Copied!" label therefore lasts anywhere from 0 to 2 seconds. System.Timers.Timer
  ''' raises this on a thread-pool thread, not the UI thread.
  ''' </summary>
  Private Sub CopyTextTimerTick(sender As Object, e As ElapsedEventArgs) Handles _copyTextTimer.Elapsed
    CopyButtonText = DEFAULTCOPYTEXT
  End Sub
  Private Sub CloseFormOk()
    ViewWindow.DialogResult = True
  End Sub
  Private Sub CloseFormCancel()
    ViewWindow.DialogResult = False
  End Sub
  Private Sub SetupDataGridColumns(ByVal data As List(Of Object))
    If data Is Nothing OrElse data.Count = 0 Then
      Return
    End If
    ' Columns come only from the first item's type, one per public property, in reflection order.
    Dim properties As PropertyInfo() = data(0).GetType().GetProperties()
    For Each prop As PropertyInfo In properties
      Dim column As New DataGridTextColumn()
      column.Header = prop.Name.Replace("_", " ")
      column.Binding = New Data.Binding(prop.Name)
      ViewWindow.ResultsDataGrid.Columns.Add(column)
    Next
  End Sub
  Public Sub CopyDataGridToClipboard()
    Dim dataGrid As DataGrid = Me.ViewWindow.ResultsDataGrid
    ' There is a random chance that the clipboard may throw an error because it is being used elsewhere.
    ' When this happens, we will retry a couple of times before giving up.
    Dim tries = 5
    Dim ClipboardIsCopied As Boolean = False
    ' An empty grid copies nothing and shows no message.
    If dataGrid IsNot Nothing AndAlso dataGrid.Items.Count <> 0 Then
      ' Create a StringBuilder to hold the grid data
      Dim sb As New StringBuilder()
      ' Loop through the column headers & build the header string
      For Each column As DataGridColumn In dataGrid.Columns
        ' Every header cell, including the last, is followed by a tab; data rows have no trailing
        ' tab.
        sb.Append(column.Header.ToString() & vbTab)
      Next
      sb.AppendLine()
      ' Loop through the DataGrid items and build the row strings
      For Each item In dataGrid.ItemsSource
        Dim row As New List(Of String)
        For Each column As DataGridBoundColumn In dataGrid.Columns
          ' The binding path keeps the raw property name, whereas the header has underscores
          ' replaced by spaces.
          Dim propertyName As String = CType(column.Binding, Data.Binding).Path.Path
          Dim value = item.GetType().GetProperty(propertyName).GetValue(item, Nothing)
          row.Add(If(value Is Nothing, String.Empty, value.ToString))
        Next
        sb.AppendLine(String.Join(vbTab, row))
      Next
      ' Allows up to 5 attempts. Each failure sleeps 100 ms on the calling thread, so a clipboard
      ' that stays busy blocks for about 500 ms before the message appears.
      While Not ClipboardIsCopied And tries > 0
        Try
          Clipboard.Clear()
          Clipboard.SetDataObject(sb.ToString())
          ClipboardIsCopied = True
        Catch e As Exception
          tries -= 1
          ' If there was an error, wait a bit and try again
          Thread.Sleep(100)
        End Try
      End While
      If ClipboardIsCopied = True Then
        CopyButtonText = "Copied!"
      Else
        Message.ShowMessage(New ShowMessageBoxArgs("Failed to copy data to clipboard. Please try again.", "View Results", Forms.MessageBoxButtons.OK, Forms.MessageBoxIcon.Exclamation), Me.ViewWindow)
      End If
    End If
  End Sub
End Class
End Namespace

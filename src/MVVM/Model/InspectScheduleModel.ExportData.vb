' Holds per-task and summary data for schedule check exports and writes parts of it into Excel
' tables. Each SpecialExportOutput method works on the first table of the sheet it is given. The
' BEI values go into that table's first data row. The OOS and riding-status exports first filter
' the active Microsoft Project plan by a tag in a given field and select the visible tasks. They
' then resize the table to one row per task and write UID, ID, name and details looked up by UID
' from the shared Data object.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.MSProject
Imports ScheduleAssistant.MVVM.Model.DECMInspect
Imports ScheduleAssistant.MVVM.Model.JetLagCheck
Imports ScheduleAssistant.MVVM.View
Imports ScheduleAssistant.MVVM.ViewModel

Namespace MVVM.Model
    Partial Public Class InspectScheduleModel

        '---------車頂報表---------
        Public Class RidingStatusExportData
            ''' <summary>
            ''' One row for ExportForecastRideOutput, matched to a Project task by UID; if two
            ''' entries share a UID, only the first is written.
            ''' </summary>
            Public Property UID As Long
            Public Property ID As Long
            Public Property Name As String
            Public Property IssueType As String

            ''' <summary>
            ''' Each forecast date is paired with a remaining duration held as text, which is
            ''' written to the sheet unchanged.
            ''' </summary>
            Public Property PriorForecast As Date
            Public Property PriorRemDur As String

            Public Property CurrentForecast As Date
            Public Property CurrentRemDur As String
        End Class

        '---------額外表單資料：CPLI、BEI、OOS工項類型---------
        Public Class ExtraCheckData
            Public Property CurrentStatusDate As String
            Public Property CurrentFileName As String
            Public Property PriorFileName As String

            ''' <summary>
            ''' Every property below creates an empty instance on first read, so its getter never
            ''' returns Nothing, even after Nothing is assigned; the export methods read these
            ''' without null checks.
            ''' </summary>
            Private _cpli As CPLIExportData
            Public Property CPLI As CPLIExportData
                Get
                    If _cpli Is Nothing Then
                        _cpli = New CPLIExportData()
                    End If
                    Return _cpli
                End Get
                Set(value As CPLIExportData)
                    _cpli = value
                End Set
            End Property

            Private _bei As BEIExportData
            Public Property BEI As BEIExportData
                Get
                    If _bei Is Nothing Then
                        _bei = New BEIExportData()
                    End If
                    Return _bei
                End Get
                Set(value As BEIExportData)
                    _bei = value
                End Set
            End Property

            ''' <summary>
            ''' Maps task UniqueID to OOS type text; ExportOosData picks this map or the next one by
            ''' isDecmVersion.
            ''' </summary>
            Private _decmOosTypes As Dictionary(Of Long, String)
            Public Property DecmOosTypes As Dictionary(Of Long, String)
                Get
                    If _decmOosTypes Is Nothing Then
                        _decmOosTypes = New Dictionary(Of Long, String)()
                    End If
                    Return _decmOosTypes
                End Get
                Set(value As Dictionary(Of Long, String))
                    _decmOosTypes = value
                End Set
            End Property

            Private _opdecOosTypes As Dictionary(Of Long, String)
            Public Property OpdecOosTypes As Dictionary(Of Long, String)
                Get
                    If _opdecOosTypes Is Nothing Then
                        _opdecOosTypes = New Dictionary(Of Long, String)()
                    End If
                    Return _opdecOosTypes
                End Get
                Set(value As Dictionary(Of Long, String))
                    _opdecOosTypes = value
                End Set
            End Property

            ''' <summary>
            ''' Searched by UID for each filtered task in ExportForecastRideOutput.
            ''' </summary>
            Private _ridingStatusList As List(Of RidingStatusExportData)
            Public Property RidingStatusList As List(Of RidingStatusExportData)
                Get
                    If _ridingStatusList Is Nothing Then
                        _ridingStatusList = New List(Of RidingStatusExportData)()
                    End If
                    Return _ridingStatusList
                End Get
                Set(value As List(Of RidingStatusExportData))
                    _ridingStatusList = value
                End Set
            End Property
        End Class

        Public Class CPLIExportData
            Public Property TaskUID As Long
            Public Property PathLength As Long
            Public Property IndexValue As Single
        End Class

        Public Class BEIExportData
            ''' <summary>
            ''' ExportBeiData writes these three values, in this order, into three adjacent cells.
            ''' </summary>
            Public Property BaselineFinishes As Long
            Public Property ActualFinishes As Long
            Public Property Index As Single
        End Class

        '---------勾稽表資料---------
        Public Class CheckDataSet
            Public Property DetailData As List(Of CheckDetailData)
            Public Property CustomFieldIDs As List(Of Long)
        End Class

        Public Class CheckDetailData
            Public Property UID As Long
            Public Property ID As Long
            Public Property TaskName As String
            Public Property CustomValues As List(Of String)
        End Class

        Public Class CheckSummaryData
            Public Property Name As String
            Public Property Result As String
            Public Property Count As Long
            Public Property Total As Long
            Public Property Percentage As String
            Public Property Goal As String
        End Class

        '---------特殊欄位輸出---------
        Partial Public Class SpecialExportOutput

            ''' <summary>
            ''' Writes the BEI counts and index into the first data row of the sheet's first table,
            ''' starting at its first column.
            ''' </summary>
            Public Sub ExportBeiData(checkSheet As Worksheet)
                Dim tbData As ListObject
                ' A sheet without a table makes the COM call throw, and the method returns without
                ' writing anything.
                Try
                    tbData = checkSheet.ListObjects(1)
                Catch ex As Exception
                    Return
                End Try

                ' Anchors on the first data body cell: with a header in row 3 starting at column
                ' B, the values land in B4, C4 and D4.
                Dim titleCell As Excel.Range = tbData.DataBodyRange.Cells(1)
                Dim titleRow As Long = titleCell.Row
                Dim titleCol As Long = titleCell.Column
                checkSheet.Cells(titleRow, titleCol).Value = Data.BEI.BaselineFinishes
                checkSheet.Cells(titleRow, titleCol + 1).Value = Data.BEI.ActualFinishes
                ' The index is rounded to two decimals before writing, so 0.9567 is shown as 0.96.
                checkSheet.Cells(titleRow, titleCol + 2).Value = Math.Round(Data.BEI.Index, 2)

                ' Releasing the runtime callable wrappers lets Excel drop these references without
                ' waiting for garbage collection.
                If titleCell IsNot Nothing Then Marshal.ReleaseComObject(titleCell)
                If tbData IsNot Nothing Then Marshal.ReleaseComObject(tbData)
            End Sub

            ''' <summary>
            ''' Lists every task whose tag field contains checkTag, with its OOS type taken from the
            ''' DECM or OPDEC map.
            ''' </summary>
            Public Sub ExportOosData(checkTag As String, checkSheet As Worksheet, emptyFieldName As String, Optional isDecmVersion As Boolean = False)
                Dim oosTypeDic As Dictionary(Of Long, String)
                If isDecmVersion Then
                    oosTypeDic = Data.DecmOosTypes
                Else
                    oosTypeDic = Data.OpdecOosTypes
                End If

                Dim tbData As ListObject
                Try
                    tbData = checkSheet.ListObjects(1)
                Catch ex As Exception
                    Return
                End Try

                ' The filter and selection below act on the active project, so ThisProject must be
                ' activated first.
                ThisProject.Activate()

                ' The named filter is redefined on every call, replacing any earlier definition,
                ' and summary tasks are excluded.
                ProjectApp.FilterEdit(FILTERNAME, True)
                ' Wrapping the tag in commas matches whole entries of a comma-delimited list: tag
                ' A1 matches ",A1,B2," but not ",A12,".
                ProjectApp.FilterEdit(
                    Name:=FILTERNAME,
                    Create:=True,
                    TaskFilter:=True,
                    OverwriteExisting:=True,
                    FieldName:=emptyFieldName,
                    Test:="contains",
                    Value:="," & checkTag & ",",
                    ShowInMenu:=False,
                    ShowSummaryTasks:=False)
                ProjectApp.FilterApply(FILTERNAME)

                ' Selecting the whole sheet makes ActiveSelection hold exactly the tasks the
                ' filter left visible.
                ProjectApp.SelectSheet()
                Dim tasks As MSProject.Tasks
                tasks = ProjectApp.ActiveSelection?.Tasks

                ' Nothing to list means the table is left as it was.
                If tasks Is Nothing Then Return

                Dim firstCellCol As Long = tbData.DataBodyRange.Column
                Dim lastCellCol As Long = firstCellCol + tbData.DataBodyRange.Columns.Count - 1
                Dim firstCellRow As Long = tbData.Range.Row
                ' Worked example: with the header in row 3, the body starting in row 4 and 5
                ' tasks, the table spans rows 3 to 8.
                Dim lastCellRow As Long = tbData.DataBodyRange.Row + tasks.Count - 1
                With checkSheet
                    Dim resizeRange As Excel.Range = .Range(.Cells(firstCellRow, firstCellCol),
                                                            .Cells(lastCellRow, lastCellCol))

                    ' Resize ListObject to match the data range
                    Dim outCellRow As Long = firstCellRow + 1
                    Dim outCellCol As Long = firstCellCol
                    tbData.Resize(resizeRange)
                    ' Shifting the table range down one row and shrinking it by one row leaves
                    ' just the data rows (4 to 8 in the example), whose fill colour is removed.
                    Dim clearRange As Excel.Range = resizeRange.Offset(1, 0).Resize(resizeRange.Rows.Count - 1)
                    clearRange.Interior.ColorIndex = XlColorIndex.xlColorIndexNone

                    ' Setting the style to empty and then back reapplies the saved style across
                    ' the resized table.
                    Dim tableStyle = tbData.TableStyle
                    tbData.TableStyle = ""
                    tbData.TableStyle = tableStyle

                    For Each tk As MSProject.Task In tasks
                        .Cells(outCellRow, outCellCol).value = tk.UniqueID
                        .Cells(outCellRow, outCellCol + 1).value = tk.ID
                        .Cells(outCellRow, outCellCol + 2).value = tk.Name
                        ' The dictionary indexer throws if a filtered task's UniqueID is not a
                        ' key, so the chosen map must cover every tagged task.
                        .Cells(outCellRow, outCellCol + 3).value = oosTypeDic(tk.UniqueID)

                        outCellRow += 1
                    Next

                    ' Releases the table and ranges here; the per-cell ranges from .Cells are left
                    ' to the garbage collector.
                    If clearRange IsNot Nothing Then Marshal.ReleaseComObject(clearRange)
                    If resizeRange IsNot Nothing Then Marshal.ReleaseComObject(resizeRange)
                    If tbData IsNot Nothing Then Marshal.ReleaseComObject(tbData)
                End With
            End Sub

            ''' <summary>
            ''' Lists every task whose tag field contains checkTag, adding prior and current
            ''' forecast details from Data.RidingStatusList when one is found.
            ''' </summary>
            Public Sub ExportForecastRideOutput(checkSheet As Worksheet, checkTag As String, emptyFieldName As String)
                Dim tbData As ListObject
                Try
                    tbData = checkSheet.ListObjects(1)
                Catch ex As Exception
                    Return
                End Try

                ThisProject.Activate()

                ' Uses the same comma-wrapped contains filter as ExportOosData, so the same tag
                ' selects the same tasks.
                ProjectApp.FilterEdit(FILTERNAME, True)
                ProjectApp.FilterEdit(
                    Name:=FILTERNAME,
                    Create:=True,
                    TaskFilter:=True,
                    OverwriteExisting:=True,
                    FieldName:=emptyFieldName,
                    Test:="contains",
                    Value:="," & checkTag & ",",
                    ShowInMenu:=False,
                    ShowSummaryTasks:=False)
                ProjectApp.FilterApply(FILTERNAME)

                ProjectApp.SelectSheet()
                Dim tasks As MSProject.Tasks
                tasks = ProjectApp.ActiveSelection?.Tasks

                If tasks Is Nothing Then Return

                ' Table geometry works as in ExportOosData: the header row stays and one data row
                ' is kept per filtered task.
                Dim firstCellCol As Long = tbData.Range.Column
                Dim lastCellCol As Long = firstCellCol + tbData.DataBodyRange.Columns.Count - 1
                Dim firstCellRow As Long = tbData.Range.Row
                Dim lastCellRow As Long = tbData.DataBodyRange.Row + tasks.Count - 1
                With checkSheet
                    Dim resizeRange As Excel.Range = .Range(.Cells(firstCellRow, firstCellCol),
                                                            .Cells(lastCellRow, lastCellCol))

                    ' Resize ListObject to match the data range
                    Dim outCellRow As Long = firstCellRow + 1
                    Dim outCellCol As Long = firstCellCol
                    tbData.Resize(resizeRange)
                    Dim clearRange As Excel.Range = resizeRange.Offset(1, 0).Resize(resizeRange.Rows.Count - 1)
                    clearRange.Interior.ColorIndex = XlColorIndex.xlColorIndexNone

                    Dim tableStyle = tbData.TableStyle
                    tbData.TableStyle = ""
                    tbData.TableStyle = tableStyle

                    For Each tk As MSProject.Task In tasks
                        Dim uidStr As Long = tk.UniqueID
                        .Cells(outCellRow, outCellCol).Value = uidStr
                        .Cells(outCellRow, outCellCol + 1).Value = tk.ID
                        .Cells(outCellRow, outCellCol + 2).Value = tk.Name

                        ' A linear search per task, so the cost grows with tasks times list
                        ' entries.
                        Dim exportData = Data.RidingStatusList.Where(
                            Function(t) t.UID = uidStr).FirstOrDefault()

                        ' With no matching entry, columns four to eight of that row are not
                        ' written and keep whatever the sheet already held.
                        If exportData IsNot Nothing Then
                            .Cells(outCellRow, outCellCol + 3).Value = exportData.IssueType
                            .Cells(outCellRow, outCellCol + 4).Value = exportData.PriorForecast
                            .Cells(outCellRow, outCellCol + 5).Value = exportData.PriorRemDur
                            .Cells(outCellRow, outCellCol + 6).Value = exportData.CurrentForecast
                            .Cells(outCellRow, outCellCol + 7).Value = exportData.CurrentRemDur
                        End If

                        outCellRow += 1
                    Next

                    ' Releasing these wrappers drops this method's references to the table and
                    ' ranges once all rows are written.
                    If clearRange IsNot Nothing Then Marshal.ReleaseComObject(clearRange)
                    If resizeRange IsNot Nothing Then Marshal.ReleaseComObject(resizeRange)
                    If tbData IsNot Nothing Then Marshal.ReleaseComObject(tbData)
                End With
            End Sub
        End Class
    End Class
End Namespace

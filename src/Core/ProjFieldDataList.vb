' Fills caller-supplied lists keyed by regular expressions with Project task fields: every PjField
' member named with the pjTask prefix is tested against each pattern, added to each list whose
' pattern matches, and then every list is sorted by SortID.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.MSProject

Namespace Core
Public Class ProjFieldDataList
	Public Property PatternsAndStorage As Dictionary(Of Regex, List(Of ProjFieldData))
	Private _projectApp As Application

	Public Sub New(projectApp As Application, patternsAndStorage As Dictionary(Of Regex, List(Of ProjFieldData)))
		' If either argument is Nothing, nothing is stored, so GetDisplayNames needs both.
		If projectApp Is Nothing OrElse patternsAndStorage Is Nothing Then
			Return
		End If
		Try
			_projectApp = projectApp
			Me.PatternsAndStorage = patternsAndStorage
		Catch ex As InvalidCastException
			Throw ex
		End Try
	End Sub

	Public Sub GetDisplayNames()
		Dim taskString As String = "pjTask"
		Dim enumValues As Array = [Enum].GetValues(GetType(PjField))
		Dim enumNames As String() = [Enum].GetNames(GetType(PjField))
		For i As Integer = LBound(enumValues) To UBound(enumValues)
			'only exammine the task-specific fields
			If Not (enumNames(i).Substring(0, taskString.Length) = taskString) Then
				Continue For
			End If
			'retrieve the enum name and int value
			Dim eName As String = enumNames(i)
			Dim eVal As Long = CLng(enumValues(i))
			'strip "pjTask" from the name
			Dim eDisplay As String = eName.Substring(taskString.Length, eName.Length - taskString.Length)

			For Each kvp As KeyValuePair(Of Regex, List(Of ProjFieldData)) In PatternsAndStorage
				If Not kvp.Key.Match(eName).Success Then
					Continue For
				End If
				'add the field to the appropriate dictionary
				eDisplay = CStr(SplitPascalCase(eDisplay, " "c))
				Dim pfd As New ProjFieldData(eVal, eDisplay, eDisplay & GetFieldDisplayText(_projectApp, eVal))
				kvp.Value.Add(pfd)
			Next
		Next
		' Distinct lets a list shared by several patterns be sorted only once.
		Dim lists = From List In PatternsAndStorage.Values
						Distinct
		For Each List In lists
			List.Sort(Function(t1, t2) t1.SortID.CompareTo(t2.SortID))
		Next
	End Sub

End Class
End Namespace

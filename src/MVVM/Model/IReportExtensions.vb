' Returns the first report in the sequence whose runtime type is T, already cast to T, or Nothing.
Namespace MVVM.Model
Public Module IReportExtensions

    Public Function GetReportByType(Of T As {Class, IReport})(reports As IEnumerable(Of IReport)) As T

        For Each report In reports
            If TypeOf report Is T Then Return CType(report, T)
        Next

        ' Reached on an empty sequence or no match; the Class constraint lets T be Nothing.
        Return Nothing
    End Function

End Module
End Namespace

Namespace MVVM.Model

    ''' <summary>
    ''' Explicit values keep each member's number fixed if members are reordered.
    ''' </summary>
    Public Enum ImpactLevel As Integer
        High = 0
        Medium = 1
        Low = 2
    End Enum

    Public Enum IndexFormats As Integer
        Red = 0
        Yellow = 1
        Green = 2
    End Enum

    Public Enum SlackBins As Integer
        ' A finished task has no remaining slack, so it falls in no bin.
        None = -1
        Negative = 0
        Zero = 1
        LessThanTen = 2
        TenPlus = 3
    End Enum

End Namespace

Imports System.Windows

Namespace MVVM.View
Public Class GetUpdateView

    ''' <summary>
    ''' The download button and the hyperlink both open the same help website; the hyperlink's own
    ''' URI is not used.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As RoutedEventArgs) Handles btnDownload.Click
        Common.OpenHelpWebsite()
    End Sub

    Private Sub Hyperlink_RequestNavigate(ByVal sender As Object,
                                              ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        Common.OpenHelpWebsite()
    End Sub
End Class
End Namespace

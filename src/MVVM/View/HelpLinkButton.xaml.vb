' A user control that opens help at a configurable anchor. The anchor is a dependency property, so
' XAML can set or bind it, and each click passes it to the shared documentation manager, logging
' any failure instead of rethrowing it.
Imports System.Windows
Imports System.Windows.Controls

Namespace MVVM.View
    Partial Public Class HelpLinkButton
        Inherits UserControl

        ''' <summary>
        ''' Registered with an empty-string default, so a button with no anchor set still opens
        ''' help, just with no anchor.
        ''' </summary>
        Public Shared ReadOnly LinkAnchorProperty As DependencyProperty =
        DependencyProperty.Register("LinkAnchor", GetType(String), GetType(HelpLinkButton), New PropertyMetadata(String.Empty))

        Public Property LinkAnchor As String
            Get
                Return GetValue(LinkAnchorProperty)
            End Get
            Set(ByVal value As String)
                SetValue(LinkAnchorProperty, value)
            End Set
        End Property

        Public Sub New()
            Me.InitializeComponent()
        End Sub

        Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
            Try
                ' A null or whitespace-only anchor, such as " ", becomes String.Empty before the
                ' launch.
                Dim helpFileAnchor As String = If(String.IsNullOrWhiteSpace(Me.LinkAnchor), String.Empty, Me.LinkAnchor)
                Core.DocumentationManager.Instance.LaunchHelp(helpFileAnchor)

            Catch ex As Exception
                ' The exception is logged and swallowed, so a failed help launch never escapes the
                ' click handler.
                Dim errLogger As New Core.ErrorLogger(Nothing)
                errLogger.LogException(ex, False)
            End Try
        End Sub
    End Class
End Namespace

' Gives derived classes one PropertyChanged event and a helper that raises it.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Core

    ''' <summary>
    ''' ObservableObject class handles default change notification event for <see cref="INotifyPropertyChanged"/> interface.
    ''' </summary>
    <DataContract(Name:="ObservableObject")>
    Public Class ObservableObject
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Called from a setter with no argument, CallerMemberName fills in that property's name;
        ''' RaiseEvent does nothing when no handler is attached.
        ''' </summary>
        Protected Sub OnPropertyChanged(<CallerMemberName()> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace

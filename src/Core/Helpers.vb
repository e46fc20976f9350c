Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Core
''' <summary>
''' Attached-property helper. Setting ObservableValue on an element hooks a value-changed handler
''' onto that element's ObservableValueListener property. Changes to either property are then
''' reported through the single shared ObservableValueChanged event, so subscribers must tell
''' elements apart by the sender.
''' </summary>
Public Class DependencyObserve
    Inherits DependencyObject

    ''' <summary>
    ''' The change callback of this attached property is what wires up the listener, so nothing is
    ''' observed on an element until ObservableValue has been set there at least once.
    ''' </summary>
    Public Shared ReadOnly ObservableValueProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "ObservableValue", GetType(Object), GetType(DependencyObserve),
                New FrameworkPropertyMetadata(AddressOf OnObservableValuePropertyChanged))

    Private Shared Sub OnObservableValuePropertyChanged(
    ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        ' Each new handler captures its own flag, so the first ValueChanged that handler receives
        ' is ignored and only later listener changes are forwarded.
        Dim elementValueFlag As Boolean = True

        Dim _OnPropertyValueChanged As EventHandler = Sub(s, p)
                                                          If elementValueFlag Then
                                                              elementValueFlag = False
                                                              Return
                                                          End If

                                                          ' The forwarded args reuse the ObservableValue
                                                          ' property. The old value is the NewValue captured
                                                          ' when this handler was built, and the new value is
                                                          ' the element's current ObservableValue, so
                                                          ' subscribers see a listener change as an
                                                          ' ObservableValue change.
                                                          Dim args As New DependencyPropertyChangedEventArgs(e.Property, e.NewValue, GetObservableValue(d))

                                                          OnObservableValueChanged(d, args)
                                                      End Sub

        ' Every ObservableValue change removes the handler stored on the element before adding a
        ' fresh one, so an element keeps at most one handler from this class instead of gaining
        ' one per change.
        Dim descriptor As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ObservableValueListenerProperty, d.GetType())
        Dim oldHandler As EventHandler = TryCast(d.GetValue(ObservableValueHandlerProperty), EventHandler)
        If oldHandler IsNot Nothing Then descriptor.RemoveValueChanged(d, oldHandler)
        descriptor.AddValueChanged(d, _OnPropertyValueChanged)
        d.SetValue(ObservableValueHandlerProperty, _OnPropertyValueChanged)

        ' The ObservableValue change itself is raised only after the handler swap.
        OnObservableValueChanged(d, e)
    End Sub


    Public Shared Function GetObservableValue(ByVal obj As DependencyObject) As Object
        Return obj.GetValue(ObservableValueProperty)
    End Function

    ''' <summary>
    ''' Shared event: one subscription receives changes from every element that uses these attached
    ''' properties, with the element as sender.
    ''' </summary>
    Public Shared Event ObservableValueChanged As DependencyPropertyChangedEventHandler
    ''' <summary>
    ''' Per-element storage for the currently attached handler, read back so it can be detached on
    ''' the next ObservableValue change.
    ''' </summary>
    Private Shared ReadOnly ObservableValueHandlerProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "ObservableValueHandler", GetType(EventHandler), GetType(DependencyObserve))

    Private Shared Sub OnObservableValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        RaiseEvent ObservableValueChanged(d, e)
    End Sub


    ''' <summary>
    ''' Property watched by the stored handler. It has no change callback of its own, so its changes
    ''' are reported only after ObservableValue has been set on the same element.
    ''' </summary>
    Public Shared ReadOnly ObservableValueListenerProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "ObservableValueListener", GetType(Object), GetType(DependencyObserve))

    Public Shared Function GetObservableValueListener(ByVal obj As DependencyObject) As Object
        Return obj.GetValue(ObservableValueListenerProperty)
    End Function

    Public Shared Sub SetObservableValueListener(ByVal obj As DependencyObject, ByVal value As Object)
        obj.SetValue(ObservableValueListenerProperty, value)
    End Sub

End Class

Public Class VisualTreeHpr
    ''' <summary>
    ''' Walks up the visual tree from child, not counting child itself, and returns the nearest
    ''' ancestor assignable to T. It returns Nothing when child is Nothing or the root is passed
    ''' without a match.
    ''' </summary>
    Public Shared Function GetVisualParent(Of T As DependencyObject)(ByVal child As DependencyObject) As T
        If child Is Nothing Then Return Nothing
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)
        ' A null parent recurses once into the Nothing guard above, which ends the search.
        If parent Is Nothing Then Return GetVisualParent(Of T)(parent)
        Dim dependencyObject As T = TryCast(parent, T)
        If dependencyObject Is Nothing Then
            Return GetVisualParent(Of T)(parent)
        End If
        Return dependencyObject
    End Function
End Class


End Namespace

Namespace Core.ExtensionMethods
Module ObservableCollectionExtension
    <Extension>
    Public Sub Sort(Of T, TKey)(ByRef collection As ObservableCollection(Of T), keySelector As Func(Of T, TKey))

        ' Builds a sorted snapshot with OrderBy, then moves each item to its target index in
        ' ascending order, so earlier positions are already final. Example: [c,a,b] becomes
        ' [a,c,b], then [a,b,c]; c then moves from 2 to 2. The same instance is kept and raises
        ' Move notifications.
        Dim sorted = collection.OrderBy(keySelector).ToList()
        For Each sortedItem In sorted
            collection.Move(collection.IndexOf(sortedItem), sorted.IndexOf(sortedItem))
        Next
    End Sub

    <Extension>
    Public Sub Reset(Of T)(ByRef collection As ObservableCollection(Of T), items As IEnumerable(Of T))
        ' Clearing and then adding one item at a time raises a Reset notification followed by one
        ' Add notification per item.
        collection.Clear()
        For Each item In items
            collection.Add(item)
        Next
    End Sub

    <Extension>
    Public Function CreateView(Of T)(ByRef collection As ObservableCollection(Of T)) As ICollectionView
        ' The assignment relies on IEnumerable covariance. GetDefaultView returns the default view
        ' tied to this collection instance, so every caller shares that view's sorting and
        ' filtering.
        Dim list As IEnumerable(Of Object) = collection
        Return CollectionViewSource.GetDefaultView(list)
    End Function
End Module
End Namespace

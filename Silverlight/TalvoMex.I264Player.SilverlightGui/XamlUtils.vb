Imports System.Windows
Imports System.Windows.Data
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Linq

' XamlCollection provides a ObservableCollection<object> class for XAML resuorces.

''' <summary>
''' Represents a collection which is observable with items of any type.
''' </summary>
Public Class XamlCollection : Inherits ObservableCollection(Of Object)

    ''' <summary>
    ''' Creates a XamlCollection instance.
    ''' </summary>
    Public Sub New()
        ' Items are typed as Object, so one collection declared in XAML can hold items of
        ' mixed types.
        MyBase.New()
    End Sub

End Class

''' <summary>
''' Represents a reference to a enumerable object.
''' </summary>
''' <remarks>
''' This class is primarily created to allow binding to a enumerable in XAML. One of
''' the limitation with binding is that it's targes must be a dependency property, or
''' it's enleader participants. In most programs, a class representing a collection
''' typically does not inherits System.Windows.FrameworkElement, and therefore it's
''' illegal to bind to such a collection. However, just like ObjectDataProvider's
''' ObjectInstance property. XamlCollectionReference's Enumerable property can be set to
''' arbitary enumerable in XAML and provided to ItemsControls as items source.
''' </remarks>
Public Class XamlCollectionReference : Implements System.Collections.IEnumerable

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An unset Enumerable throws rather than yielding nothing. Anything that enumerates this
    ''' object before Enumerable is set fails.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        If Me.Enumerable Is Nothing Then Throw New InvalidOperationException("Enumerable is not set.")

        Return Me.Enumerable.GetEnumerator
    End Function

    Public Property Enumerable() As IEnumerable
        Get
            Return Me._enumerable
        End Get
        Set(ByVal value As IEnumerable)
            ' No change notification is raised. Consumers that have already enumerated this
            ' object are not told about a replacement.
            Me._enumerable = value
        End Set
    End Property

    Private _enumerable As IEnumerable

End Class

''' <summary>
''' Represents a collection formed by it's participant collections.
''' </summary>
''' <remarks>
''' Due to it's difficulty to be extended into a DependencyObject. This class only
''' provides a CombinedCollection property and do not notify this property changed,
''' and by that means, it's difficult to set in XAML and bind to it in XAML.
''' </remarks>
Public Class XamlCombinedCollection : Inherits List(Of IEnumerable)

    ''' <summary>
    ''' The members are the participant collections themselves, added as list items. Their own
    ''' items are reached through CombinedCollection.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property CombinedCollection() As IEnumerable
        Get
            ' Every read returns a new deferred query, so enumeration reflects the current
            ' members in list order. Cast is needed because the members are non-generic. A
            ' Nothing member throws only when the query is enumerated.
            Return Me.SelectMany(Function(o) o.Cast(Of Object))
        End Get
    End Property

End Class

''' <summary>
''' Represents a dictionary with items of it's key/value of any type.
''' </summary>
Public Class XamlDictionary : Inherits Dictionary(Of Object, Object)

    ''' <summary>
    ''' Keys of any type are matched by their own Equals and GetHashCode. A duplicate key added
    ''' twice throws.
    ''' </summary>
    Public Sub New()
    End Sub

End Class

''' <summary>
''' Represents a DependencyObject which store values of any specified type.
''' </summary>
''' <remarks>
''' Unlike System.Windows.Data.RelativeSource object, this collection may store values
''' of all type.
''' </remarks>
Public Class XamlTuple2 : Inherits DependencyObject

    ''' <summary>
    ''' The change callback runs only when the stored value actually changes. It does not run
    ''' for the initial default.
    ''' </summary>
    Public Shared ReadOnly Item1Property As DependencyProperty = _
        DependencyProperty.Register( _
            "Item1", _
            GetType(Object), GetType(XamlTuple2), _
            New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnItem1Changed))

    Private Shared Sub OnItem1Changed(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' DirectCast never yields Nothing for a non-null object. The callback is registered
        ' only on this class, so o is always a XamlTuple2 or subclass.
        Dim tuple = DirectCast(o, XamlTuple2)
        If tuple IsNot Nothing Then
            tuple.OnItem1Changed(e.OldValue, e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Subclasses override this to react to Item1 changes. The base does nothing.
    ''' </summary>
    Protected Overridable Sub OnItem1Changed(ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    Public Property Item1() As Object
        Get
            Return GetValue(Item1Property)
        End Get
        Set(ByVal value As Object)
            SetValue(Item1Property, value)
        End Set
    End Property

    Public Shared ReadOnly Item2Property As DependencyProperty = _
        DependencyProperty.Register( _
            "Item2", _
            GetType(Object), GetType(XamlTuple2), _
            New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnItem2Changed))

    Private Shared Sub OnItem2Changed(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim tuple = DirectCast(o, XamlTuple2)
        If tuple IsNot Nothing Then
            tuple.OnItem2Changed(e.OldValue, e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Subclasses override this to react to Item2 changes. The base does nothing.
    ''' </summary>
    Protected Overridable Sub OnItem2Changed(ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    Public Property Item2() As Object
        Get
            Return GetValue(Item2Property)
        End Get
        Set(ByVal value As Object)
            SetValue(Item2Property, value)
        End Set
    End Property

    Public Shared ReadOnly Item3Property As DependencyProperty = _
        DependencyProperty.Register( _
            "Item3", _
            GetType(Object), GetType(XamlTuple2), _
            New PropertyMetadata(DependencyProperty.UnsetValue, AddressOf OnItem3Changed))

    Private Shared Sub OnItem3Changed(ByVal o As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim tuple = DirectCast(o, XamlTuple2)
        If tuple IsNot Nothing Then
            tuple.OnItem3Changed(e.OldValue, e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Subclasses override this to react to Item3 changes. The base does nothing.
    ''' </summary>
    Protected Overridable Sub OnItem3Changed(ByVal oldValue As Object, ByVal newValue As Object)
    End Sub

    Public Property Item3() As Object
        Get
            Return GetValue(Item3Property)
        End Get
        Set(ByVal value As Object)
            SetValue(Item3Property, value)
        End Set
    End Property

End Class

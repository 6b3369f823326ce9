' Describes a movie subcategory with an id, name, optional type and parent Category, plus a
' bindable IsSelected dependency property whose changes are re-raised as the plain
' IsSelectedChanged event. ListUrlTemplate and GetDataProvider derive the movie list URL template
' and data provider from it.
Imports System.Resources
Imports System.Windows
Imports Newtonsoft.Json

Namespace Data
Public Class SubCategory
  Inherits DependencyObject
  Private _id As Integer
  Private _name As String
  Private _parentCategory As Category
  Private _type As String

  Public Sub New()
  End Sub
  Public Sub New(id As Integer, name As String, parentCategory As Category, type As String)
    _id = id
    _name = name
    _parentCategory = parentCategory
    _type = type
  End Sub

  ''' <summary>
  ''' Defaults to False; each change goes through the overridable OnIsSelectedChanged, which raises
  ''' IsSelectedChanged.
  ''' </summary>
  Public Shared ReadOnly IsSelectedProperty As DependencyProperty =
    DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(SubCategory), New PropertyMetadata(False, AddressOf OnIsSelectedChanged))

  Private Shared Sub OnIsSelectedChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
    Dim obj As SubCategory = CType(o, SubCategory)
    If obj IsNot Nothing Then
      obj.OnIsSelectedChanged(CBool(e.OldValue), CBool(e.NewValue))
    End If
  End Sub

  Public Event IsSelectedChanged As EventHandler
  Protected Overridable Sub OnIsSelectedChanged(oldValue As Boolean, newValue As Boolean)
    RaiseEvent IsSelectedChanged(Me, EventArgs.Empty)
  End Sub

  Public Property IsSelected As Boolean
    Get
      Return CBool(GetValue(IsSelectedProperty))
    End Get
    Set(value As Boolean)
      SetValue(IsSelectedProperty, value)
    End Set
  End Property


  Public Sub New(id As Integer, name As String)
    _id = id
    _name = name
  End Sub
  Public Property ID As Integer
    Get
      Return _id
    End Get
    Set(value As Integer)
      _id = value
    End Set
  End Property
  ''' <summary>
  ''' The subcategory's own Type wins; ParentCategory.Type is used only when Type is Nothing. With
  ''' Type Nothing and a parent of type "X", the key looked up is "MovieList_X". With neither set it
  ''' throws.
  ''' </summary>
  Public ReadOnly Property ListUrlTemplate As String
    Get
      If ParentCategory Is Nothing AndAlso Type Is Nothing Then
        Throw New InvalidOperationException("ParentCategory is not set.")
      End If
      Return My.Resources.Urls.ResourceManager.GetString("MovieList_" + If(Type, ParentCategory.Type))
    End Get
  End Property
  Public Property Name As String
    Get
      Return _name
    End Get
    Set(value As String)
      _name = value
    End Set
  End Property
  ''' <summary>
  ''' Equal means matching ID and Name; hashing on ID alone stays consistent with that, since equal
  ''' objects share an ID.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    Dim other As SubCategory = TryCast(obj, SubCategory)
    If other Is Nothing Then
      Return False
    End If
    If ID <> other.ID OrElse Not Object.Equals(Name, other.Name) Then
      Return False
    End If
    Return True
  End Function
  Public Overrides Function GetHashCode() As Integer
    Return ID
  End Function


  ''' <summary>
  ''' Left out of Json.NET serialization, so after deserializing the parent must be set again before
  ''' ListUrlTemplate can fall back to it.
  ''' </summary>
  <JsonIgnore()> Public Property ParentCategory As Category
    Get
      Return _parentCategory
    End Get
    Set(value As Category)
      _parentCategory = value
    End Set
  End Property

  ''' <summary>
  ''' Overridable so a subclass can supply another provider; the default comes from
  ''' DefaultMovieListDataProvider for this subcategory.
  ''' </summary>
  Public Overridable Function GetDataProvider() As IPagableDataProvider(Of MovieItem)
    Return DefaultMovieListDataProvider.GetOrCreate(Me)
  End Function

  Public Property Type As String
    Get
      Return _type
    End Get
    Set(value As String)
      _type = value
    End Set
  End Property
End Class
End Namespace

' Category is a JSON-mapped named group of SubCategory items that can be enumerated directly, and
' assigning SubCategories points each child back to its parent. CategoryListDataSource is a
' bindable list of categories. Its constructor starts the category download. On completion it puts
' a locally built recommendations category first, with latest and hottest entries, appends the
' downloaded categories, raises Count and Reset notifications, and subscribes to every
' sub-category's IsSelectedChanged. Selection stays single: a sub-category that becomes selected
' replaces the previous one, which the setter deselects.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace Data

    <JsonObject()> _
    Public Class Category
        Implements IEnumerable(Of SubCategory)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Assigns the field directly, bypassing the SubCategories setter, so ParentCategory is not
        ''' set on the children passed here.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal subCategories As IEnumerable(Of SubCategory), ByVal type As String)
            _name = name
            _subCategories = subCategories
            _type = type
        End Sub

        Private _name As String
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Private _subCategories As IEnumerable(Of SubCategory)
        Public Property SubCategories As IEnumerable(Of SubCategory)
            Get
                Return _subCategories
            End Get
            Set(ByVal value As IEnumerable(Of SubCategory))
                _subCategories = value
                ' Assigning Nothing clears the list and leaves the ParentCategory of the former
                ' children untouched.
                If value IsNot Nothing Then
                    For Each s In value
                        s.ParentCategory = Me
                    Next
                End If

            End Set
        End Property

        Private _type As String
        Public Property Type As String
            Get
                Return _type
            End Get
            Set(ByVal value As String)
                _type = value
            End Set
        End Property

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of SubCategory) Implements System.Collections.Generic.IEnumerable(Of SubCategory).GetEnumerator
            ' Enumeration throws rather than yielding nothing while SubCategories has not been
            ' assigned.
            If SubCategories Is Nothing Then
                Throw New InvalidOperationException("SubCategories is not set.")
            End If

            Return SubCategories.GetEnumerator
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class CategoryListDataSource
        Inherits List(Of Category)
        Implements Specialized.INotifyCollectionChanged
        Implements System.ComponentModel.INotifyPropertyChanged

        Private WithEvents _downloader As JsonObjectDownloader(Of Category())

        Private Sub _downloader_DownloadComplete(ByVal sender As Object, ByVal e As JsonObjectDownloadCompleteEventArgs(Of Category())) Handles _downloader.DownloadComplete
            ' On a failed download nothing is added and the exception goes back to the code that
            ' raised DownloadComplete.
            If e.Exception IsNot Nothing Then
                Debug.Assert(False, e.Exception.ToString)
                Throw e.Exception
            End If


            Dim latestMovie As New SubCategory(0, My.Resources.Strings.Title_LatestUpdate, Nothing, "Latest")
            ' On the show-latest broadcast the lambda sets IsSelected on the latest entry. Once
            ' the handlers attached at the end of this method are in place, that can make it the
            ' SelectedSubCategory.
            BroadcastNotification.RegisterWeak(Of SubCategory)(BroadcastNotificationNames.NOTIFICATION_SHOW_LATEST_MOVIES, latestMovie, Sub(category, toDiscard) category.IsSelected = True)
            ' The built category is added first, so it sits at index 0 ahead of every downloaded
            ' category. Its type is the empty string.
            Dim list As Category = New Category( _
                                    My.Resources.Strings.Title_Recommendations, _
                                    {latestMovie, _
                                     New SubCategory(0, My.Resources.Strings.Title_Hottest, Nothing, "Hottest")}, _
                                    "")
            Me.Add(list)
            Me.AddRange(e.Object)

            ' List(Of T) raises no change notifications of its own, so Count and a Reset are
            ' raised here after the bulk add.
            OnPropertyChanged("Count")

            RaiseEvent CollectionChanged(Me, _
                                         New System.Collections.Specialized.NotifyCollectionChangedEventArgs( _
                                            Specialized.NotifyCollectionChangedAction.Reset))
            ' Runs after both adds because handlers are attached only to sub-categories present at
            ' this moment.
            AttachSubCategoryEventHandlers()
        End Sub

        Private Sub OnSubCategoryIsSelectedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim subCategory = CType(sender, SubCategory)

            ' Deselection is ignored here because the SelectedSubCategory setter already clears
            ' the old item itself.
            If subCategory.IsSelected Then
                Me.SelectedSubCategory = subCategory
            End If
        End Sub

        Private Sub AttachSubCategoryEventHandlers()
            For Each subCategory In Me.SelectMany(Function(c) c.SubCategories)
                AddHandler subCategory.IsSelectedChanged, AddressOf OnSubCategoryIsSelectedChanged
            Next
        End Sub

        Private ReadOnly _selectedSubCategory As ChangeNotifier(Of SubCategory)
        Public Property SelectedSubCategory As SubCategory
            Get
                Return CType(_selectedSubCategory, SubCategory)
            End Get
            Set(ByVal value As SubCategory)
                ' If setting IsSelected raises IsSelectedChanged, the handler calls this setter
                ' again with the same value, and this check ends that round trip.
                If Object.Equals(value, _selectedSubCategory.Value) Then
                    'No change
                    Return
                End If

                ' The previous item is deselected before the new value is stored. Any
                ' IsSelectedChanged it raises is ignored by the handler because its IsSelected is
                ' now False.
                If SelectedSubCategory IsNot Nothing Then
                    SelectedSubCategory.IsSelected = False
                End If

                _selectedSubCategory.Value = value

                If value IsNot Nothing Then
                    value.IsSelected = True
                End If

                RaiseEvent SelectedSubCategoryChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' The download starts during construction, and the list stays empty until DownloadComplete
        ''' fires.
        ''' </summary>
        Public Sub New()
            Me._selectedSubCategory = New ChangeNotifier(Of SubCategory)(Function() SelectedSubCategory, AddressOf OnPropertyChanged)

            Me._downloader = New JsonObjectDownloader(Of Category())(My.Resources.Urls.CategoryList)
            Me._downloader.Start()
        End Sub

        Public Event SelectedSubCategoryChanged As EventHandler

        'INotifyCollectionChanged
        Public Event CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Implements System.Collections.Specialized.INotifyCollectionChanged.CollectionChanged
        'INotifyPropertyChanged
        Protected Sub OnPropertyChanged(ByVal paramName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(paramName))
        End Sub
        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace

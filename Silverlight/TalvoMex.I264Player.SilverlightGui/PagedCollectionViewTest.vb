' Exposes a paged view over the integers 0 to 99, and each read of DataSource builds a new view.
Imports System.Windows.Data

Public Class PagedCollectionViewTest

    Public Sub New()

    End Sub
    Public ReadOnly Property DataSource As PagedCollectionView
        Get
            Return New PagedCollectionView(Enumerable.Range(0, 100))
        End Get
    End Property
End Class

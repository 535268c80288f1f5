' Collection view that republishes the base class's collection change notifications through a
' public CollectionChanged event, raised after the base has processed each change.
Imports System.Windows.Data
Imports C1.WPF.FlexGrid

Public Class MyCollectionView
    Inherits ListCollectionView

    Public Sub New(ByVal list As System.Collections.IList)
        MyBase.New(list)
    End Sub

    Public Event CollectionChanged As Specialized.NotifyCollectionChangedEventHandler
    Protected Overrides Sub OnCollectionChanged(ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        MyBase.OnCollectionChanged(e)
        RaiseEvent CollectionChanged(Me, e)
    End Sub

End Class

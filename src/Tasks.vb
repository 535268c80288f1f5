' Observable collection of DClimaticiLista rows that notifies listeners of additions and removals.
Imports System.Collections.ObjectModel

Public Class Tasks
    Inherits ObservableCollection(Of DClimaticiLista)
End Class

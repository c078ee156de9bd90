' Stand-in for the maker's DalvaNo.Collections.ReadOnly library, which no registry serves: a
' read-only live view that hands on to System.Collections.ObjectModel.ReadOnlyDictionary.
Namespace DalvaNo.Collections.[ReadOnly]

  Public Class ReadOnlyDictionary(Of TKey, TValue)
    Inherits System.Collections.ObjectModel.ReadOnlyDictionary(Of TKey, TValue)

    Public Sub New(dictionary As IDictionary(Of TKey, TValue))
      MyBase.New(dictionary)
    End Sub

  End Class

End Namespace

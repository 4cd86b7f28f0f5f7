''' <summary>
''' Abstract typed collection whose subclasses must supply clearing and loading of their own data.
''' </summary>
Public MustInherit Class BaseCollectionObject
  Inherits CollectionBase

  Public MustOverride Sub ClearCollectionData()
  Public MustOverride Sub LoadCollectionData()

End Class

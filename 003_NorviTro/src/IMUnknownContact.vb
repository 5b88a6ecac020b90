''' <summary>
''' Holds a numeric id with two collections, Pending and PendingStore.
''' </summary>
Friend Class IMUnknownContact
  Public id As Integer
  Public Pending As New Collection
  Public PendingStore As New Collection
End Class

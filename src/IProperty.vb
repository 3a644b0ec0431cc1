''' <summary>
''' Contract for items exposing a Guid, a Deleted event and a minimum height.
''' </summary>
Public Interface IProperty
    Property Guid As String
    Event Deleted()
    ReadOnly Property MinimumHeight As Integer
End Interface

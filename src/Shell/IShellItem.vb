' Exposes an item's name and path, and a method taking ItemID lists.
Namespace Shell
    Public Interface IShellItem
        ReadOnly Property DisplayName() As String
        ReadOnly Property FullPath() As String

        Sub ProcessItemIdList(ByVal items As List(Of ItemID))
    End Interface
End Namespace

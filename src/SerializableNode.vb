''' <summary>
''' Tree node with Text and Tag strings; Children starts as an empty list.
''' </summary>
Public Class SerializableNode
    Public Property Text As String
    Public Property Tag As String
    Public Property Children As New List(Of SerializableNode)
End Class

''' <summary>
''' A list of nullable integers that adds no members.
''' </summary>
Public Class ValueCollection
    Inherits List(Of Integer?)
End Class

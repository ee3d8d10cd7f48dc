''' <summary>
''' A named network node holding the branches connected to it; GND returns the reference node.
''' </summary>
Public Structure Node
    Public Property name As String
    Public Property ConectedBranch As List(Of Branch)

    Public Sub New(name As String)
        ConectedBranch = New List(Of Branch)
        Me.name = name
    End Sub

    Public Shared Function GND() As Node
        Return New Node("GND")
    End Function

End Structure

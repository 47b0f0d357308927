' Stand-in for FEMAP's API, not FEMAP: a group of elements, stored in the model by Put.
Public Class Group

    Private ReadOnly owner As model
    Friend ReadOnly elements As New SortedSet(Of Integer)

    Public Property title As String = ""
    Public Property ID As Integer

    Friend Sub New(owner As model)
        Me.owner = owner
    End Sub

    ''' <summary>Adds the elements of the model's set with ID setID.</summary>
    Public Sub SetAdd(entityType As zDataType, setID As Integer)
        elements.UnionWith(owner.sets(setID).members)
    End Sub

    ''' <summary>The lowest ID from 1 that no stored group holds.</summary>
    Public Function NextEmptyID() As Integer
        Dim free As Integer = 1
        While owner.groups.ContainsKey(free)
            free += 1
        End While
        Return free
    End Function

    Public Sub Put(id As Integer)
        owner.groups(id) = Me
    End Sub

End Class

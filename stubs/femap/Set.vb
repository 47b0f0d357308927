' Stand-in for FEMAP's API, not FEMAP: a set of element IDs, each held once.
Public Class [Set]

    Private ReadOnly owner As model
    Friend ReadOnly members As New SortedSet(Of Integer)

    Public ReadOnly Property ID As Integer

    Friend Sub New(owner As model, id As Integer)
        Me.owner = owner
        Me.ID = id
    End Sub

    ''' <summary>
    ''' Ignores entityType and adds element IDs, whereas FEMAP adds that type's entities.
    ''' </summary>
    Public Sub AddAll(entityType As zDataType)
        members.UnionWith(owner.elementIDs)
    End Sub

    Public Sub Add(id As Integer)
        members.Add(id)
    End Sub

    Public Function IsAdded(id As Integer) As zReturnCode
        Return If(members.Contains(id), zReturnCode.FE_OK, zReturnCode.FE_FAIL)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return members.Count
        End Get
    End Property

End Class

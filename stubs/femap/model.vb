' Stand-in for FEMAP's API, not FEMAP: the open model, which holds element IDs, sets and groups,
' with a console for its dialogs and its view.
Public Class model

    Friend ReadOnly elementIDs As New SortedSet(Of Integer)
    Friend ReadOnly sets As New Dictionary(Of Integer, [Set])
    Friend ReadOnly groups As New SortedDictionary(Of Integer, Group)

    Friend Sub New(elementIDs As IEnumerable(Of Integer))
        Me.elementIDs.UnionWith(elementIDs)
    End Sub

    ''' <summary>The file dialog: an empty answer or the end of input is a cancel.</summary>
    Public Sub feFileGetName(title As String, filterName As String, filter As String, open As Boolean, ByRef fileName As String)
        Console.Write(title & " (" & filterName & ", " & filter & "): ")
        Dim answer As String = Console.ReadLine()
        fileName = If(answer, "")
    End Sub

    Public Sub feAppMessageBox(kind As Integer, message As String)
        Console.WriteLine(message)
    End Sub

    ''' <summary>A new empty set, under the model's next set ID.</summary>
    Public ReadOnly Property feSet As [Set]
        Get
            Dim created As New [Set](Me, sets.Count + 1)
            sets.Add(created.ID, created)
            Return created
        End Get
    End Property

    Public ReadOnly Property feGroup As Group
        Get
            Return New Group(Me)
        End Get
    End Property

    ''' <summary>The view: writes each stored group with its elements.</summary>
    Public Sub feViewRegenerate(view As Integer)
        For Each stored In groups
            Console.WriteLine("Group " & stored.Key & " """ & stored.Value.title & """: " &
                              String.Join(", ", stored.Value.elements))
        Next
    End Sub

End Class

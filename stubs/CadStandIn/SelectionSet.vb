' A stand-in for the CAD program's selection sets, not the CAD.
Public Class CadSelectionSets
    Friend Doc As CadDocument
    Friend ReadOnly Sets As New Dictionary(Of String, CadSelectionSet)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' An error when a set of that name exists.
    ''' </summary>
    Public Function Add(name As String) As CadSelectionSet
        Dim made As New CadSelectionSet With {.Doc = Doc, .Name = name}
        Sets.Add(name, made)
        Return made
    End Function

    Default Public ReadOnly Property Item(name As String) As CadSelectionSet
        Get
            Return Sets(name)
        End Get
    End Property
End Class

''' <summary>
''' Each selection adds to the set, once per object. A filter pairs group codes (0 the type, 8 the
''' layer) with the values the object's groups must hold.
''' </summary>
Public Class CadSelectionSet
    Friend Doc As CadDocument
    Friend Name As String
    Private ReadOnly Picked As New List(Of CadEntity)

    Public ReadOnly Property Count As Integer
        Get
            Return Picked.Count
        End Get
    End Property

    Public Function Item(index As Integer) As CadEntity
        Return Picked(index)
    End Function

    Public Sub Delete()
        Doc.SelectionSets.Sets.Remove(Name)
    End Sub

    ''' <summary>
    ''' The person types the handles of the objects picked, separated by spaces.
    ''' </summary>
    Public Sub SelectOnScreen(Optional types As Short() = Nothing, Optional values As Object() = Nothing)
        For Each handle In CadUtility.Ask("Select objects:").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Take(Doc.HandleToObject(handle), types, values)
        Next
    End Sub

    ''' <summary>
    ''' Mode 0 takes the objects inside or crossing the rectangle p1-p2, 1 those wholly inside it,
    ''' 5 every object.
    ''' </summary>
    Public Sub [Select](mode As Integer, Optional p1 As Double() = Nothing, Optional p2 As Double() = Nothing,
                        Optional types As Short() = Nothing, Optional values As Object() = Nothing)
        For Each entity In Doc.Entities
            If mode = 5 Then
                Take(entity, types, values)
            Else
                Dim box = entity.Box, low = {Math.Min(p1(0), p2(0)), Math.Min(p1(1), p2(1))}, high = {Math.Max(p1(0), p2(0)), Math.Max(p1(1), p2(1))}
                Dim inside = box(0) >= low(0) AndAlso box(1) >= low(1) AndAlso box(2) <= high(0) AndAlso box(3) <= high(1)
                Dim crossing = box(0) <= high(0) AndAlso box(2) >= low(0) AndAlso box(1) <= high(1) AndAlso box(3) >= low(1)
                If If(mode = 1, inside, mode = 0 AndAlso crossing) Then Take(entity, types, values)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The objects whose extents hold the point.
    ''' </summary>
    Public Sub SelectAtPoint(point As Double(), types As Short(), values As Object())
        For Each entity In Doc.Entities
            Dim box = entity.Box
            If box(0) <= point(0) AndAlso point(0) <= box(2) AndAlso box(1) <= point(1) AndAlso point(1) <= box(3) Then Take(entity, types, values)
        Next
    End Sub

    Private Sub Take(entity As CadEntity, types As Short(), values As Object())
        If entity Is Nothing OrElse Picked.Contains(entity) Then Return
        For i = 0 To If(types Is Nothing, -1, types.Length - 1)
            If Not entity.Has(types(i)) OrElse Not String.Equals(CStr(entity.Item(types(i))), CStr(values(i)), StringComparison.OrdinalIgnoreCase) Then Return
        Next
        Picked.Add(entity)
    End Sub
End Class

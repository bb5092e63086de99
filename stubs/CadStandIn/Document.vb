' A stand-in for the CAD program's drawing, not the CAD.
Public Class CadDocument
    Public ReadOnly Utility As New CadUtility
    Public ReadOnly TextStyles As New CadTextStyles
    Public ReadOnly Layers As New CadLayers(Me)
    Public ReadOnly ModelSpace As New CadModelSpace With {.Doc = Me}
    Public ReadOnly SelectionSets As New CadSelectionSets With {.Doc = Me}
    Friend ReadOnly Entities As New List(Of CadEntity)
    Private ReadOnly Commands As New CommandLine With {.Doc = Me}
    Private LastHandle As Integer = &H1FF
    Private ReadOnly Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
        {"CLAYER", "0"}, {"TEXTSTYLE", "Standard"}, {"PLINEWID", 0.0}, {"USERS1", ""}, {"USERR1", 0.0}}

    Public Function GetVariable(name As String) As Object
        If Not Variables.ContainsKey(name) Then Throw New ArgumentException("Unknown system variable: " & name)
        Return Variables(name)
    End Function

    ''' <summary>
    ''' CLAYER must name an existing layer and TEXTSTYLE an existing style; a value takes the
    ''' variable's own type.
    ''' </summary>
    Public Sub SetVariable(name As String, value As Object)
        Dim old = GetVariable(name)
        If name.ToUpper = "CLAYER" Then value = Layers.Item(CStr(value)).Name
        If name.ToUpper = "TEXTSTYLE" Then value = TextStyles.Item(CStr(value)).Name
        Variables(name) = If(TypeOf old Is String, CStr(value), CObj(CDbl(value)))
    End Sub

    ''' <summary>
    ''' Reads the text as typed at the command line.
    ''' </summary>
    Public Sub SendCommand(text As String)
        Commands.Run(text)
    End Sub

    ''' <summary>
    ''' The object of that handle, or Nothing.
    ''' </summary>
    Public Function HandleToObject(handle As String) As CadEntity
        Return Entities.Find(Function(e) String.Equals(e.Item(5), handle, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' A new object of this type; groups are pairs of group code and value, a point as an array.
    ''' </summary>
    Friend Function Make(type As String, ParamArray groups() As Object) As CadEntity
        Dim data As New List(Of Cons) From {New Cons(0, type)}
        For i = 0 To groups.Length - 1 Step 2
            data.Add(New Cons(groups(i), If(TypeOf groups(i + 1) Is Double(), FromList(groups(i + 1)), groups(i + 1))))
        Next
        Return Add(data)
    End Function

    ''' <summary>
    ''' Adds an object with this data to the drawing: it gets the next handle and, where its data
    ''' names none, the current layer, colour 256 (by layer) and is visible.
    ''' </summary>
    Friend Function Add(data As List(Of Cons)) As CadEntity
        Dim entity As New CadEntity With {.Doc = Me}
        LastHandle += 1
        entity.Data.AddRange({New Cons(-1, entity), data.Find(Function(g) CInt(g.Car) = 0), New Cons(5, Hex(LastHandle)),
                              New Cons(8, GetVariable("CLAYER")), New Cons(62, 256), New Cons(60, 0)})
        For Each group In data
            Select Case CInt(group.Car)
                Case -1, 0, 5
                Case 8, 60, 62 : entity.Item(CInt(group.Car)) = group.Cdr
                Case Else : entity.Data.Add(group)
            End Select
        Next
        Entities.Add(entity)
        Return entity
    End Function
End Class

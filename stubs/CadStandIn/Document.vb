' A stand-in for the CAD program's drawing, not the CAD.
Public Class CadDocument
    Public ReadOnly Utility As New CadUtility
    Public ReadOnly TextStyles As New CadTextStyles
    Public ReadOnly Layers As New CadLayers(Me)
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
End Class

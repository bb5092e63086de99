Public Class Apption
    ''' <summary>
    ''' The CAD application object, set by Connect. All calls on it are late-bound.
    ''' </summary>
    Public Shared CadObj As Object

    ''' <summary>
    ''' Takes the running CAD, or starts one when CreateNew is True, and sets Document.CadObj and
    ''' Utility.CadObj. Returns False when no CAD runs and CreateNew is False.
    ''' </summary>
    Public Shared Function Connect(ByVal Visible As Boolean, ByVal CreateNew As Boolean) As Boolean
        CadObj = Nothing
        ' GetObject raises an error when no CAD runs, so CadObj stays Nothing.
        On Error Resume Next
        CadObj = GetObject(, "AutoCAD.Application")
        On Error GoTo 0
        If CadObj Is Nothing Then
            If Not CreateNew Then Return False
            CadObj = CreateObject("AutoCAD.Application")
        End If
        CadObj.Visible = Visible
        Document.CadObj = CadObj.ActiveDocument
        Utility.CadObj = Document.Utility
        Return True
    End Function
End Class

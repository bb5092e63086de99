' A stand-in for the CAD program's layers and text styles, not the CAD.
Public Class CadLayers
    Private ReadOnly Doc As CadDocument
    Friend ReadOnly List As New List(Of CadLayer)

    Sub New(doc As CadDocument)
        Me.Doc = doc
        Add("0")
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>
    ''' A layer by its index or its name; an error when there is none.
    ''' </summary>
    Public Function Item(index As Object) As CadLayer
        If Not TypeOf index Is String Then Return List(CInt(index))
        Dim found = Named(index)
        If found Is Nothing Then Throw New ArgumentException("No layer named " & index)
        Return found
    End Function

    ''' <summary>
    ''' An existing name returns that layer.
    ''' </summary>
    Public Function Add(name As String) As CadLayer
        Dim found = Named(name)
        If found IsNot Nothing Then Return found
        found = New CadLayer With {.Doc = Doc, .Name = name}
        List.Add(found)
        Return found
    End Function

    Private Function Named(name As String) As CadLayer
        Return List.Find(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

Public Class CadLayer
    Friend Doc As CadDocument
    Public Name As String
    Public Color As Integer = 7
    ''' <summary>
    ''' These are plain fields with no checks, so the current layer can be frozen here, though
    ''' AutoCAD refuses that.
    ''' </summary>
    Public Freeze, Lock, ViewportDefault As Boolean
    Public LayerOn As Boolean = True, Plottable As Boolean = True

    Public ReadOnly Property Used As Boolean
        Get
            Return Doc.Entities.Exists(Function(e) String.Equals(e.Item(8), Name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public ReadOnly Property TrueColor As CadColor
        Get
            Return New CadColor(Color)
        End Get
    End Property

    ''' <summary>
    ''' Refused for layer "0", the current layer and a layer that holds objects.
    ''' </summary>
    Public Sub Delete()
        If Name = "0" OrElse Used OrElse String.Equals(Name, Doc.GetVariable("CLAYER"), StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Layer " & Name & " cannot be deleted")
        End If
        Doc.Layers.List.Remove(Me)
    End Sub
End Class

''' <summary>
''' The red, green and blue of colour index 1 to 7.
''' </summary>
Public Class CadColor
    Public ReadOnly Red, Green, Blue As Integer

    Sub New(index As Integer)
        ' Only indexes 1 to 7 have a colour here, and any other index throws, where AutoCAD gives
        ' red, green and blue for every index from 1 to 255.
        Dim rgb = {&HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF}(index - 1)
        Red = rgb >> 16 : Green = (rgb >> 8) And 255 : Blue = rgb And 255
    End Sub
End Class

Public Class CadTextStyles
    Private ReadOnly List As New List(Of CadTextStyle) From {New CadTextStyle With {.Name = "Standard"}}

    ''' <summary>
    ''' An error when there is no style of that name.
    ''' </summary>
    Public Function Item(name As String) As CadTextStyle
        Dim found = List.Find(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        If found Is Nothing Then Throw New ArgumentException("No text style named " & name)
        Return found
    End Function

    Public Function Add(name As String) As CadTextStyle
        Dim style As New CadTextStyle With {.Name = name}
        List.Add(style)
        Return style
    End Function
End Class

Public Class CadTextStyle
    Public Name, BigFontFile, FontFile As String
    Public Height As Double
    Public Width As Double = 1
    Private Typeface As String = ""
    Private Bold, Italic As Boolean
    Private Charset, PitchAndFamily As Integer

    Public Sub GetFont(ByRef typeface As String, ByRef bold As Boolean, ByRef italic As Boolean, ByRef charset As Integer, ByRef pitchAndFamily As Integer)
        typeface = Me.Typeface : bold = Me.Bold : italic = Me.Italic : charset = Me.Charset : pitchAndFamily = Me.PitchAndFamily
    End Sub

    Public Sub SetFont(typeface As String, bold As Boolean, italic As Boolean, charset As Integer, pitchAndFamily As Integer)
        Me.Typeface = typeface : Me.Bold = bold : Me.Italic = italic : Me.Charset = charset : Me.PitchAndFamily = pitchAndFamily
    End Sub
End Class

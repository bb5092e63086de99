''' <summary>
''' Wraps a late-bound CAD application object held in the shared CadObj field and offers shared
''' helpers to read and set system variables, send commands and add model-space entities. CadObj
''' must be assigned before any member is called, since every member uses it directly or through
''' SetVariable. The drawing helpers pass their arguments straight to the model space and wrap the
''' returned object in Entity. The three Active subs each write one fixed system variable through
''' SetVariable.
''' </summary>
Public Class Document

    ''' <summary>
    ''' Late-bound, so member names and argument types are checked only at run time, and a missing
    ''' member raises an error at the call.
    ''' </summary>
    Public Shared CadObj As Object

    Public Shared ReadOnly Property Utility
        Get
            Utility = CadObj.Utility
        End Get
    End Property

    Public Shared Function GetVariable(ByVal name As String)
        Return CadObj.GetVariable(name)
    End Function

    Public Shared Sub SetVariable(ByVal name As String, ByVal value As Object)
        CadObj.SetVariable(name, value)
    End Sub

    ''' <summary>
    ''' Envia comando para o CAD
    ''' </summary>
    ''' <param name="value">Comando a ser enviado</param>
    Public Shared Sub SendCommand(ByVal value As String)
        ' Appends a carriage return so the command text is ended as if Enter were pressed.
        CadObj.SendCommand(value & vbCr)
    End Sub

    Public Shared Function HandleToObject(ByVal value As String) As Entity
        Dim o = CadObj.HandleToObject(value)
        ' When the lookup yields Nothing, the function falls through and returns Nothing instead
        ' of an Entity.
        If o IsNot Nothing Then Return New Entity(o)
    End Function

    Public Shared Function AddTextStyle(ByVal Name As String) As TextStyle
        ' If fetching an existing style raises an error, control jumps to Add and a style with
        ' that name is created; otherwise the found style is returned and Add is never reached.
        On Error GoTo Add
        Dim o = CadObj.TextStyles.Item(Name)
        Return New TextStyle(o)
Add:
        o = CadObj.TextStyles.Add(Name)
        Return New TextStyle(o)
    End Function

    ''' <summary>
    ''' ActivePlineW Fixa a largura da polilinha ativa
    ''' </summary>
    ''' <param name="w">Largura final</param>
    Public Shared Sub ActivePlineW(ByVal w As Double)
        SetVariable("PLINEWID", w)
    End Sub

    Public Shared Sub ActiveTextStyle(ByVal name As String)
        SetVariable("TEXTSTYLE", name)
    End Sub

#Region "Desenho"

    Public Shared Function AddLine(ByVal Spt() As Double, ByVal Ept() As Double) As Entity
        Return New Entity(CadObj.ModelSpace.AddLine(Spt, Ept))
    End Function

    Public Shared Function AddText(ByVal Text As String, ByVal pt() As Double, ByVal H As Double) As Entity
        Return New Entity(CadObj.ModelSpace.AddText(Text, pt, H))
    End Function

    Public Shared Function AddLightWeightPolyline(ByVal pts() As Double) As Entity
        Return New Entity(CadObj.ModelSpace.AddLightWeightPolyline(pts))
    End Function

    Public Shared Function AddLightWeightPolyline(ByVal pts As List(Of Double())) As Entity
        Dim p As New List(Of Double)
        ' Keeps only the first two coordinates of each point, so {{0,0},{5,2}} becomes {0,0,5,2};
        ' any third element is dropped, and a point with fewer than two elements throws.
        For i As Integer = 0 To pts.Count - 1
            p.Add(pts(i)(0))
            p.Add(pts(i)(1))
        Next
        Return New Entity(CadObj.ModelSpace.AddLightWeightPolyline(p.ToArray))
    End Function

    Public Shared Function AddArc(ByVal Center() As Double, ByVal Radius As Double, ByVal StartAngle As Double, ByVal EndAngle As Double) As Entity
        Return New Entity(CadObj.ModelSpace.AddArc(Center, Radius, StartAngle, EndAngle))
    End Function

    Public Shared Function AddDimAligned(ByVal ExtLine1Point() As Double, ByVal ExtLine2Point() As Double, ByVal TextPosition() As Double) As Entity
        Return New Entity(CadObj.ModelSpace.AddDimAligned(ExtLine1Point, ExtLine2Point, TextPosition))
    End Function

    Public Shared Function InsertBlock(ByVal InsertionPoint() As Double, ByVal Name As String, ByVal Xscale As Double, ByVal Yscale As Double, ByVal ZScale As Double, ByVal Rotation As Double) As Entity
        Return New Entity(CadObj.ModelSpace.InsertBlock(InsertionPoint, Name, Xscale, Yscale, ZScale, Rotation))
    End Function

#End Region

    Public Shared Sub ActiveLayer(ByVal name As String)
        SetVariable("CLAYER", name)
    End Sub

End Class

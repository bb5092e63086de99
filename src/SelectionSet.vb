''' <summary>
''' Wraps a late-bound selection set and forwards each selection method to Select or SelectOnScreen,
''' using a fixed mode code and optional parallel filter arrays. The parameterless constructor
''' deletes any set with the fixed name and then adds a new one with that name, so Delete must pass
''' quietly when no such set exists. Each item is returned as a new Entity wrapper.
''' </summary>
Public Class SelectionSet
    Public CadObj As Object
    Public Sub New(ByVal inobj As Object)
        CadObj = inobj
    End Sub
    Public Sub New()
        ' This runs before CadObj is assigned, which works because Delete finds the set by name
        ' through Document rather than through CadObj.
        Me.Delete()
        CadObj = Document.CadObj.SelectionSets.Add("选择集")
    End Sub
    '选择集里的Entity数量
    Public ReadOnly Property Count() As Integer
        Get
            Return CadObj.Count
        End Get
    End Property
    '返回或索引选择集中指定位置的 Entity 对象
    Default Public ReadOnly Property Item(ByVal i As Integer) As Entity
        Get
            Return New Entity(CadObj.Item(i))
        End Get
    End Property
    Public Sub SelectOnScreen()
        '从屏幕中选择
        CadObj.SelectOnScreen()
    End Sub
    Public Sub SelectOnScreen(ByVal FilterType() As Short, ByVal FilterData() As Object)
        '从屏幕中选择，过滤物体
        CadObj.SelectOnScreen(FilterType, FilterData)
    End Sub
    Public Sub Select1(p1 As Double(), p2 As Double())
        '矩形命令行矩形选择(包括2边界物体)
        CadObj.Select(0, p1, p2)
    End Sub
    Public Sub Select1(p1 As Double(), p2 As Double(),
                  FilterType() As Short, FilterData() As Object)
        '矩形命令行矩形选择(包括2边界物体)，过滤物体
        CadObj.Select(0, p1, p2, FilterType, FilterData)
    End Sub
    Public Sub Select2(p1 As Double(), p2 As Double())
        '框选
        CadObj.Select(1, p1, p2)
    End Sub
    Public Sub Select2(p1 As Double(), p2 As Double(),
                  FilterType() As Short, FilterData() As Object)
        '框选，过滤物体
        CadObj.Select(1, p1, p2, FilterType, FilterData)
    End Sub
    Public Sub Select3()
        '全部物体
        CadObj.Select(5)
    End Sub
    Public Sub Select3(ByVal FilterType As Short(), ByVal FilterData As Object())
        '全部物体，过滤物体
        CadObj.Select(5, , , FilterType, FilterData)
    End Sub
    Public Sub SelectAtPoint(ByVal pt As Double(), ByVal FilterType As Short(), ByVal FilterData As Object())
        '选择点
        CadObj.SelectAtPoint(pt, FilterType, FilterData)
    End Sub
    Public Sub Delete()
        ' Swallows the error raised when no set has that name, as on first construction.
        On Error Resume Next
        Document.CadObj.SelectionSets("选择集").Delete()
    End Sub
    Public Sub SelectTextS()
        ' Creates one-element arrays; group code 0 paired with "TEXT" limits on-screen picking to
        ' TEXT entities.
        Dim FilterType(0) As Short
        Dim FilterData(0) As Object
        FilterType(0) = 0
        FilterData(0) = "TEXT"
        SelectOnScreen(FilterType:=FilterType, FilterData:=FilterData)
    End Sub
End Class

''' <summary>
''' Wraps a late-bound layer object kept in CadObj and passes each property get and set, plus
''' Delete, straight to it with no caching or checks. CadObj is typed Object, so members are
''' resolved at run time, and a wrong object or a missing member fails only when that member is
''' used.
''' </summary>
Public Class Layer
    Public CadObj As Object
    Public Sub New(ByVal inobj As Object)
        ' Nothing is checked here; passing Nothing fails only at the first property access.
        CadObj = inobj
    End Sub
    '图层名称
    Public Property Name As String
        Get
            Return CadObj.Name
        End Get
        Set(value As String)
            CadObj.Name = value
        End Set
    End Property
    '图层颜色,可用ColorIndex枚举
    Public Property Color As Integer
        Get
            Return CadObj.Color
        End Get
        Set(value As Integer)
            CadObj.Color = value
        End Set
    End Property
    Public Property Freeze() As Boolean
        Get
            '冻结
            Return CadObj.Freeze
        End Get
        Set(ByVal value As Boolean)
            CadObj.Freeze = value
        End Set
    End Property
    Public Property LayerOn() As Boolean
        Get
            Return CadObj.LayerOn
        End Get
        Set(ByVal value As Boolean)
            CadObj.LayerOn = value
        End Set
    End Property
    Public Property Lock() As Boolean
        Get
            '锁定
            Return CadObj.Lock
        End Get
        Set(ByVal value As Boolean)
            CadObj.Lock = value
        End Set
    End Property
    Public Property Plottable() As Boolean
        Get
            '打印
            Return CadObj.Plottable
        End Get
        Set(ByVal value As Boolean)
            CadObj.Plottable = value
        End Set
    End Property
    Public Property ViewportDefault() As Boolean
        Get
            '视口涂层默认
            Return CadObj.ViewportDefault
        End Get
        Set(ByVal value As Boolean)
            CadObj.ViewportDefault = value
        End Set
    End Property
    Public ReadOnly Property Used() As Boolean
        Get
            '已使用
            Return CadObj.Used
        End Get
    End Property
    ''' <summary>
    ''' Builds a three-element array ordered red, green, blue, reading TrueColor again for each
    ''' component.
    ''' </summary>
    Public ReadOnly Property TrueColor As Long()
        Get
            '获取图层真彩色
            Return {CadObj.TrueColor.Red, CadObj.TrueColor.Green, CadObj.TrueColor.Blue}
        End Get
    End Property
    ''' <summary>
    ''' Removes the layer through the wrapped object; the wrapper keeps its CadObj reference
    ''' afterwards.
    ''' </summary>
    Public Sub Delete()
        CadObj.Delete()
    End Sub
End Class

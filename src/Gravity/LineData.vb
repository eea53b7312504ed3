' Line segment of two vertices with a colour and a material; both constructors and Clone give each
' instance its own clones of the vertices and material.
Namespace Gravity
Public Class LineData
    Implements ICloneable
    Public v(1) As Vector
    Public vcol As Color
    Public mtr As Material
    '-------------------------------------------
    '初期化
    '頂点はすべてのローカル座標変換をしたあとのワールド座標の値を使用します。
    '-------------------------------------------
    Public Sub New()
        For i As Integer = 0 To 1
            v(i) = New Vector(4, True)
        Next
        vcol = Color.White
        mtr = New Material
    End Sub
    ''' <summary>
    ''' pv needs at least two elements; any beyond index 1 are ignored.
    ''' </summary>
    Public Sub New(ByVal pv() As Vector, ByVal pvc As Color, ByVal pm As Material)
        For i As Integer = 0 To 1
            v(i) = CType(pv(i).Clone, Vector)
        Next
        vcol = pvc
        mtr = CType(pm.Clone, Material)
    End Sub
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim m As New LineData
        For i As Integer = 0 To 1
            m.v(i) = CType(v(i).Clone, Vector)
        Next
        m.vcol = vcol
        m.mtr = CType(mtr.Clone, Material)
        Clone = m
    End Function
End Class
End Namespace

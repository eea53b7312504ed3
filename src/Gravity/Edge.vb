Namespace Gravity
''' <summary>
''' Outcode bits of Render3D.SeqCode, tested in LineClippedPoint.
''' </summary>
Public Enum Edge
    LEFT = 1
    RIGHT = 2
    TOP = 4
    BOTTOM = 8
End Enum
End Namespace

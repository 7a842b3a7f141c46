' Stand-in for the CAD system's geometry types (namespace Autodesk.AutoCAD.Geometry): plain value
' holders with the members that CADAutoSign uses. No CAD system is rebuilt here.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d, Xaxis As Vector3d, Yaxis As Vector3d
        Public Sub New(ByVal origin As Point3d, ByVal xAxis As Vector3d, ByVal yAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis
        End Sub
    End Structure

End Namespace

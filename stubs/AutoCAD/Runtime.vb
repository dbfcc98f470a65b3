' Stand-in for AutoCAD (a CAD host, not rebuilt): the Runtime, Colors and Geometry types that the add-in uses.
Namespace Autodesk.AutoCAD.Runtime

  Public Interface IExtensionApplication
    Sub Initialize()
    Sub Terminate()
  End Interface

  <Flags()> Public Enum CommandFlags
    UsePickSet = 2
    Session = &H200000
    Interruptible = &H100000
    NoBlockEditor = &H8000000
  End Enum

  <AttributeUsage(AttributeTargets.Method)> Public Class CommandMethodAttribute
    Inherits Attribute
    Public ReadOnly GlobalName As String
    ''' <summary>
    ''' Flags are kept, but the host here never reads them, so Session, UsePickSet and the others
    ''' change nothing; in AutoCAD they set how and where the command runs.
    ''' </summary>
    Public ReadOnly Flags As CommandFlags
    Public Sub New(ByVal GlobalName As String)
      Me.GlobalName = GlobalName
    End Sub
    Public Sub New(ByVal GlobalName As String, ByVal Flags As CommandFlags)
      Me.GlobalName = GlobalName
      Me.Flags = Flags
    End Sub
  End Class

End Namespace

Namespace Autodesk.AutoCAD.Colors

  Public Enum ColorMethod
    ByBlock = 193
    ByLayer = 192
    ByAci = 195
  End Enum

  Public Class Color
    Public ReadOnly ColorMethod As ColorMethod
    Public ReadOnly ColorIndex As Short
    Private Sub New(ByVal ColorMethod As ColorMethod, ByVal ColorIndex As Short)
      Me.ColorMethod = ColorMethod
      Me.ColorIndex = ColorIndex
    End Sub
    Public Shared Function FromColorIndex(ByVal ColorMethod As ColorMethod, ByVal ColorIndex As Short) As Color
      Return New Color(ColorMethod, ColorIndex)
    End Function
    Public Overrides Function ToString() As String
      If ColorMethod = ColorMethod.ByAci Then Return ColorIndex.ToString
      Return ColorMethod.ToString.ToUpper
    End Function
  End Class

End Namespace

Namespace Autodesk.AutoCAD.Geometry

  Public Structure Point3d
    Public ReadOnly X As Double, Y As Double, Z As Double
    Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
      Me.X = X : Me.Y = Y : Me.Z = Z
    End Sub
    Public Function TransformBy(ByVal M As Matrix3d) As Point3d
      Dim sx As Double = X * M.Scale.X, sy As Double = Y * M.Scale.Y
      Return New Point3d(M.Origin.X + sx * Math.Cos(M.Rotation) - sy * Math.Sin(M.Rotation),
                         M.Origin.Y + sx * Math.Sin(M.Rotation) + sy * Math.Cos(M.Rotation), M.Origin.Z + Z * M.Scale.Z)
    End Function
    Public Overrides Function ToString() As String
      Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", X, Y, Z)
    End Function
  End Structure

  Public Structure Scale3d
    Public ReadOnly X As Double, Y As Double, Z As Double
    Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
      Me.X = X : Me.Y = Y : Me.Z = Z
    End Sub
  End Structure

  ''' <summary>
  ''' Only the transforms of block references: scale, then rotation about Z, then the move to Origin.
  ''' </summary>
  Public Structure Matrix3d
    Public ReadOnly Origin As Point3d, Scale As Scale3d, Rotation As Double
    Public Sub New(ByVal Origin As Point3d, ByVal Scale As Scale3d, ByVal Rotation As Double)
      Me.Origin = Origin : Me.Scale = Scale : Me.Rotation = Rotation
    End Sub
  End Structure

  Public Structure Extents3d
    Public ReadOnly MinPoint As Point3d, MaxPoint As Point3d
    Public Sub New(ByVal MinPoint As Point3d, ByVal MaxPoint As Point3d)
      Me.MinPoint = MinPoint : Me.MaxPoint = MaxPoint
    End Sub
  End Structure

End Namespace

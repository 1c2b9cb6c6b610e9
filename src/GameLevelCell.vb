Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Partial Public Class GameLevel

    ''' <summary>
    ''' Adds one tile's triangles to mVertex: the top square at height 0 in the tile's colour, and a
    ''' darker wall one unit deep on each side marked by Before (left), After (right) and Below (the
    ''' row before is a hole). A hole adds nothing.
    ''' </summary>
    Private Sub CreateCell(ByVal x As Integer, ByVal y As Integer, ByVal colour As Color, ByVal Before As Boolean, ByVal After As Boolean, ByVal Below As Boolean)
        If colour = JumpType.Hole Then Exit Sub

        Dim x0 As Single = x * mUnitSize, x1 As Single = (x + 1) * mUnitSize
        Dim z0 As Single = y * mUnitSize, z1 As Single = (y + 1) * mUnitSize
        Dim h As Single = -mUnitSize
        Dim wall As New Color(colour.ToVector3() * 0.6F)

        AddQuad(New Vector3(x0, 0, z0), New Vector3(x1, 0, z0), New Vector3(x1, 0, z1), New Vector3(x0, 0, z1), colour)
        If Before Then AddQuad(New Vector3(x0, 0, z0), New Vector3(x0, 0, z1), New Vector3(x0, h, z1), New Vector3(x0, h, z0), wall)
        If After Then AddQuad(New Vector3(x1, 0, z0), New Vector3(x1, h, z0), New Vector3(x1, h, z1), New Vector3(x1, 0, z1), wall)
        If Below Then AddQuad(New Vector3(x0, 0, z0), New Vector3(x0, h, z0), New Vector3(x1, h, z0), New Vector3(x1, 0, z0), wall)
    End Sub

    ''' <summary>
    ''' Two triangles, p0 p1 p3 and p1 p2 p3, wound clockwise as seen from the side the quad faces.
    ''' </summary>
    Private Sub AddQuad(ByVal p0 As Vector3, ByVal p1 As Vector3, ByVal p2 As Vector3, ByVal p3 As Vector3, ByVal colour As Color)
        Dim intStart As Integer = 0
        If mVertex IsNot Nothing Then intStart = mVertex.Length
        ReDim Preserve mVertex(intStart + 5)
        mVertex(intStart) = New VertexPositionColor(p0, colour)
        mVertex(intStart + 1) = New VertexPositionColor(p1, colour)
        mVertex(intStart + 2) = New VertexPositionColor(p3, colour)
        mVertex(intStart + 3) = New VertexPositionColor(p1, colour)
        mVertex(intStart + 4) = New VertexPositionColor(p2, colour)
        mVertex(intStart + 5) = New VertexPositionColor(p3, colour)
    End Sub

End Class

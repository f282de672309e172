Imports System.Numerics

Namespace Core.Scene.SceneGraph
''' OutlineField: a rasterised distance grid of a profile outline.
'''
''' A custom profile's shape function, sampled once on a dense grid and then
''' queried everywhere else.  Away from the outline the bilinearly interpolated
''' value is used, moved Slack cells toward zero; close to the outline, and off
''' the grid when asked, the exact distance (CustomProfile.Distance) is measured.
Public NotInheritable Class OutlineField
    Public Const Size As Integer = 64
    Public Const Clear As Single = 2.0F
    Public Const Slack As Single = 0.75F


    Public ReadOnly Origin As Vector2
    Public ReadOnly Cell As Single
    Public ReadOnly Low As Vector2
    Public ReadOnly High As Vector2
    ''' <summary>
    ''' Row-major storage: row runs along Y and column along X, indexed row * Size + column.
    ''' </summary>
    Public ReadOnly Values(Size * Size - 1) As Single

    'Build from a flat outline of x, y pairs: bounds, padded origin, cell, then sampling.
    Public Sub New(outline() As Single)
        Dim vertexCount As Integer = outline.Length \ 2
        Low = New Vector2(Single.MaxValue)
        High = New Vector2(Single.MinValue)
        For i As Integer = 0 To vertexCount - 1
            Dim vertex As Vector2 = CustomProfile.Vertex(outline, i)
            Low = Vector2.Min(Low, vertex)
            High = Vector2.Max(High, vertex)
        Next i

        ' Square grid over the outline's bounds, padded by a quarter of the span on each side.
        Dim span As Single = Math.Max(High.X - Low.X, High.Y - Low.Y)
        ' The tiny addend keeps Cell above zero when every vertex coincides; for span 4, pad is
        ' about 1, extent about 6 and Cell 6/63, about 0.095.
        Dim pad As Single = 0.25F * span + 0.000001F
        Dim extent As Single = span + 2.0F * pad
        Origin = (Low + High) * 0.5F - New Vector2(extent * 0.5F)
        ' Size samples per side span Size - 1 intervals, so the last sample lands on the far edge.
        Cell = extent / (Size - 1)

        ' Sample the exact distance at every grid point.
        For row As Integer = 0 To Size - 1
            For column As Integer = 0 To Size - 1
                Values(row * Size + column) = CustomProfile.Distance(Origin + New Vector2(column, row) * Cell,
                                                                       outline, Single.NaN)
            Next column
        Next row
    End Sub

    'Lower and upper bounds on the true distance at a point.
    Public Sub Range(point As Vector2, outline() As Single, ByRef least As Single, ByRef most As Single,
                      Optional exactWithin As Single = 0.0F)
        Dim measured, offGrid As Boolean
        Dim value As Single = Lookup(point, outline, exactWithin, measured, offGrid)

        ' An interpolated value far from the outline is widened by a guard band on its far side.
        If offGrid AndAlso Not measured Then
            least = value
            most = Single.PositiveInfinity
        ElseIf Not offGrid AndAlso Math.Abs(value) > 1.25F * Cell AndAlso
                (Not measured OrElse Not exactWithin > 0.0F) Then
            ' The guard band lies on the side away from zero, opposite the Slack shift applied in
            ' Lookup.
            Dim guard = 1.5F * Cell
            If value > 0.0F Then
                least = value : most = value + guard
            Else
                least = value - guard : most = value
            End If
        Else
            ' A measured or near-outline value is returned as both bounds.
            least = value
            most = value
        End If
    End Sub

    'Distance at a point: the grid lookup, or the exact walk where it is needed.
    Public Function Distance(point As Vector2, outline() As Single, Optional exactWithin As Single = 0.0F) As Single
        Dim measured, offGrid As Boolean
        Return Lookup(point, outline, exactWithin, measured, offGrid)
    End Function

    'The interpolated value, or the exact walk near the outline, for non-finite points, and off the grid
    'within exactWithin.
    Private Function Lookup(point As Vector2, outline() As Single, exactWithin As Single, ByRef measured As Boolean,
                             ByRef offGrid As Boolean) As Single
        Dim estimate As Single
        Dim cellSpace As Vector2 = (point - Origin) / Cell
        measured = False
        offGrid = False
        If Not Single.IsFinite(cellSpace.X) OrElse Not Single.IsFinite(cellSpace.Y) Then
            ' A non-finite coordinate has no grid index: answer with the exact walk.
            measured = True : estimate = CustomProfile.Distance(point, outline, Single.NaN)
            Return estimate
        End If

        ' Off grid: the distance to the outline's bounding box, unless within exactWithin.
        If cellSpace.X < 0.0F OrElse cellSpace.Y < 0.0F OrElse
                cellSpace.X > Size - 1 OrElse cellSpace.Y > Size - 1 Then
            offGrid = True
            ' The distance to the outline's bounding box never exceeds the distance to the
            ' outline, so it serves as a lower bound.
            Dim offGridLow As Single = Vector2.Max(Vector2.Max(Low - point, point - High), Vector2.Zero).Length()
            If offGridLow > exactWithin Then
                estimate = offGridLow
                Return estimate
            End If

            ' Close enough to need the exact answer.
            measured = True : estimate = CustomProfile.Distance(point, outline, Single.NaN)
            Return estimate
        End If

        ' Clamp so the top and right edges interpolate within the last cell.
        Dim column As Integer = Math.Min(CInt(Math.Floor(cellSpace.X)), Size - 2)
        Dim row As Integer = Math.Min(CInt(Math.Floor(cellSpace.Y)), Size - 2)
        Dim shiftX As Single = cellSpace.X - column
        Dim shiftY As Single = cellSpace.Y - row
        Dim cornerIndex As Integer = row * Size + column
        estimate = (Values(cornerIndex) * (1.0F - shiftX) + Values(cornerIndex + 1) * shiftX) * (1.0F - shiftY) +
                 (Values(cornerIndex + Size) * (1.0F - shiftX) + Values(cornerIndex + Size + 1) * shiftX) * shiftY

        ' Far from the outline the interpolated value is moved Slack cells toward zero.
        If Math.Abs(estimate) > Math.Max(Clear * Cell, exactWithin) Then
            ' With Cell 0.1, an interpolated 0.5 becomes 0.425; a negative value moves up by the
            ' same amount.
            estimate = estimate - Math.Sign(estimate) * Slack * Cell
        Else
            ' Near the outline, measure with the exact walk.
            measured = True : estimate = CustomProfile.Distance(point, outline, Single.NaN)
        End If
        Return estimate

    End Function

End Class
End Namespace

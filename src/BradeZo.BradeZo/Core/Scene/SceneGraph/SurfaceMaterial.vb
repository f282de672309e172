Imports System.Numerics

Namespace Core.Scene.SceneGraph

    ''' <summary>
    ''' The surface quality of a part or a paint sample: a base colour, metallic, roughness and
    ''' emission factors, the image each texture slot is put on, and the mapping, tiling and
    ''' normal strength by which those images are placed, together with transmission and a
    ''' refractive index for the translucency of a body, the height amount and mid level of the
    ''' height slot, and a texture scale, rotation and shift applied to the mapping coordinate.
    ''' </summary>
    Public NotInheritable Class SurfaceMaterial
        Implements IEquatable(Of SurfaceMaterial)

        ''' <summary>
        ''' The length of _maps; its indices follow TextureSlot.
        ''' </summary>
        Public Const SlotCount As Integer = 7

        ''' <summary>A plain unmapped dielectric surface.</summary>
        Public Shared ReadOnly [Default] As New SurfaceMaterial(New Vector3(0.625F, 0.75F, 0.625F), 0.0F, 0.5F, 0.0F, TextureMapping.Uv, 1.0F, 1.0F, Nothing)

        Public ReadOnly Color As Vector3
        Public ReadOnly Metallic As Single
        Public ReadOnly Roughness As Single
        Public ReadOnly Emission As Single
        Public ReadOnly Mapping As TextureMapping
        Public ReadOnly Tiling As Single
        Public ReadOnly NormalStrength As Single
        Public ReadOnly Transmission As Single
        Public ReadOnly RefractiveIndex As Single

        ''' <summary>The height amount carried on the height slot, in surface units.</summary>
        Public ReadOnly HeightAmount As Single

        ''' <summary>The height the surface is taken to be modelled about, the level of zero height.</summary>
        Public ReadOnly HeightMid As Single

        ''' <summary>How large the texture is laid on the surface, the divisor of its mapping coordinate.</summary>
        Public ReadOnly UvScale As Vector2

        ''' <summary>How far the texture is shifted over the surface.</summary>
        Public ReadOnly UvOffset As Vector2

        ''' <summary>The rotation of the texture in place on the surface, in degrees.</summary>
        Public ReadOnly UvRotation As Single

        ' One image path for each slot, in TextureSlot order, empty when unused.
        Private ReadOnly _maps As String()

        Public Sub New(color As Vector3, metallic As Single, roughness As Single, emission As Single,
                       mapping As TextureMapping, tiling As Single, normalStrength As Single,
                       maps As String(), Optional transmission As Single = 0.0F,
                       Optional refractiveIndex As Single = 1.5F, Optional heightAmount As Single = 0.05F,
                       Optional heightMid As Single = 0.5F, Optional uvScale As Vector2? = Nothing,
                       Optional uvOffset As Vector2? = Nothing, Optional uvRotation As Single = 0.0F)
            Me.Color = color : Me.Metallic = metallic : Me.Roughness = roughness
            Me.Emission = emission : Me.Mapping = mapping : Me.Tiling = tiling
            Me.NormalStrength = normalStrength : Me.Transmission = transmission : Me.RefractiveIndex = refractiveIndex
            Me.HeightAmount = heightAmount : Me.HeightMid = heightMid
            Me.UvScale = If(uvScale, Vector2.One) : Me.UvOffset = If(uvOffset, Vector2.Zero)
            Me.UvRotation = uvRotation
            _maps = New String(SlotCount - 1) {}
            For i As Integer = 0 To SlotCount - 1
                ' Always exactly SlotCount entries and never Nothing: missing or Nothing entries
                ' become empty and extra ones are dropped. HasMaps, HeightReach and
                ' ValidationError read Length without a null check on that basis.
                _maps(i) = If(maps IsNot Nothing AndAlso i < maps.Length, If(maps(i), ""), "")
            Next
        End Sub

        ''' <summary>The image in a given slot, empty when unused.</summary>
        Public Function Map(slot As TextureSlot) As String
            ' A slot value outside 0 to SlotCount - 1 throws IndexOutOfRangeException.
            Return _maps(CInt(slot))
        End Function

        ''' <summary>The image each slot is put on, in TextureSlot order.</summary>
        Public Function Maps() As String()
            ' A copy, so callers cannot change this material through the returned array.
            Return CType(_maps.Clone(), String())
        End Function

        ''' <summary>True when at least one slot is in use.</summary>
        Public ReadOnly Property HasMaps As Boolean
            Get
                Return _maps.Any(Function(path As String) path.Length > 0)
            End Get
        End Property

        ''' <summary>The same surface with one image replaced, Nothing empties the slot.</summary>
        Public Function WithMap(slot As TextureSlot, path As String) As SurfaceMaterial
            Dim paths As String() = Maps()
            ' Only the copy changes, and the constructor copies again, so this material stays as
            ' it was.
            paths(CInt(slot)) = If(path, "")
            Return New SurfaceMaterial(Color, Metallic, Roughness, Emission, Mapping, Tiling, NormalStrength, paths, Transmission, RefractiveIndex, HeightAmount, HeightMid, UvScale, UvOffset, UvRotation)
        End Function

        ''' <summary>A separate material with the same values.</summary>
        Public Function Clone() As SurfaceMaterial
            Return New SurfaceMaterial(Color, Metallic, Roughness, Emission, Mapping, Tiling, NormalStrength, _maps, Transmission, RefractiveIndex, HeightAmount, HeightMid, UvScale, UvOffset, UvRotation)
        End Function

        ''' <summary>The texture matrix built from this material's scale, rotation and shift.</summary>
        Public ReadOnly Property Place As Matrix3x2
            Get
                ' System.Numerics multiplies row vectors, so the scale applies first, then the
                ' rotation, then the shift. With scale 2, no rotation and shift (0.25, 0), the
                ' point (1, 1) maps to (0.5, 0.5), then (0.25, 0.5).
                Return Matrix3x2.CreateScale(1.0F / UvScale.X, 1.0F / UvScale.Y) * Matrix3x2.CreateRotation(-UvRotation * MathF.PI / 180.0F) * Matrix3x2.CreateTranslation(-UvOffset)
            End Get
        End Property

        ''' <summary>The height a height mapped surface reaches above or below its mean, the amount at the stronger side.</summary>
        Public ReadOnly Property HeightReach As Single
            Get
                ' Only a non-empty path at index 6 gives any height. Amount 0.05 with mid 0.5
                ' reaches 0.025; with mid 0.2 the stronger side is 0.8, giving 0.04.
                Return If(_maps(CInt(TextureSlot.Height)).Length <> 0, HeightAmount * MathF.Max(HeightMid, 1.0F - HeightMid), 0.0F)
            End Get
        End Property

        ''' <summary>Why this material cannot be used, Nothing when it can.</summary>
        Public Function ValidationError() As String
            Dim unit As Func(Of Single, Boolean) = Function(value As Single) Single.IsFinite(value) AndAlso value >= 0.0F AndAlso value <= 1.0F
            If Not (unit(Color.X) AndAlso unit(Color.Y) AndAlso unit(Color.Z)) Then Return "Each part of a material's colour must be between 0 and 1."
            If Not unit(Metallic) OrElse Not unit(Roughness) Then Return "Metallic and roughness must be between 0 and 1."
            If Not Single.IsFinite(Emission) OrElse Emission < 0.0F OrElse Emission > 100.0F Then Return "Emission must be between 0 and 100."
            If Not System.Enum.IsDefined(GetType(TextureMapping), Mapping) Then Return "Unknown texture mapping."
            If Not Single.IsFinite(Tiling) OrElse Tiling < 0.0001F OrElse Tiling > 10000.0F Then Return "Tiling must be between 0.0001 and 10000."
            If Not Single.IsFinite(NormalStrength) OrElse NormalStrength < 0.0F OrElse NormalStrength > 10.0F Then Return "Normal strength must be between 0 and 10."
            If Not unit(Transmission) Then Return "Transmission must be between 0 and 1."
            If Not Single.IsFinite(HeightAmount) OrElse HeightAmount < 0.0F OrElse HeightAmount > 1000.0F Then Return "The height amount must be between 0 and 1000."
            If Not unit(HeightMid) Then Return "The height mid level must be between 0 and 1."
            Dim scaleValid As Func(Of Single, Boolean) = Function(value As Single) Single.IsFinite(value) AndAlso value >= 0.0001F AndAlso value <= 10000.0F
            ' The scale is a divisor in Place, so it must stay away from zero.
            If Not (scaleValid(UvScale.X) AndAlso scaleValid(UvScale.Y)) Then Return "The texture scale must be between 0.0001 and 10000."
            Dim shiftValid As Func(Of Single, Boolean) = Function(value As Single) Single.IsFinite(value) AndAlso MathF.Abs(value) <= 1.0E+6F
            If Not (shiftValid(UvOffset.X) AndAlso shiftValid(UvOffset.Y)) Then Return "The texture shift must be between -1000000 and 1000000."
            If Not Single.IsFinite(UvRotation) OrElse MathF.Abs(UvRotation) > 36000.0F Then Return "The texture rotation must be between -36000 and 36000 degrees."
            If Not Single.IsFinite(RefractiveIndex) OrElse RefractiveIndex < 1.0F OrElse RefractiveIndex > 4.0F Then Return "The refractive index must be between 1 and 4."
            ' Control characters, line breaks among them, are refused, so every path is a single
            ' line.
            If _maps.Any(Function(path As String) path.Length > 1024 OrElse path.Any(Function(character As Char) Char.IsControl(character))) Then Return "A texture path must be one line of at most 1024 characters."
            Return Nothing
        End Function

        Public Overloads Function Equals(other As SurfaceMaterial) As Boolean Implements IEquatable(Of SurfaceMaterial).Equals
            ' Paths compare ordinally, so paths that differ only in case make different materials.
            Return other IsNot Nothing AndAlso Color = other.Color AndAlso Metallic = other.Metallic AndAlso
                   Roughness = other.Roughness AndAlso Emission = other.Emission AndAlso
                   Mapping = other.Mapping AndAlso Tiling = other.Tiling AndAlso
                   NormalStrength = other.NormalStrength AndAlso Transmission = other.Transmission AndAlso
                   RefractiveIndex = other.RefractiveIndex AndAlso
                   HeightAmount = other.HeightAmount AndAlso HeightMid = other.HeightMid AndAlso
                   UvScale = other.UvScale AndAlso UvOffset = other.UvOffset AndAlso
                   UvRotation = other.UvRotation AndAlso _maps.SequenceEqual(other._maps, StringComparer.Ordinal)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, SurfaceMaterial))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' HashCode.Combine takes at most eight values, hence the nesting. Paths that are equal
            ' under ordinal comparison join to the same string, so the hash stays consistent with
            ' Equals.
            Return HashCode.Combine(HashCode.Combine(Color, Metallic, Roughness, Emission, Mapping, Tiling, NormalStrength, String.Join("|", _maps)), UvScale, UvOffset, UvRotation)
        End Function

    End Class

End Namespace

' Holds an immutable rig setup for one node: an IK pole reference, an orient flag, per-axis
' rotation limits in degrees and a list of constraints. The constructor fills in defaults and
' drops null constraints. ValidationError then checks ranges, limit order and count, and returns
' the first problem it finds. Equality covers every field, so IsNone compares against the shared
' default rig.
Imports System.Numerics

Namespace Core.Scene.SceneGraph

Public NotInheritable Class NodeRig
    Implements IEquatable(Of NodeRig)

    ''' <summary>Most constraints one node holds.</summary>
    Public Const MaxConstraints As Integer = 8

    ''' <summary>The bare rig.</summary>
    Public Shared ReadOnly None As New NodeRig()

    Public ReadOnly IkPole As Guid
    Public ReadOnly IkOrient As Boolean
    Public ReadOnly Limited As Boolean
    ''' <summary>The lower rotation limit, per degrees, when limited.</summary>
    Public ReadOnly LimitMin As Vector3
    ''' <summary>The upper rotation limit, per degrees, when limited.</summary>
    Public ReadOnly LimitMax As Vector3

    ''' <summary>The attached constraints.</summary>
    Private ReadOnly _constraints As NodeConstraint()

    Public Sub New(Optional ikPole As Guid = Nothing,
                   Optional ikOrient As Boolean = False,
                   Optional limited As Boolean = False,
                   Optional limitMin As Vector3? = Nothing,
                   Optional limitMax As Vector3? = Nothing,
                   Optional constraints As IEnumerable(Of NodeConstraint) = Nothing)
        Me.IkPole = ikPole
        Me.IkOrient = ikOrient
        Me.Limited = limited
        ' Missing limits default to -180..180 on every axis, so a rig built with no arguments
        ' equals None and passes validation.
        Me.LimitMin = If(limitMin.HasValue, limitMin.Value, New Vector3(-180.0F))
        Me.LimitMax = If(limitMax.HasValue, limitMax.Value, New Vector3(180.0F))
        ' Null entries are dropped and the rest are copied into a private array. The count is not
        ' capped here; only ValidationError reports more than MaxConstraints.
        _constraints = If(constraints Is Nothing,
                          Array.Empty(Of NodeConstraint)(),
                          constraints.Where(Function(c) c IsNot Nothing).ToArray())
    End Sub

    Public Function Constraints() As NodeConstraint()
        ' Returns a copy, so callers cannot reorder or replace the stored entries.
        Return DirectCast(_constraints.Clone(), NodeConstraint())
    End Function

    ''' <summary>The attached constraints.</summary>
    Public ReadOnly Property ConstraintCount As Integer
        Get
            Return _constraints.Length
        End Get
    End Property

    Public ReadOnly Property IsNone As Boolean
        Get
            ' A rig with non-default limits is not None even when Limited is False.
            Return Equals(None)
        End Get
    End Property

    Public ReadOnly Property Moves As Boolean
        Get
            ' IkPole and IkOrient play no part here.
            Return Limited OrElse _constraints.Length > 0
        End Get
    End Property

    Public Function ValidationError() As String
        ' For example, a LimitMax.Y of 400 fails here, before the order check runs.
        For Each v As Single In {LimitMin.X, LimitMin.Y, LimitMin.Z, LimitMax.X, LimitMax.Y, LimitMax.Z}
            If Not Single.IsFinite(v) OrElse MathF.Abs(v) > 360.0F Then
                Return "Rotation limits must be between -360 and 360 degrees."
            End If
        Next
        ' Equal least and most values pass, which fixes that axis.
        If LimitMin.X > LimitMax.X OrElse LimitMin.Y > LimitMax.Y OrElse LimitMin.Z > LimitMax.Z Then
            Return "Each rotation limit's least must not be above its most."
        End If
        If _constraints.Length > NodeRig.MaxConstraints Then
            Return $"A node has at most {NodeRig.MaxConstraints} constraints."
        End If
        For Each c As NodeConstraint In _constraints
            ' Catches kinds cast from integers outside the enum.
            If Not [Enum].IsDefined(GetType(ConstraintKind), c.Kind) Then
                Return "Unknown constraint."
            End If
            ' Both 0 and 1 are accepted; NaN fails the IsFinite test.
            If Not Single.IsFinite(c.Influence) OrElse c.Influence < 0.0F OrElse c.Influence > 1.0F Then
                Return "A constraint's influence must be between 0 and 1."
            End If
        Next
        ' Nothing means no problem was found.
        Return Nothing
    End Function

    Public Overloads Function Equals(other As NodeRig) As Boolean Implements IEquatable(Of NodeRig).Equals
        Return other IsNot Nothing AndAlso
               IkPole = other.IkPole AndAlso
               IkOrient = other.IkOrient AndAlso
               Limited = other.Limited AndAlso
               LimitMin = other.LimitMin AndAlso
               LimitMax = other.LimitMax AndAlso
               _constraints.SequenceEqual(other._constraints)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, NodeRig))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Only the constraint count is hashed. Rigs that differ only in constraint contents share
        ' a hash, but Equals still tells them apart.
        Return HashCode.Combine(IkPole, IkOrient, Limited, LimitMin, LimitMax, _constraints.Length)
    End Function
End Class

End Namespace

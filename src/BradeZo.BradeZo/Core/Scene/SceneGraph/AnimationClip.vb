' Two immutable records for scene animation: a clip named together with its source, and a strip
' that places a clip, by index, on a timeline with start, length, trim, speed and two flags. Both
' compare by value over every field they store, with hash codes kept in step with Equals. A strip
' is built without checks, so callers ask ValidationError before taking one.
Imports System.Numerics

Namespace Core.Scene.SceneGraph

    Public NotInheritable Class AnimationClip
        Implements IEquatable(Of AnimationClip)

        Public ReadOnly Name As String, Source As String

        Public Sub New(name As String, source As String)
            ' A null, empty or whitespace name becomes "Clip", and any other name loses its outer
            ' spaces, so " Walk " and "Walk" make equal clips.
            Me.Name = If(String.IsNullOrWhiteSpace(name), "Clip", name.Trim())
            ' A null source is stored as an empty string, so Equals and GetHashCode can read
            ' Source without null checks.
            Me.Source = If(source, "")
        End Sub

        ''' <summary>
        ''' Equal is a motion and a file and no more: the same motion from another file is
        ''' not the same clip.
        ''' </summary>
        Public Overloads Function Equals(other As AnimationClip) As Boolean Implements IEquatable(Of AnimationClip).Equals
            ' Names go through VB's = operator, while Source ignores case, so "Clips\Run" and
            ' "clips\RUN" count as one file.
            Return other IsNot Nothing AndAlso Name = other.Name AndAlso String.Equals(Source, other.Source, StringComparison.OrdinalIgnoreCase)
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, AnimationClip))
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' Source is lower-cased before hashing so that clips Equals calls equal, differing
            ' only in Source case, share one hash.
            Return HashCode.Combine(Name, Source.ToLowerInvariant())
        End Function
    End Class

    Public NotInheritable Class ClipStrip
        Implements IEquatable(Of ClipStrip)

        ''' <summary>
        ''' ValidationError rejects a negative index but cannot see the clip count, so the upper
        ''' bound is the caller's to keep.
        ''' </summary>
        Public ReadOnly Clip As Integer
        Public ReadOnly Start As Single, Length As Single, Trim As Single, Speed As Single
        Public ReadOnly Property [End] As Single
            Get
                ' For example, Start 2 and Length 3 give End 5; Trim and Speed do not enter it.
                Return Me.Start + Me.Length
            End Get
        End Property

        Public ReadOnly Repeats As Boolean,
                        InPlace As Boolean

        Public Sub New(clip As Integer, start As Single, length As Single,
                       Optional trim As Single = 0, Optional speed As Single = 1,
                       Optional repeats As Boolean = False, Optional inPlace As Boolean = False)
            Me.Clip = clip
            Me.Start = start
            Me.Length = length
            Me.Trim = trim
            Me.Speed = speed
            Me.Repeats = repeats
            Me.InPlace = inPlace
        End Sub

        ''' <summary>Nothing if the strip can be taken, else what is wrong with it.</summary>
        Public Function ValidationError() As String
            If Clip < 0 Then Return "A strip plays one of the character's clips."
            ' IsFinite runs first because NaN would pass the range tests, as every comparison with
            ' NaN is false.
            If Not Single.IsFinite(Start) OrElse Start < 0 OrElse Start > 1000000 Then Return "A strip starts between 0 and one million seconds."
            If Not Single.IsFinite(Length) OrElse Length < 0.01F OrElse Length > 1000000 Then Return "A strip lasts between a hundredth of a second and one million seconds."
            If Not Single.IsFinite(Trim) OrElse Trim < 0 OrElse Trim > 1000000 Then Return "A strip's trim is between 0 and one million seconds."
            If Not Single.IsFinite(Speed) OrElse Speed < 0.01F OrElse Speed > 100 Then Return "A strip plays at 0.01 to 100 times its speed."
            Return Nothing
        End Function
        Public Overloads Function Equals(other As ClipStrip) As Boolean Implements IEquatable(Of ClipStrip).Equals
            ' Floats are compared exactly, so strips whose values came from slightly different
            ' arithmetic are different strips.
            Return other IsNot Nothing AndAlso Clip = other.Clip AndAlso Start = other.Start AndAlso Length = other.Length AndAlso
                   Trim = other.Trim AndAlso Speed = other.Speed AndAlso Repeats = other.Repeats AndAlso InPlace = other.InPlace
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, ClipStrip))
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(Clip, Start, Length, Trim, Speed, Repeats, InPlace)
        End Function

    End Class

End Namespace

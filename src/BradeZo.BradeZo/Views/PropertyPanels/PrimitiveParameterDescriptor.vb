' Exposes one slot of a scene node's PrimitiveParameters Single array as its own Single property,
' with a category, display name, description and range attribute. SceneNodeDynamicDescriptor
' creates one per meaningful slot (three for a box, for example), then swaps each for a copy that
' carries its edit callback via WithEditBoundary. Reads fall back to zero for missing slots.
' Writes copy the array, grow it if needed, enforce a minimum of 0.0001 on the size slots, and
' replace the node's array only when the result differs, after running the callback.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports BradeZo.BradeZo.Core.Scene.SceneGraph

Namespace Views.PropertyPanels
Friend Class PrimitiveParameterDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly _node As SceneNode
    Private ReadOnly _index As Integer
    Private ReadOnly _beforeEdit As Action

    Public Sub New(name As String, node As SceneNode, index As Integer, category As String, description As String, Optional beforeEdit As Action = Nothing)
        MyBase.New(name, BuildAttributes(node, index, category, name, description))
        _node = node
        _index = index
        _beforeEdit = beforeEdit
    End Sub

    ''' <summary>
    ''' Descriptors are immutable, so attaching the callback means building a new descriptor with
    ''' the same name, slot, category and description.
    ''' </summary>
    Public Function WithEditBoundary(beforeEdit As Action) As PrimitiveParameterDescriptor
        Return New PrimitiveParameterDescriptor(Me.Name, _node, _index, Me.Category, Me.Description, beforeEdit)
    End Function

    Private Shared Function BuildAttributes(node As SceneNode, index As Integer, category As String, displayName As String,
                                            description As String) As Attribute()
        Dim list As New List(Of Attribute) From {
            New CategoryAttribute(category),
            New DisplayNameAttribute(displayName),
            New DescriptionAttribute(description)
        }

        ' Every listed primitive kind gets the same range of 0.0001 to 100000; any other kind gets
        ' no range attribute, and PropertyRow then applies no clamping.
        Select Case node.Primitive
            Case SceneNode.PrimitiveType.Sphere,
                 SceneNode.PrimitiveType.Cylinder,
                 SceneNode.PrimitiveType.Torus,
                 SceneNode.PrimitiveType.Capsule,
                 SceneNode.PrimitiveType.Cone
                list.Add(New RangeAttribute(0.0001, 100000.0))
            Case SceneNode.PrimitiveType.Box
                list.Add(New RangeAttribute(0.0001, 100000.0))
        End Select

        Return list.ToArray()
    End Function

    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return GetType(SceneNode)
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return GetType(Single)
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Function GetValue(component As Object) As Object
        Dim values = _node.PrimitiveParameters
        ' The component argument is ignored, and a slot past the end of the array reads as 0, e.g.
        ' index 2 of a two-element array.
        If values Is Nothing OrElse values.Length <= _index Then
            Return 0F
        End If
        Return values(_index)
    End Function

    Public Overrides Sub ResetValue(component As Object)
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
        Dim floatVal As Single

        ' Double and Integer are unboxed before narrowing; anything else goes through CSng, with
        ' Nothing treated as 0.
        If TypeOf value Is Double Then
            floatVal = CSng(CDbl(value))
        ElseIf TypeOf value Is Integer Then
            floatVal = CInt(value)
        Else
            floatVal = CSng(If(value, 0.0F))
        End If

        ' NaN and infinities are rejected with an exception before the array is touched.
        If Not Single.IsFinite(floatVal) Then
            Throw New ArgumentOutOfRangeException(NameOf(value), "Parameters must be finite.")
        End If

        If _node.PrimitiveParameters.Length <= _index OrElse _node.PrimitiveParameters(_index) <> floatVal Then
            ' Works on a copy so the node's array is replaced as a whole rather than edited in
            ' place.
            Dim current = CType(If(_node.PrimitiveParameters, Array.Empty(Of Single)()).Clone(), Single())

            If current.Length <= _index Then
                ' Writing past the end grows the copy and new slots start at 0, e.g. setting index
                ' 2 on [1] gives [1, 0, value].
                Array.Resize(current, _index + 1)
            End If

            current(_index) = floatVal

            ' Clamps the size slots to at least 0.0001. Example: a box [1, 2, 3] with index 1 set
            ' to -5 becomes [1, 0.0001, 3]. The sphere case needs no length check because the copy
            ' holds at least index+1 slots.
            Select Case _node.Primitive
                Case SceneNode.PrimitiveType.Sphere
                    current(0) = Math.Max(current(0), 0.0001F)
                Case SceneNode.PrimitiveType.Box
                    If current.Length > 0 Then current(0) = Math.Max(current(0), 0.0001F)
                    If current.Length > 1 Then current(1) = Math.Max(current(1), 0.0001F)
                    If current.Length > 2 Then current(2) = Math.Max(current(2), 0.0001F)
                Case SceneNode.PrimitiveType.Cylinder
                    If current.Length > 0 Then current(0) = Math.Max(current(0), 0.0001F)
                    If current.Length > 1 Then current(1) = Math.Max(current(1), 0.0001F)
                Case SceneNode.PrimitiveType.Torus
                    If current.Length > 0 Then current(0) = Math.Max(current(0), 0.0001F)
                    If current.Length > 1 Then current(1) = Math.Max(current(1), 0.0001F)
                Case SceneNode.PrimitiveType.Capsule
                    If current.Length > 0 Then current(0) = Math.Max(current(0), 0.0001F)
                    If current.Length > 1 Then current(1) = Math.Max(current(1), 0.0001F)
                Case SceneNode.PrimitiveType.Cone
                    If current.Length > 0 Then current(0) = Math.Max(current(0), 0.0001F)
                    If current.Length > 1 Then current(1) = Math.Max(current(1), 0.0001F)
            End Select

            ' Clamping can turn the edit back into the stored values, e.g. writing -5 where 0.0001
            ' is already stored; then neither the callback nor the event fires.
            If Not current.SequenceEqual(_node.PrimitiveParameters) Then
                _beforeEdit?.Invoke()

                _node.PrimitiveParameters = CType(current.Clone(), Single())
                OnValueChanged(_node, EventArgs.Empty)
            End If
        End If
    End Sub

    Private Shared Function EnsureSize(arr As Single(), lastIndex As Integer) As Single()
        If arr.Length <= lastIndex Then
            Array.Resize(arr, lastIndex + 1)
        End If
        Return arr
    End Function

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return True
    End Function
End Class
End Namespace

' Presents a scene node to property-grid consumers through ICustomTypeDescriptor, so the grid sees
' the node's own metadata but a reshaped property list. Class-level queries such as attributes,
' converter, events and editor are answered by TypeDescriptor for the node. The property list
' wraps each ordinary property in ForwardingPropertyDescriptor and replaces the raw
' PrimitiveParameters array with named Single properties chosen by the node's primitive kind.
' Every descriptor handed out carries the same beforeEdit callback and writes to the node itself.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports BradeZo.BradeZo.Core.Scene.SceneGraph

Namespace Views.PropertyPanels
Public Class SceneNodeDynamicDescriptor
    Implements ICustomTypeDescriptor

    Private ReadOnly _node As SceneNode
    Private ReadOnly _beforeEdit As Action

    Public Sub New(node As SceneNode, Optional beforeEdit As Action = Nothing)
        _node = node
        _beforeEdit = beforeEdit
    End Sub

    Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(_node)
    End Function

    Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(_node)
    End Function

    Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(_node)
    End Function

    Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(_node)
    End Function

    Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(_node)
    End Function

    Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(_node)
    End Function

    Public Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(_node, editorBaseType)
    End Function

    Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(_node)
    End Function

    Public Function GetEvents(attributes As Attribute()) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(_node, attributes)
    End Function

    Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return BuildProperties(Nothing)
    End Function

    Public Function GetProperties(attributes As Attribute()) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return BuildProperties(attributes)
    End Function

    Private Function BuildProperties(attributes As Attribute()) As PropertyDescriptorCollection
        ' Passing Nothing for attributes returns the unfiltered list; a filter applies only to the
        ' node's ordinary properties, not to the primitive slots added below.
        Dim baseProps = TypeDescriptor.GetProperties(_node, attributes)
        Dim list As New List(Of PropertyDescriptor)()

        For Each pd As PropertyDescriptor In baseProps

            ' The raw array is left out and its slots appear below as separate properties instead;
            ' the ordinal comparison makes the match exact and case-sensitive.
            If Not String.Equals(pd.Name, "PrimitiveParameters", StringComparison.Ordinal) Then
                list.Add(New ForwardingPropertyDescriptor(pd, _node, _beforeEdit))
            End If
        Next

        Dim category = "Primitive"

        ' Slot layout per kind: sphere uses slot 0; box uses 0 to 2 for X, Y and Z; cylinder,
        ' capsule and cone use 0 for radius and 1 for height; torus uses 0 and 1 for major and
        ' minor radius. Any other kind shows no primitive properties.
        Select Case _node.Primitive
            Case SceneNode.PrimitiveType.Sphere
                list.Add(New PrimitiveParameterDescriptor("Radius", _node, 0, category, "Sphere radius"))
            Case SceneNode.PrimitiveType.Box
                list.Add(New PrimitiveParameterDescriptor("Size X", _node, 0, category, "Box width (X)"))
                list.Add(New PrimitiveParameterDescriptor("Size Y", _node, 1, category, "Box height (Y)"))
                list.Add(New PrimitiveParameterDescriptor("Size Z", _node, 2, category, "Box depth (Z)"))
            Case SceneNode.PrimitiveType.Cylinder
                list.Add(New PrimitiveParameterDescriptor("Radius", _node, 0, category, "Cylinder radius"))
                list.Add(New PrimitiveParameterDescriptor("Height", _node, 1, category, "Cylinder height"))
            Case SceneNode.PrimitiveType.Torus
                list.Add(New PrimitiveParameterDescriptor("Major Radius", _node, 0, category, "Torus major radius"))
                list.Add(New PrimitiveParameterDescriptor("Minor Radius", _node, 1, category, "Torus minor radius"))
            Case SceneNode.PrimitiveType.Capsule
                list.Add(New PrimitiveParameterDescriptor("Radius", _node, 0, category, "Capsule radius"))
                list.Add(New PrimitiveParameterDescriptor("Height", _node, 1, category, "Capsule cylinder height"))
            Case SceneNode.PrimitiveType.Cone
                list.Add(New PrimitiveParameterDescriptor("Radius", _node, 0, category, "Cone base radius"))
                list.Add(New PrimitiveParameterDescriptor("Height", _node, 1, category, "Cone height"))
        End Select

        ' The slot descriptors are built without a callback, so each is swapped for a copy
        ' carrying _beforeEdit; the forwarding descriptors already have it.
        For i As Integer = 0 To list.Count - 1
            Dim p = TryCast(list(i), PrimitiveParameterDescriptor)
            If p IsNot Nothing Then
                list(i) = p.WithEditBoundary(_beforeEdit)
            End If
        Next

        ' The True flag makes the returned collection read-only.
        Return New PropertyDescriptorCollection(list.ToArray(), True)
    End Function

    Public Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' Returns the wrapper rather than the node; this still works because every descriptor
        ' produced here ignores its component argument and acts on the node held at construction.
        Return Me
    End Function

    ''' <summary>
    ''' The registered-type variants reuse the regular lookups, so they return the same results,
    ''' including the reshaped property list.
    ''' </summary>
    Public Function GetConverterFromRegisteredType() As TypeConverter Implements ICustomTypeDescriptor.GetConverterFromRegisteredType
        Return GetConverter()
    End Function

    Public Function GetEventsFromRegisteredType() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEventsFromRegisteredType
        Return GetEvents()
    End Function

    Public Function GetPropertiesFromRegisteredType() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetPropertiesFromRegisteredType
        Return GetProperties()
    End Function

    Public ReadOnly Property RequireRegisteredTypes As Boolean? Implements ICustomTypeDescriptor.RequireRegisteredTypes
        Get
            Return Nothing
        End Get
    End Property
End Class
End Namespace

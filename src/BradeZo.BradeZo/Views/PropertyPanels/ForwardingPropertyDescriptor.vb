' Wraps an existing property descriptor so that reads and writes go to one fixed owner object,
' whatever component the caller passes, and runs an optional callback just before each edit.
' SceneNodeDynamicDescriptor uses it for every ordinary node property, so the callback fires
' before the node changes.
Imports System.ComponentModel

Namespace Views.PropertyPanels
Friend Class ForwardingPropertyDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly _inner As PropertyDescriptor
    Private ReadOnly _owner As Object
    Private ReadOnly _beforeEdit As Action

    Public Sub New(inner As PropertyDescriptor, owner As Object, Optional beforeEdit As Action = Nothing)
        ' The base copy constructor takes over the inner descriptor's name and attributes, so
        ' display name, category and range attributes carry through to the grid.
        MyBase.New(inner)
        _inner = inner
        _owner = owner
        _beforeEdit = beforeEdit
    End Sub

    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return _owner.GetType()
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return _inner.IsReadOnly
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return _inner.PropertyType
        End Get
    End Property

    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return _inner.CanResetValue(_owner)
    End Function

    Public Overrides Function GetValue(component As Object) As Object
        Return _inner.GetValue(_owner)
    End Function

    Public Overrides Sub ResetValue(component As Object)
        _beforeEdit?.Invoke()
        _inner.ResetValue(_owner)
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
        ' Writing a value equal to the current one (by Object.Equals) does nothing: no callback,
        ' no write and no ValueChanged event.
        Dim current = _inner.GetValue(_owner)
        If Not Object.Equals(current, value) Then
            _beforeEdit?.Invoke()
            _inner.SetValue(_owner, value)
            OnValueChanged(_owner, EventArgs.Empty)
        End If
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return _inner.ShouldSerializeValue(_owner)
    End Function
End Class
End Namespace

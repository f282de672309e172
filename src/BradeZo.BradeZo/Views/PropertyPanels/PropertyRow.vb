' Presents one property of an object as a bindable row for a property panel. It reports the
' property's kind (boolean, enum, numeric, color) and any range from a RangeAttribute. Its Value
' setter turns loosely typed editor input, mostly strings, into the property's type before writing
' through the descriptor. Input that cannot be parsed leaves the property unchanged, numeric input
' is clamped to the range, and any exception during conversion or writing is swallowed. The
' optional onChanging callback runs first on every set, and PropertyChanged for Value is raised
' only after a write that does not throw.
Imports System
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports System.Windows.Media
Imports BradeZo.Utils.Attributes

Namespace Views.PropertyPanels
Public Class PropertyRow
    Implements INotifyPropertyChanged

    Private ReadOnly _owner As Object
    Private ReadOnly _descriptor As PropertyDescriptor
    ''' <summary>
    ''' Receives the owner and descriptor just before an edit is attempted.
    ''' </summary>
    Private ReadOnly _onChanging As Action(Of Object, PropertyDescriptor)
    Private ReadOnly _hasRange As Boolean
    Private ReadOnly _min As Double
    Private ReadOnly _max As Double

    Public Sub New(owner As Object, descriptor As PropertyDescriptor, Optional onChanging As Action(Of Object, PropertyDescriptor) = Nothing)
        _owner = owner
        _descriptor = descriptor
        _onChanging = onChanging

        ' Range bounds are read once here; without a RangeAttribute, Minimum and Maximum stay 0
        ' and HasRange is False.
        Dim r As RangeAttribute = TryCast(_descriptor.Attributes(GetType(RangeAttribute)), RangeAttribute)
        If r IsNot Nothing Then
            _hasRange = True
            _min = r.Minimum
            _max = r.Maximum
        End If
    End Sub

    Public ReadOnly Property DisplayName As String
        Get
            Return _descriptor.DisplayName
        End Get
    End Property

    Public ReadOnly Property PropertyType As Type
        Get
            Return _descriptor.PropertyType
        End Get
    End Property

    Public ReadOnly Property HasRange As Boolean
        Get
            ' A range only counts for numeric properties, so a range attribute on a string or
            ' boolean property is ignored.
            Return _hasRange AndAlso IsNumeric
        End Get
    End Property

    Public ReadOnly Property Minimum As Double
        Get
            Return _min
        End Get
    End Property

    Public ReadOnly Property Maximum As Double
        Get
            Return _max
        End Get
    End Property

    Public ReadOnly Property IsBoolean As Boolean
        Get
            Return PropertyType Is GetType(Boolean)
        End Get
    End Property

    Public ReadOnly Property IsEnum As Boolean
        Get
            Return PropertyType.IsEnum
        End Get
    End Property

    Public ReadOnly Property IsNumeric As Boolean
        Get
            ' Nullable numerics count as numeric, so Integer? is treated like Integer.
            Dim underlying = If(Nullable.GetUnderlyingType(PropertyType), PropertyType)
            Return underlying Is GetType(Byte) OrElse
                underlying Is GetType(SByte) OrElse
                underlying Is GetType(Short) OrElse
                underlying Is GetType(UShort) OrElse
                underlying Is GetType(Integer) OrElse
                underlying Is GetType(UInteger) OrElse
                underlying Is GetType(Long) OrElse
                underlying Is GetType(ULong) OrElse
                underlying Is GetType(Single) OrElse
                underlying Is GetType(Double) OrElse
                underlying Is GetType(Decimal)
        End Get
    End Property

    Public ReadOnly Property IsColor As Boolean
        Get
            ' The match is exact against the WPF media Color type, so a nullable Color is not
            ' recognised.
            Return PropertyType Is GetType(Color)
        End Get
    End Property

    ''' <summary>
    ''' Nothing for non-enum properties, so a binding offers no choices.
    ''' </summary>
    Public ReadOnly Property EnumValues As Array
        Get
            Return If(IsEnum, [Enum].GetValues(PropertyType), Nothing)
        End Get
    End Property

    Public Property Value As Object
        Get
            ' Read through the descriptor every time, so the row never caches the value.
            Return _descriptor.GetValue(_owner)
        End Get
        Set(newValue As Object)
            Dim targetType = PropertyType
            Dim converted As Object = newValue

            ' Runs before any parsing, so it fires even when the input is later rejected and
            ' nothing is written.
            _onChanging?.Invoke(_owner, _descriptor)

            Try
                If newValue Is Nothing Then
                    ' --- Null handling: write null directly ---
                    converted = Nothing

                ElseIf targetType Is GetType(Color) Then
                    ' --- Color special-case ---
                    If TypeOf newValue Is String Then
                        Dim s1 As String = DirectCast(newValue, String).Trim()
                        ' Accepts what the WPF ColorConverter parses, such as named colors or hex
                        ' forms like "#FF0000"; a string it cannot parse ends in the null check or
                        ' the outer Catch, leaving the property unchanged. Non-string, non-Color
                        ' input falls through unconverted.
                        Dim parsed = New ColorConverter().ConvertFromString(Nothing, CultureInfo.InvariantCulture, s1)
                        If parsed Is Nothing Then Return
                        converted = CType(parsed, Color)
                    ElseIf TypeOf newValue Is Color Then
                        converted = newValue
                    End If

                ElseIf targetType.IsEnum Then
                    ' --- Enum handling ---
                    If TypeOf newValue Is String Then
                        Dim s = DirectCast(newValue, String).Trim()
                        Dim parsed As Object = Nothing
                        Dim ok As Boolean
                        Try
                            ' Name matching ignores case, so "sphere" matches Sphere;
                            ' Enum.TryParse also accepts numeric strings such as "2".
                            ok = [Enum].TryParse(targetType, s, True, parsed)
                        Catch
                            ok = False
                        End Try

                        If ok AndAlso parsed IsNot Nothing Then
                            converted = parsed
                        Else
                            Return
                        End If

                    ElseIf Not targetType.IsAssignableFrom(newValue.GetType()) Then
                        ' Non-string values of another type go through their invariant text form,
                        ' e.g. the Double 2 becomes "2" and then enum value 2; text that is not an
                        ' integer, such as "2.5", is ignored.
                        Dim i As Integer
                        If Integer.TryParse(Convert.ToString(newValue, CultureInfo.InvariantCulture),
                                        NumberStyles.Any, CultureInfo.InvariantCulture, i) Then
                            converted = [Enum].ToObject(targetType, i)
                        Else
                            Return
                        End If
                    End If

                ElseIf targetType Is GetType(Boolean) Then
                    ' --- Boolean handling ---
                    If TypeOf newValue Is String Then
                        Dim b As Boolean
                        ' Only "True" or "False" in any case are accepted; non-string input is
                        ' written as is.
                        If Boolean.TryParse(DirectCast(newValue, String).Trim(), b) Then
                            converted = b
                        Else
                            Return
                        End If
                    End If

                ElseIf IsNumeric Then
                    ' --- Numeric types handling (string -> numeric) ---
                    If TypeOf newValue Is String Then
                        Dim raw As String = DirectCast(newValue, String).Trim()
                        ' Keep only the leading numeric characters.
                        Dim cleaned As String = CleanNumericString(raw)

                        If String.IsNullOrEmpty(cleaned) Then
                            ' nothing meaningful -> keep current value
                            Return
                        End If

                        Dim parsedNum As Object = Nothing
                        ' Each numeric type is parsed with NumberStyles.Any under the invariant
                        ' culture, so "." is the decimal separator; a value that overflows its
                        ' type, such as "300" for Byte, fails TryParse and leaves the property
                        ' unchanged.
                        If targetType Is GetType(Int32) Then
                            Dim iv As Int32
                            If Int32.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, iv) Then
                                parsedNum = iv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(Double) Then
                            Dim dv As Double
                            If Double.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, dv) Then
                                parsedNum = dv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(Single) Then
                            Dim fv As Single
                            If Single.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, fv) Then
                                parsedNum = fv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(Decimal) Then
                            Dim md As Decimal
                            If Decimal.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, md) Then
                                parsedNum = md
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(Int64) Then
                            Dim lv As Int64
                            If Int64.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, lv) Then
                                parsedNum = lv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(UInt64) Then
                            Dim ulv As UInt64
                            If UInt64.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, ulv) Then
                                parsedNum = ulv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(Int16) Then
                            Dim sv As Int16
                            If Int16.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, sv) Then
                                parsedNum = sv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(UInt16) Then
                            Dim usv As UInt16
                            If UInt16.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, usv) Then
                                parsedNum = usv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(Byte) Then
                            Dim bv As Byte
                            If Byte.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, bv) Then
                                parsedNum = bv
                            Else
                                Return
                            End If

                        ElseIf targetType Is GetType(SByte) Then
                            Dim sbv As SByte
                            If SByte.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, sbv) Then
                                parsedNum = sbv
                            Else
                                Return
                            End If

                        Else
                            ' Fallback: attempt Convert.ChangeType; if that throws, ignore input.
                            Try
                                ' Reached for UInteger and nullable numerics; picking the
                                ' underlying type keeps ChangeType from being asked for a Nullable
                                ' type.
                                parsedNum = Convert.ChangeType(cleaned, If(Nullable.GetUnderlyingType(targetType), targetType), CultureInfo.InvariantCulture)
                            Catch
                                Return
                            End Try
                        End If

                        converted = parsedNum

                    ElseIf Not targetType.IsAssignableFrom(newValue.GetType()) Then
                        Try
                            ' Non-string values of another numeric type are converted, e.g. an
                            ' Integer 5 for a Single property becomes 5.0F; a failed conversion
                            ' leaves the property unchanged.
                            converted = Convert.ChangeType(newValue, targetType, CultureInfo.InvariantCulture)
                        Catch
                            Return
                        End Try
                    End If

                    ' Apply numeric range limits if a RangeAttribute exists:
                    If HasRange Then
                        Dim nv As Double
                        ' Compares through the value's invariant text form, so any numeric type
                        ' can be tested against the Double bounds.
                        If Not Double.TryParse(Convert.ToString(converted, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, nv) Then Return

                        ' Out-of-range input is clamped, not rejected: with a range of 0.0001 to
                        ' 100000, entering 200000 writes 100000 converted back to the property's
                        ' type.
                        If nv < Minimum Then
                            converted = Convert.ChangeType(CType(Minimum, Object), targetType, CultureInfo.InvariantCulture)
                        ElseIf nv > Maximum Then
                            converted = Convert.ChangeType(CType(Maximum, Object), targetType, CultureInfo.InvariantCulture)
                        End If
                    End If

                ElseIf Not targetType.IsAssignableFrom(newValue.GetType()) AndAlso TypeOf newValue Is String Then
                    Try
                        converted = Convert.ChangeType(newValue, targetType, CultureInfo.InvariantCulture)
                    Catch
                        Return
                    End Try
                End If

                ' Write and notify.
                _descriptor.SetValue(_owner, converted)
                ' Raised only if the descriptor's SetValue returned without throwing; a throw,
                ' such as the finite-value check in PrimitiveParameterDescriptor, lands in the
                ' empty Catch and produces no notification.
                OnPropertyChanged("Value")
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Filters character by character rather than validating: "1 000" becomes "1000" and "12abc"
    ''' becomes "12", while stray signs or several dots are kept for the later TryParse to reject.
    ''' </summary>
    Private Shared Function CleanNumericString(s As String) As String
        ' Keep sign, digits, '.' and exponent letters (e/E); drop spaces;
        ' stop at the first other character.
        Dim allowed As String = "+-0123456789.eE"
        Dim sb As New StringBuilder(s.Length)
        For Each ch As Char In s
            If allowed.IndexOf(ch) >= 0 Then
                sb.Append(ch)
            ElseIf Char.IsWhiteSpace(ch) Then
                ' ignore spaces
            Else
                Exit For
            End If
        Next
        Return sb.ToString()
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A Nothing name tells listeners that all properties changed; this class only ever passes
    ''' "Value".
    ''' </summary>
    Protected Sub OnPropertyChanged(Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace

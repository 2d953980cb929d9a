' Turns enum constants into display data by using reflection to read attributes on each enum
' field: a DescriptionAttribute supplies the caption, EnumOrderAttribute a sort position and
' EnumValueTypeAttribute an associated Type. Every lookup finds the field by the constant's name,
' so a combined or undefined value with no matching field gets a default instead. EnumComboItem
' captures a constant's caption and order once, so a list of items can be sorted and shown.
' SettingBindingExtension is a WPF Binding preset to bind two-way against My.Settings.
Imports System.Windows.Data

Public Module EnumFunctions

    Public Function EnumToKeyValuePairs(ByVal enumType As Type) As List(Of KeyValuePair(Of Int32, String))
        Dim result As New List(Of KeyValuePair(Of Int32, String))

        ' A non-enum type yields an empty list rather than an exception.
        If enumType.IsEnum = False Then Return result

        Dim values As Array = [Enum].GetValues(enumType)

        For i As Integer = 0 To values.Length - 1
            ' Values come in Enum.GetValues order, which follows the underlying values rather than
            ' EnumOrderAttribute. Each boxed value is converted to Int32 for the key, and the text
            ' is its description or, failing that, its name.
            result.Add(New KeyValuePair(Of Int32, String)(values(i), GetEnumDescription(values(i))))
        Next i

        Return result
    End Function

    Public Function GetFirstAttribute(Of T As Attribute)(ByVal enumConstant As [Enum]) As T
        Dim fieldInfo As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        ' GetField finds nothing when ToString gives a number or a comma-joined flag list, because
        ' no field has that name.
        If fieldInfo Is Nothing Then Return Nothing
        Dim resultType As Type = GetType(T)
        ' With inherit set to False, only attributes declared directly on the field are returned.
        Dim descAttributes As Attribute() = fieldInfo.GetCustomAttributes(resultType, False)
        If descAttributes.Length > 0 Then
            Return DirectCast(descAttributes(0), T)
        End If
        Return Nothing
    End Function

    Public Function GetEnumDescription(ByVal enumConstant As [Enum]) As String
        Dim fieldInfo As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fieldInfo Is Nothing Then Return ""

        Dim descAttributes As ComponentModel.DescriptionAttribute() = fieldInfo.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
        If descAttributes.Length > 0 Then
            Return descAttributes(0).Description
        End If
        ' Without a Description the identifier itself is the caption.
        Return enumConstant.ToString()
    End Function

    Public Function GetEnumOrder(ByVal enumConstant As [Enum]) As Integer
        Dim fieldInfo As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fieldInfo Is Nothing Then Return -1

        Dim orderAttributes As EnumOrderAttribute() = fieldInfo.GetCustomAttributes(GetType(EnumOrderAttribute), False)
        If orderAttributes.Length > 0 Then
            Return orderAttributes(0).Order
        End If
        ' Without the attribute the numeric value is the order, so a constant equal to 3 sorts as
        ' if it had Order 3. Explicit orders and raw values therefore share one scale.
        Return Convert.ToInt32(enumConstant)
    End Function

    Public Function EnumDescription(ByVal value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function

    Public Function FirstAttribute(Of T As Attribute)(ByVal value As [Enum]) As T
        Return GetFirstAttribute(Of T)(value)
    End Function

    ''' <summary>
    ''' Order defaults to 0 when the attribute is applied without setting it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field, allowmultiple:=False)>
    Public Class EnumOrderAttribute
        Inherits Attribute
        Public Property Order As Integer
    End Class

    Public Function GetEnumValueType(ByVal enumConstant As [Enum]) As Type
        Dim fieldInfo As Reflection.FieldInfo = enumConstant.GetType().GetField(enumConstant.ToString())
        If fieldInfo Is Nothing Then Return Nothing

        Dim valueTypeAttributes As EnumValueTypeAttribute() = fieldInfo.GetCustomAttributes(GetType(EnumValueTypeAttribute), False)
        If valueTypeAttributes.Length > 0 Then
            Return valueTypeAttributes(0).ValueType
        End If
        ' Nothing means the field carries no EnumValueTypeAttribute.
        Return Nothing
    End Function

    Public Function EnumValueType(ByVal value As [Enum]) As Type
        Return GetEnumValueType(value)
    End Function

    <AttributeUsage(AttributeTargets.Field, allowmultiple:=False)>
    Public Class EnumValueTypeAttribute
        Inherits Attribute

        Public Sub New()

        End Sub
        Public Sub New(t As Type)
            ValueType = t
        End Sub
        Public Property ValueType As System.Type
    End Class


End Module

Public Class EnumComboItem
    Implements IComparable(Of EnumComboItem)

    Private ReadOnly _Caption As String = ""
    Private ReadOnly _EnumValue As [Enum]
    Private _SortOrder As Integer
    Public ReadOnly Property Caption As String
        Get
            Return _Caption
        End Get
    End Property
    Public ReadOnly Property EnumValue As [Enum]
        Get
            Return _EnumValue
        End Get
    End Property
    Public ReadOnly Property SortOrder As Integer
        Get
            Return _SortOrder
        End Get
    End Property
    ''' <summary>
    ''' Caption and order are computed once here, so the item never reflects later changes.
    ''' </summary>
    Public Sub New(ByVal newType As [Enum])
        _EnumValue = newType
        _Caption = GetEnumDescription(EnumValue)
        _SortOrder = GetEnumOrder(EnumValue)
    End Sub
    Public Overrides Function ToString() As String
        Return _Caption
    End Function
    ''' <summary>
    ''' Sorts ascending by SortOrder. Ties compare equal, and List.Sort may then leave them in any
    ''' order.
    ''' </summary>
    Public Function CompareTo(other As EnumComboItem) As Integer Implements IComparable(Of EnumComboItem).CompareTo
        If other.SortOrder < _SortOrder Then
            Return 1
        ElseIf other.SortOrder > _SortOrder Then
            Return -1
        Else
            Return 0
        End If
    End Function


End Class

Public Class SettingBindingExtension
    Inherits Binding
    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal path As String)
        MyBase.New(path)
        Initialize()
    End Sub

    ''' <summary>
    ''' The path resolves against properties of My.Settings, and TwoWay writes UI edits back into
    ''' that settings object.
    ''' </summary>
    Private Sub Initialize()
        Me.Source = My.Settings
        Me.Mode = BindingMode.TwoWay
    End Sub
End Class

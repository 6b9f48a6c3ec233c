Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

''' <summary>
''' Handles complex enum behaviour which cannot be done in the enum type itself.
''' </summary>
Public Module EnumFunctions

    ''' <summary>
    ''' Specifies the order for the enum fields. 
    ''' This is useful for binding the values to drop-down lists because 
    ''' enums items are returned in arbitrary order by reflection.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class EnumOrderAttribute
        Inherits Attribute
        Public Property Order As Integer
    End Class

	<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
	Public Class EnumValueTypeAttribute
		Inherits Attribute
		''' <summary>
		''' The type that the Enum value is denoting.
		''' </summary>
		Public Property ValueType As Type
		Public Sub New()

		End Sub
		Public Sub New(t As Type)
			ValueType = t
		End Sub
	End Class

	''' <summary>
	''' Converts an enum type into a series of key value pairs, 
	''' supporting custom enum type descriptions.
	''' </summary>
	<Extension()>
	Public Function EnumToKeyValuePairs(enumType As Type) As List(Of KeyValuePair(Of Int32, String))

		Dim L As New List(Of KeyValuePair(Of Int32, String))
		' A type that is not an enum gives an empty list rather than an exception.
		If Not enumType.IsEnum Then
			Return L
		End If


		Dim TheArray As Array = [Enum].GetValues(enumType)
		For i As Int32 = 0 To TheArray.Length - 1
			' Enum.GetValues orders entries by numeric value, not by EnumOrderAttribute, so
			' callers must sort by order themselves. Aliased names sharing a value each appear,
			' and both get the same description because lookup goes through the value's string
			' form.
			L.Add(New KeyValuePair(Of Int32, String)(CInt(TheArray(i)), GetEnumDescription(DirectCast(TheArray(i), [Enum]))))
		Next

		Return L
	End Function


	''' <summary>
	''' Gets the specified attribute's T properties' value of the specified Enum value.
	''' </summary>
	''' <typeparam name="T">The target attribute type</typeparam>
	''' <param name="enumConstant">A Enum value.</param>
	''' <returns>A attribute object.</returns>
	''' <example>Public Property Order As Integer 
	'''  Me.Order = EnumFunctions.GetFirstAttribute(Of EnumOrderAttribute)(Processingstate.Processing).Order</example>
	<Extension()>
	Public Function GetFirstAttribute(Of T As Attribute)(enumConstant As [Enum]) As T
		' GetField finds nothing when ToString is not a single declared name, such as combined
		' flags or an undeclared number, so those values give Nothing.
		Dim fi As FieldInfo = enumConstant.[GetType]().GetField(enumConstant.ToString())

		If fi Is Nothing Then
			Return Nothing
		End If


		Dim attType = GetType(T)

		' Only attributes declared on the field itself are read; inherit has no effect on fields.
		Dim attributes = DirectCast(fi.GetCustomAttributes(GetType(T), False), Attribute())

		If attributes.Length > 0 Then
			Return DirectCast(attributes(0), T)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Gets the description value of the specified Enum value.
	''' </summary>
	''' <param name="enumConstant">A Enum value.</param>
	''' <returns>The description value.</returns>
	''' <remarks>
	''' This routine gets the description attribute value of the specified Enum 
	''' value.
	''' </remarks>
	<Extension()>
	Public Function GetEnumDescription(enumConstant As [Enum]) As String
		' Undeclared or combined values have no matching field and get an empty caption.
		Dim fi As FieldInfo = enumConstant.[GetType]().GetField(enumConstant.ToString())

		If fi Is Nothing Then
			Return ""
		End If


		Dim attributes = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())

		If attributes.Length > 0 Then
			Return attributes(0).Description
		Else
			' Without a DescriptionAttribute the field name is the caption.
			Return enumConstant.ToString()
		End If
	End Function

	''' <summary>
	''' Gets the Order value of the specified Enum value.
	''' </summary>
	<Extension()>
	Public Function GetEnumOrder(enumConstant As [Enum]) As Integer
		Dim fi As FieldInfo = enumConstant.[GetType]().GetField(enumConstant.ToString())

		If fi Is Nothing Then
			' Undeclared values sort ahead of any unattributed value that is zero or above.
			Return -1
		End If


		Dim attributes = DirectCast(fi.GetCustomAttributes(GetType(EnumOrderAttribute), False), EnumOrderAttribute())

		If attributes.Length > 0 Then
			Return attributes(0).Order
		Else
			' Unattributed fields sort by their numeric value, so an explicit Order can tie with
			' an unattributed field, e.g. Order:=5 against a field whose value is 5.
			Return Convert.ToInt32(enumConstant)
		End If
	End Function

	''' <summary>
	''' Gets the description value of the specified Enum value.
	''' </summary>
	''' <param name="value">A Enum value.</param>
	''' <returns>The description value.</returns>
	<Extension()>
	Public Function EnumDescription(value As [Enum]) As String
		Return GetEnumDescription(value)
	End Function

	''' <summary>
	''' Gets the specified attribute as type componenttype of the specified Enum value.
	''' </summary>
	''' <param name="value">A Enum value.</param>
	''' <returns>A attribute object.</returns>
	''' <example>Public Property Order As Integer 
	'''  Me.Order = Processingstate.Processing.FirstAttribute(Of EnumOrderAttribute)().Order</example>
	<Extension()>
	Public Function FirstAttribute(Of T As Attribute)(value As [Enum]) As T
		Return GetFirstAttribute(Of T)(value)
	End Function


	''' <summary>
	''' Gets the type of the specified Enum value.
	''' </summary>
	''' <param name="enumConstant">A Enum value.</param>
	''' <returns>The type definiton.</returns>
	<Extension()>
	Public Function GetEnumValueType(enumConstant As [Enum]) As Type
		Dim fi As FieldInfo = enumConstant.[GetType]().GetField(enumConstant.ToString())

		If fi Is Nothing Then
			Return Nothing
		End If


		' A field marked with the parameterless constructor also gives Nothing, the same as having
		' no attribute.
		Dim attributes = DirectCast(fi.GetCustomAttributes(GetType(EnumValueTypeAttribute), False), EnumValueTypeAttribute())

		If attributes.Length > 0 Then
			Return attributes(0).ValueType
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Gets the type of the specified Enum value.
	''' </summary>
	''' <param name="value">A Enum value.</param>
	''' <returns>The type definiton.</returns>
	<Extension()>
	Public Function EnumValueType(value As [Enum]) As Type
		Return GetEnumValueType(value)
	End Function


End Module

' Supplies a property grid with a fixed drop-down of four field type names for a string property.
Imports System.ComponentModel

Public Class V_PropertyGridList_FieldTypes
    Inherits StringConverter
    Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' True means the list is exclusive, so users pick one of the values and cannot type free text.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Dim array = New List(Of String)()
        array.Add("Number")
        array.Add("Text")
        array.Add("Autonumber")
        array.Add("Date")
        Return New StandardValuesCollection(array)
    End Function
End Class

' Two property-grid converters with identical code show SAP table names from a BLT_SAP_TABLE's
' SAPConn as a drop-down for its SAPTableName property. The list is fetched using the property's
' current value, resolved through DXCP. A picked or typed value keeps only the text before its
' first comma, and display returns the stored value unchanged. Any other property falls back to
' StringConverter behaviour.
Imports System.ComponentModel
Imports System.Globalization

Public Class V_PropertyGridCombo_SAP_BATCH
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The list is not exclusive, so a name that is not in it can still be typed in.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' context.Instance must be a BLT_SAP_TABLE, or the DirectCast throws InvalidCastException. For
    ''' any other property name the list is empty.
    ''' </summary>
    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
        Dim values As New List(Of String)
        ' This matches on Name, while the conversions below match DisplayName. Both must read
        ' SAPTableName for the drop-down and the comma split to apply together.
        Dim propertyName As String = context.PropertyDescriptor.Name
        Select Case propertyName
            Case "SAPTableName"
                ' The current SAPTableName is resolved at DXStatementsOnly depth and passed to
                ' GetAvailableTables each time the values are requested.
                values = DirectCast(context.Instance, BLT_SAP_TABLE).SAPConn.GetAvailableTables(DirectCast(context.Instance, BLT_SAP_TABLE).DXCP(DirectCast(context.Instance, BLT_SAP_TABLE).SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
        End Select
        Return New StandardValuesCollection(values)
    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Dim propertyName As String = context.PropertyDescriptor.DisplayName
        Select Case propertyName
            Case "SAPTableName"
                ' The table name is the text before the first comma, so "MARA,Material" gives
                ' "MARA"; a typed name without a comma is kept whole.
                Return value.ToString().Split(","c)(0)
        End Select
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        Dim propertyName As String = context.PropertyDescriptor.DisplayName
        Select Case propertyName
            Case "SAPTableName"
                ' The stored name is returned as-is, whatever destinationType asks for.
                Return value
        End Select
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        ' Accepting String lets the grid send typed or picked text to ConvertFrom.
        If sourceType Is GetType(String) Then Return True Else Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then Return True Else Return MyBase.CanConvertTo(context, destinationType)
    End Function
End Class

''' <summary>
''' Every member body matches V_PropertyGridCombo_SAP_BATCH, so the notes there apply here as well.
''' </summary>
Public Class V_PropertyGridCombo_SAP_TABLE_Connections
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return False
    End Function

    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
        Dim values As New List(Of String)
        Dim propertyName As String = context.PropertyDescriptor.Name
        Select Case propertyName
            Case "SAPTableName"
                values = DirectCast(context.Instance, BLT_SAP_TABLE).SAPConn.GetAvailableTables(DirectCast(context.Instance, BLT_SAP_TABLE).DXCP(DirectCast(context.Instance, BLT_SAP_TABLE).SAPTableName, DXStatement.ResolutionDepth.DXStatementsOnly, Nothing))
        End Select
        Return New StandardValuesCollection(values)
    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Dim propertyName As String = context.PropertyDescriptor.DisplayName
        Select Case propertyName
            Case "SAPTableName"
                ' Everything from the first comma on is dropped; text with no comma is kept whole.
                Return value.ToString().Split(","c)(0)
        End Select
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        Dim propertyName As String = context.PropertyDescriptor.DisplayName
        Select Case propertyName
            Case "SAPTableName"
                Return value
        End Select
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then Return True Else Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then Return True Else Return MyBase.CanConvertTo(context, destinationType)
    End Function
End Class

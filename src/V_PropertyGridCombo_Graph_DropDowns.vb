Imports System.ComponentModel

''' <summary>
''' Converter that offers the drive names cached by InitializeValuesAsync. The cache is shared, so
''' every grid using this converter shows the drives of the last connection loaded.
''' </summary>
Public Class V_PropertyGridCombo_Graph_DropDowns
    Inherits StringConverter

    Shared LastConnectionChange As DateTime

    'Shows the dropdown button when set as True
    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    'Controls whether the user may only pick items from the dropDownList
    'that is showed in the PropertyBox.
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean

        ' Return False to allow a editable Combobox (User can add or rename items)
        Return False
    End Function

    Private Shared _cachedValues As List(Of String)
    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        Dim Results As New List(Of String)
        Results = _cachedValues
        Return New StandardValuesCollection(Results)
    End Function

    ''' <summary>
    ''' Fetches again only when nothing is cached or the connection's ConfigLastChanged differs from
    ''' the one last seen.
    ''' </summary>
    Public Shared Async Function InitializeValuesAsync(GraphConn As BLC_GRAPH, Optional CT As Threading.CancellationToken = Nothing) As Task
        If GraphConn Is Nothing Then Exit Function
        If _cachedValues IsNot Nothing And LastConnectionChange = GraphConn.ConfigLastChanged Then
            Exit Function
        Else
            ' The timestamp is stored before the fetch. A failed fetch leaves the cache Nothing,
            ' so the next call still retries.
            LastConnectionChange = GraphConn.ConfigLastChanged
        End If
        Try
            _cachedValues = Await BLT_GRAPH.GetDrives(GraphConn, CT)
        Catch ex As Exception
            _cachedValues = Nothing
        End Try
    End Function

End Class

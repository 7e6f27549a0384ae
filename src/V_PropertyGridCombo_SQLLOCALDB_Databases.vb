Imports System.ComponentModel

''' <summary>
''' Gives property-grid dropdown values for string properties, chosen by the property's name.
''' </summary>
Public Class V_PropertyGridCombo_SQLLOCALDB_Databases
    Inherits StringConverter

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        ' The list is not exclusive, so the grid also accepts typed values that are not in it.
        Return False
    End Function



    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

        Select Case context.PropertyDescriptor.Name

            ' This branch always returns an empty list.
            Case "DatabaseName"
                Dim LexiconList As New List(Of String)


                REM context.Instance is supposed to be a=and actually exists as a BLT_SQLLocalDB
                REM objekT with a valid DBN object
                REM If BLT_SQLLocalDB is NOT set - null reference exception

                Return New TypeConverter.StandardValuesCollection(LexiconList)
            Case "SQLTableName"
                ' The cast requires context.Instance to be a BLT_SQLLocalDB. Without a connection
                ' an empty list is returned.
                Dim x As BLT_SQLLocalDB = CType(context.Instance, BLT_SQLLocalDB)

                REM context.Instance is supposed to be a=and actually exists as a BLT_SQLLocalDB
                REM objekT with a valid DBN object
                REM If BLT_SQLLocalDB is NOT set - null reference exception
                If x.LocalDBConn Is Nothing Then
                    REM We have SQLTableName Values only if we have a valid DBN
                    REM This situation happens when you start up the program and never assgin a DBN
                    Return New TypeConverter.StandardValuesCollection(New List(Of String))

                End If

                Dim LexiconList As New List(Of String)

                Return New TypeConverter.StandardValuesCollection(LexiconList)

        End Select
        ' Any other property name returns Nothing.
        Return Nothing

    End Function


End Class

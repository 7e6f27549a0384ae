Imports System.Text.Json.Serialization
Imports System.Xml.Serialization


''' <summary>
''' Describes how one target field is filled: the source expression, value translations, post
''' filter, sort options and whether the field acts as a key.
''' </summary>
Public Class BL_FieldTranslation



    ''' <summary>
    ''' Values start at 1, so an uninitialised EnumSQLMode variable holds 0, which matches neither
    ''' named mode.
    ''' </summary>
    Public Enum EnumSQLMode
        Normal = 1
        CheckCombination = 2


    End Enum

    Sub New()
        ' This property is excluded from XML and JSON, so after deserialization it keeps the False
        ' set here rather than any saved value.
        RetrieveValueCombinations = False
        ' The list starts empty rather than Nothing, so callers can add value translations without
        ' a null check.
        ValueTranslationList = New List(Of BL_ValueTranslation)
    End Sub

    ''' <summary>
    ''' references the physical table or logical table fields of BL_DatabaseTranslation using relative position
    ''' </summary>
    Public Property TargetField As String

    ''' <summary>
    ''' Mapping expression that ranges from a single physical field to several physical fields formats : $TABLE.FIELDNAME
    ''' The expression can also be a simple expression.  
    ''' a field has to be wrapped into dollar signs like $TABLE.FIELDNAME$
    ''' When SourceField_Expr is blank, the TargetField is set to "NothingHere"
    ''' </summary>
    Public Property SourceField_Expr As String


    ''' <summary>
    ''' Expression to conditionally replace values found in the recordset returned, here after the execution of the Mapping expression. Values are replaced according to a key/value pair combinations
    ''' Each value translation is composed of several key/value combinations set in "ValueTranslationKey(i)=" & <sourcefield_expr1>& "|" & <sourcefield_expr2> &  as a code list and "ValueTranslationValue(i)= VALUE1::Value2::Value3"  
    ''' the number of conditions values must equal the number of key values
    ''' </summary>
    Public Property VTK1 As String
    Public Property VTK2 As String
    Public Property VTK3 As String
    Public Property VTK4 As String


    ''' <summary>
    ''' Text field, that combines comma-separate options settings. Options are either simple checkboxes or have a list of values assigned that get written in "db" as "/[Option Name]=""Value1"",""Value2"""
    ''' </summary>
    Public Property AdvancedOption As String

    ''' <summary>
    ''' post mapping filter, when used, the filter is set in the where clause of the Mapping execution. Useful to exclude unwanted records.
    ''' </summary>
    Public Property PostFilter As String

    ''' <summary>
    ''' Used to get a sample of distinct values from the source field and print them as a new line of values including the header. Useful to create a new DictionaryTable by SmartData.
    ''' </summary>
    Public Property SortSequence As String

    ''' <summary>
    ''' Comma-separated list with pre-set sequences to use with when using the "GetSortSequence" function.
    ''' </summary>
    Public Property FieldOrder As String

    Public Property Documentation As String

    ''' <summary>
    ''' Boolean which tells if the field is a key and can be used to avoid import of duplicated records
    ''' </summary>
    Public Property Key As Boolean

    ''' <summary>
    ''' Boolean to specify if distinct combinations of <FieldName> + <Fieldxname> should be loaded in memory
    ''' </summary>
    <XmlIgnore>
    <JsonIgnore>
    Public Property RetrieveValueCombinations As Boolean

    'a field mapped from a source field_expr is associated to value translation if any.
    'the number of value translation list must be equal to 1 with key set in "ValueTranslationKey(0)=" as a code list and values for the target field assinged to "ValueTranslationValue(0)= VALUE1::Value2::Value3" 


    <ComponentModel.Browsable(False)>
    Public Property ValueTranslationList As List(Of BL_ValueTranslation)

End Class

Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization

''' <summary>
''' Connection to a SuccessFactors OData V4 service. All but its object type, type name,
''' connection type and Preface is shared with V2 in _BLC_SuccessFactors_ODATA_BaseClass
''' (BLC_SuccessFactors_ODATA.vb).
''' </summary>
Public Class BLC_SuccessFactors_ODATAV4
    Inherits _BLC_SuccessFactors_ODATA_BaseClass

    <Browsable(False)>
    <JsonIgnore()>
    <XmlIgnore()>
    Public Overrides ReadOnly Property objecttype As String
        Get
            Return ConstObjectType
        End Get
    End Property

    Public Const ConstObjectType As String = "DXCODATAV4"
    Public Const ConstTypeName As String = "SuccessFactors OData V4 Connection"

    <Browsable(False)>
    <JsonIgnore()>
    Public Overrides ReadOnly Property TypeName As String
        Get
            Return ConstTypeName
        End Get
    End Property

    <DisplayName("Preface")>
    <Category("SuccessFactors ODATAV4")>
    <Description("Path of the OData V4 service on the API Server, e.g. '/learning/public-api/odatav4/'")>
    <TypeConverter(GetType(V_PropertyGridCombo_SuccessFactors_ODATAV4_DropDowns))>
    Public Overrides Property Preface As String = "/learning/public-api/odatav4/"

    Public Sub New()
        ConnectionType = EnumConnectiontype.ODataV4
    End Sub
End Class

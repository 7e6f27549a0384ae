Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' XmlSerializer helpers. Every concrete subclass of _BL_GENERICITem_BaseClass (tables, connections,
''' steps, send objects) is a known type, as DXJSON makes them for JSON, e.g. BLT_Text in a
''' List(Of _BL_GENERICITem_BaseClass); ExtraTypes adds more when given.
''' </summary>
Public Module DXXML

    Private ReadOnly ItemTypes As Type() = GetType(_BL_GENERICITem_BaseClass).Assembly.GetTypes().Where(Function(x) x.IsSubclassOf(GetType(_BL_GENERICITem_BaseClass)) AndAlso Not x.IsAbstract).ToArray

    Private ReadOnly Serializers As New Concurrent.ConcurrentDictionary(Of Type, XmlSerializer)

    Private Function GetSerializer(ObjectType As Type, ExtraTypes As Type()) As XmlSerializer
        ' A serializer built with extra types is not cached by the framework and each one loads a
        ' new assembly, so one is kept per type.
        If ExtraTypes IsNot Nothing Then Return New XmlSerializer(ObjectType, ItemTypes.Union(ExtraTypes).Where(Function(x) x IsNot ObjectType).ToArray)
        Return Serializers.GetOrAdd(ObjectType, Function(x) New XmlSerializer(x, ItemTypes.Where(Function(y) y IsNot x).ToArray))
    End Function

    ''' <summary>
    ''' Serializes DXObject by its runtime type; Indent writes one element per line.
    ''' </summary>
    Public Function SerializeDXObject_to_String(DXObject As Object, Optional ExtraTypes As Type() = Nothing, Optional Indent As Boolean = False) As String
        Using Writer As New StringWriter()
            Using XmlOut As XmlWriter = XmlWriter.Create(Writer, New XmlWriterSettings With {.Indent = Indent})
                GetSerializer(DXObject.GetType, ExtraTypes).Serialize(XmlOut, DXObject)
            End Using
            Return Writer.ToString
        End Using
    End Function

    ''' <summary>
    ''' Reads XML written by SerializeDXObject_to_String back into an object of ObjectType.
    ''' </summary>
    Public Function DeSerializeDXObject_from_String(XMLText As String, ObjectType As Type, Optional ExtraTypes As Type() = Nothing) As Object
        Using Reader As New StringReader(XMLText)
            Return GetSerializer(ObjectType, ExtraTypes).Deserialize(Reader)
        End Using
    End Function

    ''' <summary>
    ''' Drops the characters XML cannot hold (most control characters, lone surrogates), so the
    ''' text can be written to XML. Nothing stays Nothing.
    ''' </summary>
    Public Function CleanForXML(Text As String) As String
        If Text Is Nothing Then Return Nothing
        Dim Result As New StringBuilder(Text.Length)
        Dim i As Integer = 0
        While i < Text.Length
            If i + 1 < Text.Length AndAlso XmlConvert.IsXmlSurrogatePair(Text(i + 1), Text(i)) Then
                Result.Append(Text, i, 2)
                i += 2
            Else
                If XmlConvert.IsXmlChar(Text(i)) Then Result.Append(Text(i))
                i += 1
            End If
        End While
        Return Result.ToString
    End Function

End Module

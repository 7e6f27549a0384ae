' Reflection helpers that find, look up and create types, and read a property's Browsable setting.
' Each search scans the types of one assembly, the one that defines the given interface or
' _BLC_Connection_BaseClass, so types from other assemblies are never returned. Each call builds a
' new list. FindComponent and Instantiate can be chained: the first resolves a full type name, and
' the second creates that type through its parameterless constructor.
Imports System
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms

Public Class BL_Reflection

    Public Shared Function FindClassesImplementedInterface(Of TInterface)() As List(Of Type)
        Dim tp As Type = GetType(TInterface)
        Dim tplist As List(Of Type)
        Dim asm As Assembly = tp.Assembly
        tplist = New List(Of Type)
        ' The BaseType check drops interface types, whose BaseType is Nothing, and IsAbstract
        ' drops abstract classes, so only concrete implementing classes remain.
        tplist.AddRange(asm.GetTypes().Where(Function(t) t.GetInterfaces().Contains(tp) And t.BaseType IsNot Nothing And Not t.IsAbstract))
        Return tplist
    End Function

    Public Shared Function FindClassesByNameStart(p_filter As String) As List(Of Type)
        Dim tplist As List(Of Type)
        Dim baseType As Type = GetType(_BLC_Connection_BaseClass)
        Dim asm As Assembly = baseType.Assembly
        tplist = New List(Of Type)
        ' The match is a case-insensitive prefix test on the simple type name, so an empty filter
        ' returns every type in the assembly.
        tplist.AddRange(asm.GetTypes().Where(Function(t) t.Name.StartsWith(p_filter, StringComparison.InvariantCultureIgnoreCase)))
        Return tplist
    End Function

    Public Shared Function FindClassesByNameAndMethod(p_classpattern As String, p_method As String) As List(Of Type)
        Dim baseType As Type = GetType(_BLC_Connection_BaseClass)
        Dim asm As Assembly = baseType.Assembly
        Dim tplist As List(Of Type) = New List(Of Type)
        tplist.AddRange(asm.GetTypes().Where(Function(t) t.Name.StartsWith(p_classpattern, StringComparison.InvariantCultureIgnoreCase)))

        ' Every type matching the prefix must declare exactly one public method named p_method,
        ' otherwise GetMethod yields Nothing or throws and the whole call fails; types whose
        ' method carries DXNotYetImplemented are removed.
        tplist.RemoveAll(Function(t) t.GetMethod(p_method).GetCustomAttributes(GetType(DXNotYetImplemented), False).Length <> 0)

        Return tplist
    End Function

    Public Shared Function GetDXObjectObjectTypesPerInterface(Of TInterface)() As List(Of KeyValuePair(Of String, Type))
        Dim tp As Type = GetType(TInterface)
        Dim asm As Assembly = tp.Assembly
        Dim types As IEnumerable(Of Type) = asm.GetTypes().Where(Function(t) t.GetInterfaces().Contains(tp) And t.BaseType IsNot Nothing And Not t.IsAbstract)
        Return types _
        .Select(Function(x)
                    ' The key is the literal value of a public Const field named ObjectType. A
                    ' class with Const ObjectType As String = "Mail" yields ("Mail", that class).
                    ' A class without such a field makes First throw.
                    Dim ObjectTypes As KeyValuePair(Of String, Type) = New KeyValuePair(Of String, Type)(x.GetFields.First(Function(y) y.Name = "ObjectType").GetRawConstantValue.ToString, x)
                    Return ObjectTypes
                End Function).ToList

    End Function

    Public Shared Function FindComponent(ByVal StepType As String) As Type
        Dim baseType As Type = GetType(_BLC_Connection_Interface)
        Dim asm As Assembly = baseType.Assembly
        ' Assembly.GetType needs the namespace-qualified name and returns Nothing when no type of
        ' that name exists.
        Return asm.GetType(StepType)
    End Function

    Public Shared Function Instantiate(ByVal MyType As Type) As Object
        Dim asm As Assembly = MyType.Assembly
        Return asm.CreateInstance(MyType.FullName)
    End Function

    Public Shared Function GetBrowsableAttribute(ByVal Obj As Object, ByVal PropertyName As String) As Boolean
        ' An unknown property name gives a Nothing descriptor, and reading its Attributes then
        ' throws.
        Dim attributes As AttributeCollection = TypeDescriptor.GetProperties(Obj)(PropertyName).Attributes
        ' The type indexer returns the attribute's default when the property is unmarked, so
        ' unmarked properties report True.
        Dim myAttribute As BrowsableAttribute = attributes(GetType(BrowsableAttribute))
        Return myAttribute.Browsable
    End Function

End Class

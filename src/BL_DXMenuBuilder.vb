''' <summary>
''' Class dealing with generating Context Menu. 
''' </summary>
Public Class BL_DXMenuBuilder
    Private Shared IconDic As New Dictionary(Of String, Image)

    ''' <summary>
    ''' One entry handed to the core Add_ContextMenu overload: Name becomes the item's name and its
    ''' text, Category decides the submenu, Description becomes the tooltip, and MyTag is copied to
    ''' the item's Tag for the click handler to read.
    ''' </summary>
    Public Class MenuOption
        Public Property Name As String
        Public Property Category As String
        Public Property Description As String
        Public Property MyIcon As Image
        Public Property MyTag As Object




    End Class


    ''' <summary>
    ''' Shape that System.Text.Json reads from the JSON overload's input; with default options, the
    ''' JSON keys must match these property names exactly, including case.
    ''' </summary>
    Public Class CommandCategory
        Public Property CommandCategoryName As String
        Public Property Commands As List(Of Commands)

      
    End Class

    ''' <summary>
    ''' Both the key names and the case of these properties must match the JSON, so "commandPattern"
    ''' and "shortDescription" stay lower camel case.
    ''' </summary>
    Public Class Commands
        Public Property Command As String
        Public Property shortDescription As String
        Public Property commandPattern As String


    End Class

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Rebuilds the menu from the options. Categories are collected in order of first appearance.
    ''' When there are two or more, each becomes a submenu holding its items; with one category, the
    ''' items are added directly with no grouping level. For example, categories "A","B","A" give
    ''' submenus A (two items) and B (one). An empty list leaves the menu cleared. Any error is
    ''' reported through DXStatus with forced interaction.
    ''' </summary>
    Public Shared Sub Add_ContextMenu(p_ContextMenu As ToolStripMenuItem, MenuOptions As List(Of MenuOption), Address As EventHandler)
        Try
            Dim MainCategoryMenuItem As ToolStripMenuItem = Nothing
            Dim MainCategoryMenuList As New List(Of ToolStripMenuItem)
            p_ContextMenu.DropDownItems.Clear()
            Dim MyCategories As List(Of String) = MenuOptions.GroupBy(Function(x) x.Category).Select(Function(x) x.Key).ToList
            Dim MenuHasCategories As Boolean = MyCategories.Count > 1
            For Each Categoryname In MyCategories
                If MenuHasCategories Then
                    MainCategoryMenuItem = New ToolStripMenuItem(DXC.ShortenText(Categoryname, 80))
                    MainCategoryMenuItem.Name = Categoryname
                    MainCategoryMenuList.Add(MainCategoryMenuItem)
                End If

                ' Rescans the whole option list for each category, so items keep their original
                ' order inside each group.
                For Each TypeToAdd In (From x In MenuOptions Where x.Category = Categoryname)
                    Dim newitem As ToolStripMenuItem = New ToolStripMenuItem(DXC.ShortenText(TypeToAdd.Name, 80))
                    newitem.Name = TypeToAdd.Name
                    newitem.Tag = TypeToAdd.MyTag
                    If TypeToAdd.MyIcon IsNot Nothing Then newitem.Image = TypeToAdd.MyIcon
                    newitem.ToolTipText = TypeToAdd.Description
                    ' The handler is attached only to leaf items, never to category headers, so
                    ' every click it receives carries a Tag taken from a MenuOption.
                    AddHandler newitem.Click, Address
                    If MenuHasCategories Then
                        ' MainCategoryMenuItem is always set earlier in this same category pass
                        ' when MenuHasCategories is true, so it is not Nothing here.
                        MainCategoryMenuItem.DropDownItems.Add(newitem)
                    Else
                        MainCategoryMenuList.Add(newitem)
                    End If
                Next
            Next
            ' The collected top-level items are added in a single call after the whole tree is
            ' built.
            p_ContextMenu.DropDownItems.AddRange(MainCategoryMenuList.ToArray)
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalForceInteraction)
        End Try



    End Sub

    ''' <summary>
    ''' Creates an instance of each type only to read its TypeName and icon. The Type itself becomes
    ''' the tag. Every entry uses the category "Types", so the result is a flat list. A type that
    ''' fails to instantiate is logged silently and skipped, and the rest still appear.
    ''' </summary>
    Public Shared Sub Add_ContextMenu(MyContextMenu As ToolStripMenuItem, p_typelist As List(Of Type), MyAddress As EventHandler)
        Dim MyType As _BL_GenericItem_Interface
        Dim MenuOptions As New List(Of MenuOption)
        For Each TypeToAdd In p_typelist
            Try
                MyType = CType(BL_Reflection.Instantiate(TypeToAdd), _BL_GenericItem_Interface)
                MenuOptions.Add(New MenuOption With {.Name = MyType.TypeName, .MyIcon = MyType.GetIconImage, .MyTag = TypeToAdd, .Category = "Types", .Description = ""})
            Catch ex As Exception
                DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Invalid option or icon", ex.Message, C_Message.InteractionLevel.TechnicalSilent)
            End Try
        Next
        Add_ContextMenu(MyContextMenu, MenuOptions, MyAddress)

    End Sub

    ''' <summary>
    ''' Groups objects by TypeName, so submenus appear only when the list mixes types. The object
    ''' itself is the tag. An exception ends the loop early, but the options gathered so far are
    ''' still shown.
    ''' </summary>
    Public Shared Sub Add_ContextMenu(MyContextMenu As ToolStripMenuItem, p_objectlist As List(Of _BL_GenericItem_Interface), MyAddress As EventHandler)
        Dim MenuOptions As New List(Of MenuOption)
        Try
            For Each objecttoAdd In p_objectlist
                MenuOptions.Add(New MenuOption With {.Name = objecttoAdd.ObjectName, .MyIcon = objecttoAdd.GetIconImage, .MyTag = objecttoAdd, .Category = objecttoAdd.TypeName, .Description = ""})
            Next
        Catch ex As Exception

        End Try


        Add_ContextMenu(MyContextMenu, MenuOptions, MyAddress)

    End Sub

    ''' <summary>
    ''' Fields are grouped by MyTable and show their Caption as a tooltip. The tag is the plain
    ''' field name string.
    ''' </summary>
    Public Shared Sub Add_ContextMenu(MyContextMenu As ToolStripMenuItem, p_FieldList As List(Of BLF_Field), MyAddress As EventHandler)
        Dim MenuOptions As New List(Of MenuOption)
        Try
            For Each objecttoAdd In p_FieldList
                MenuOptions.Add(New MenuOption With {.Name = objecttoAdd.FieldName, .MyIcon = Nothing, .MyTag = objecttoAdd.FieldName, .Category = objecttoAdd.MyTable, .Description = objecttoAdd.Caption})
            Next
        Catch ex As Exception

        End Try


        Add_ContextMenu(MyContextMenu, MenuOptions, MyAddress)

    End Sub

    ''' <summary>
    ''' Three passes over the constants, each skipping null keys and keys that start with "#". A
    ''' constant can appear twice: for example, a non-required key "Region" of an ordinary input
    ''' type yields "#DX(Region)" under Script Parameters and "#DX(?Region)" under Optional
    ''' Parameter Defined?.
    ''' </summary>
    Public Shared Sub Add_Parameters(MyContextMenu As ToolStripMenuItem, p_Constants As List(Of BL_USERConstants), MyAddress As EventHandler)
        Dim MenuOptions As New List(Of MenuOption)
        Try


            For Each c In From x In p_Constants Where x.Key IsNot Nothing AndAlso Not x.Key.StartsWith("#", StringComparison.InvariantCultureIgnoreCase) AndAlso (x.InputType <> BL_USERConstants.EnumInputType.SSConnectionUID)
                MenuOptions.Add(New MenuOption With {.Name = c.Key, .MyIcon = Nothing, .MyTag = $"#DX({c.Key})", .Category = $"Script Parameters", .Description = c.Caption})
            Next

            For Each c In From x In p_Constants Where x.Key IsNot Nothing AndAlso Not x.Key.StartsWith("#", StringComparison.InvariantCultureIgnoreCase) AndAlso (x.InputType = BL_USERConstants.EnumInputType.SSConnectionUID)
                MenuOptions.Add(New MenuOption With {.Name = c.Key, .MyIcon = Nothing, .MyTag = $"#DX({c.Key}, <parameter name>)", .Category = $"Cloud Object Parameters", .Description = c.Caption})
            Next

            For Each c In From x In p_Constants Where x.Key IsNot Nothing AndAlso Not x.Key.StartsWith("#", StringComparison.InvariantCultureIgnoreCase) AndAlso (Not x.Required)
                MenuOptions.Add(New MenuOption With {.Name = c.Key, .MyIcon = Nothing, .MyTag = $"#DX(?{c.Key})", .Category = $"Optional Parameter Defined?", .Description = c.Caption})
            Next

        Catch ex As Exception

        End Try
        Add_ContextMenu(MyContextMenu, MenuOptions, MyAddress)

    End Sub
    ''' <summary>
    ''' Combines built-in functions, standard scriplets and local scriplets into three categories.
    ''' Scriplets are tagged with their bare name. Functions are tagged with "#DX(!key)" and display
    ''' Item1 of their value, with Item2 as the tooltip.
    ''' </summary>
    Public Shared Sub Add_Scriplets(MyContextMenu As ToolStripMenuItem, p_Scriplets As List(Of DXScriplet), p_NORSANORScriplets As List(Of DXScriplet), MyAddress As EventHandler)
        Dim MenuOptions As New List(Of MenuOption)
        Try

            'Add functions

            For Each i In DXLangDXParameter.BuiltInConstants
                MenuOptions.Add(New MenuOption With {.Name = i.Value.Item1, .MyIcon = Nothing, .MyTag = $"#DX(!{i.Key})", .Category = $"Script Functions", .Description = i.Value.Item2})
            Next


            For Each c In p_NORSANORScriplets
                MenuOptions.Add(New MenuOption With {.Name = c.Name, .MyIcon = Nothing, .MyTag = c.Name, .Category = $"Standard Scriplets", .Description = c.Documentation})
            Next

            For Each c In p_Scriplets
                MenuOptions.Add(New MenuOption With {.Name = c.Name, .MyIcon = Nothing, .MyTag = c.Name, .Category = $"Local Scriplets", .Description = c.Documentation})
            Next

        Catch ex As Exception

        End Try
        Add_ContextMenu(MyContextMenu, MenuOptions, MyAddress)

    End Sub

    ''' <summary>
    ''' Lists the enum's member names in one blank category, so the menu is flat. Each tag is the
    ''' parsed enum value, not its name.
    ''' </summary>
    Public Shared Sub Add_ContextMenu(MyContextMenu As ToolStripMenuItem, EnumType As Type, MyAddress As EventHandler)
        Dim MenuOptions As New List(Of MenuOption)
        Try
            For Each enumitem In System.Enum.GetNames(EnumType)
                MenuOptions.Add(New MenuOption With {.Name = enumitem, .MyIcon = Nothing, .MyTag = System.Enum.Parse(EnumType, enumitem), .Category = "", .Description = ""})
            Next
        Catch ex As Exception

        End Try
        Add_ContextMenu(MyContextMenu, MenuOptions, MyAddress)
    End Sub
    ''' <summary>
    ''' Picks where the chosen text goes. Empty or Nothing content is replaced outright. Every
    ''' "&amp;1" placeholder is replaced. Otherwise the text is inserted at the cursor. A cursor at
    ''' or past the last index appends: for "abc" a cursor of 3 gives "abc"+new, while a cursor of 1
    ''' gives "a"+new+"bc". A negative cursor makes Insert throw.
    ''' </summary>
    Public Shared Function InsertChosenMenuItemIntoScript(p_CurrentContent As String, p_CursorIndex As Integer, NewContent As String) As String
        If DXC.NZ(p_CurrentContent, "") = "" Then Return NewContent
        If p_CurrentContent.Contains("&1") Then Return Replace(p_CurrentContent, "&1", NewContent)
        If p_CursorIndex > p_CurrentContent.Length - 1 Then Return p_CurrentContent & NewContent
        Return p_CurrentContent.Insert(p_CursorIndex, NewContent)

    End Function

    ''' <summary>
    ''' Reads a JSON array of command categories and uses each commandPattern as the tag. If
    ''' deserialization fails, or a category has no Commands list, the error is logged silently and
    ''' the menu is built from whatever was collected, possibly nothing.
    ''' </summary>
    Public Shared Sub Add_ContextMenu(MyContextMenu As ToolStripMenuItem, JSONString As String, MyAddress As EventHandler)
        Dim MenuOptions As New List(Of MenuOption)
        Try
            'Add common commands:'
            Dim myCommands As List(Of CommandCategory) = Text.Json.JsonSerializer.Deserialize(Of List(Of CommandCategory))(JSONString)
            For Each CommandCategory In myCommands
                For Each c In CommandCategory.Commands
                    MenuOptions.Add(New MenuOption With {.Name = c.Command, .MyIcon = Nothing, .MyTag = c.commandPattern, .Category = CommandCategory.CommandCategoryName, .Description = c.shortDescription})
                Next
            Next
        Catch ex As Exception
            DX.ScriptWorker.DXStatus.Add(C_Message.Level.xError, "Unable to add SQL menu" & ex.Message, ex.ToString, C_Message.InteractionLevel.TechnicalSilent)
        End Try

#Enable Warning IDE0059
        Add_ContextMenu(MyContextMenu, MenuOptions, MyAddress)


    End Sub

End Class

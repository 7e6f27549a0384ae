Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono's settings provider writes user.config without any setting in it. Under Mono the user-scoped settings
        ''' are written here, with their current values, to the user.config that Mono's provider reads. The file declares
        ''' its section itself, as a program whose own .config does not declare it needs.
        ''' </summary>
        Public Overrides Sub Save()
            If Type.GetType("Mono.Runtime") Is Nothing Then
                MyBase.Save()
                Exit Sub
            End If
            Dim Name = GetType(MySettings).FullName
            Dim Section As New XElement(Name)
            For Each Setting As Configuration.SettingsProperty In Properties
                If Setting.Attributes.Contains(GetType(Configuration.UserScopedSettingAttribute)) Then Section.Add(New XElement("setting", New XAttribute("name", Setting.Name), New XAttribute("serializeAs", Setting.SerializeAs), New XElement("value", Me(Setting.Name))))
            Next
            Dim Declaration As New XElement("configSections", New XElement("sectionGroup", New XAttribute("name", "userSettings"), New XAttribute("type", GetType(Configuration.UserSettingsGroup).AssemblyQualifiedName),
                                            New XElement("section", New XAttribute("name", Name), New XAttribute("type", GetType(Configuration.ClientSettingsSection).AssemblyQualifiedName))))
            Dim UserConfig = CStr(Type.GetType("System.Configuration.CustomizableFileSettingsProvider, System").GetProperty("UserLocalFullPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(UserConfig))
            Call New XDocument(New XElement("configuration", Declaration, New XElement("userSettings", Section))).Save(UserConfig)
        End Sub

    End Class

End Namespace

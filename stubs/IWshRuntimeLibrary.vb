' Stand-in for the Windows Script Host COM library (IWshRuntimeLibrary): shortcut creation. A Windows .lnk
' file cannot be made here, so Save writes an Internet-Shortcut text file ([InternetShortcut] URL=...).
' Only the members the program calls.
Imports System.IO

Namespace IWshRuntimeLibrary

    Public Class WshShell

        ''' <summary>
        ''' Returns a shortcut object for the given shortcut file path; nothing is written until Save.
        ''' </summary>
        Public Function CreateShortcut(PathLink As String) As Object
            Return New WshShortcut(PathLink)
        End Function

    End Class

    Public Interface IWshShortcut
        Property TargetPath As String
        Sub Save()
    End Interface

    Public Class WshShortcut
        Implements IWshShortcut

        Private ReadOnly _fullName As String

        Friend Sub New(fullName As String)
            _fullName = fullName
        End Sub

        Public Property TargetPath As String Implements IWshShortcut.TargetPath

        Public Sub Save() Implements IWshShortcut.Save
            Dim url = If(Path.IsPathRooted(TargetPath), New Uri(TargetPath).AbsoluteUri, TargetPath)
            File.WriteAllText(_fullName, "[InternetShortcut]" & vbCrLf & "URL=" & url & vbCrLf)
        End Sub

    End Class

End Namespace

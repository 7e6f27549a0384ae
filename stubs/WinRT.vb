' Stand-in for the Windows Runtime APIs Windows.Storage.ApplicationData and Windows.ApplicationModel.Package.
' They live under WinRT.Windows (not a root Windows namespace, which would hide System.Windows for the
' partial name Windows.Forms). Both need package identity, which a program has only when installed as a
' package; it never is here, so Current throws InvalidOperationException as the real APIs do.
' Only the members the program calls.

Namespace WinRT.Windows.ApplicationModel

    Public NotInheritable Class Package

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The package of the running program. Throws InvalidOperationException: no package identity.
        ''' </summary>
        Public Shared ReadOnly Property Current As Package
            Get
                Throw NoPackageIdentity()
            End Get
        End Property

        Friend Shared Function NoPackageIdentity() As InvalidOperationException
            Return New InvalidOperationException("The process has no package identity. (Exception from HRESULT: 0x80073D54)")
        End Function

    End Class

End Namespace

Namespace WinRT.Windows.Storage

    Public NotInheritable Class ApplicationData

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The package's application data. Throws InvalidOperationException like Package.Current.
        ''' </summary>
        Public Shared ReadOnly Property Current As ApplicationData
            Get
                Throw ApplicationModel.Package.NoPackageIdentity()
            End Get
        End Property

        Public ReadOnly Property LocalFolder As StorageFolder

    End Class

    Public NotInheritable Class StorageFolder

        Private Sub New()
        End Sub

        Public ReadOnly Property Path As String

    End Class

End Namespace

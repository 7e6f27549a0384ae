''' <summary>
''' Builds a URL by joining a root and path parts with single slashes, after trimming slashes from
''' both ends of each part.
''' </summary>
Public Class BL_WebServices_Common

    Public Shared Function URLHelper(Root As String, ByVal ParamArray URLParts As String()) As String

        If Root Is Nothing Then
            If URLParts Is Nothing Then
                Return Nothing
            Else
                ' Without a root, empty parts are kept, so ("a", "", "b") gives "a//b".
                Return String.Join("/", URLParts.Select(Function(x) NZ(x, "").Trim("/".ToCharArray)))
            End If
        Else
            ' The scheme check ignores case; a root that already has one is used as it stands,
            ' minus trailing slashes.
            If Root.ToUpper.StartsWith("HTTP") Then
                Return String.Join("/",
                                   Root.TrimEnd("/".ToCharArray),
                                   String.Join("/", URLParts.Where(Function(x) x > "").Select(Function(x) NZ(x, "").Trim("/".ToCharArray))))

            Else
                Return String.Join("/",
                                   "https://" & Root.TrimEnd("/".ToCharArray),
                                   String.Join("/", URLParts.Where(Function(x) x > "").Select(Function(x) NZ(x, "").Trim("/".ToCharArray))))

            End If
        End If


    End Function

End Class

' Stand-in for the UrlCombine package: joins URL parts with single slashes.
Namespace UrlCombineLib
    Public Class UrlCombine
        Public Shared Function Combine(ParamArray parts As String()) As String
            Dim result As String = Nothing
            For Each part As String In parts
                If String.IsNullOrWhiteSpace(part) Then Continue For
                If result Is Nothing Then
                    result = part
                Else
                    result = result.TrimEnd("/"c) & "/" & part.TrimStart("/"c)
                End If
            Next
            Return If(result, "")
        End Function
    End Class
End Namespace

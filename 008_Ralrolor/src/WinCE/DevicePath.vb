Namespace WinCE
    ''' <summary>
    ''' Path rules of the handheld and its registry, where "\" separates the parts whatever the
    ''' host's own separator is (System.IO.Path uses "/" under Mono). Same results as
    ''' System.IO.Path on Windows for these backslash paths.
    ''' </summary>
    Friend Module DevicePath

        ''' <summary>"\Temp" and "a.txt" give "\Temp\a.txt"; a second part starting with "\" is returned alone.</summary>
        Friend Function Combine(ByVal path1 As String, ByVal path2 As String) As String
            If path1 Is Nothing OrElse path2 Is Nothing Then Throw New ArgumentNullException()
            If path1 = String.Empty OrElse path2.StartsWith("\") Then Return path2
            If path1.EndsWith("\") Then Return path1 & path2
            Return path1 & "\" & path2
        End Function

        ''' <summary>"\Temp\a.txt" gives "a.txt".</summary>
        Friend Function GetFileName(ByVal path As String) As String
            If path Is Nothing Then Return Nothing
            Return path.Substring(path.LastIndexOf("\"c) + 1)
        End Function

        ''' <summary>"\Temp\a.txt" gives "\Temp", "\Temp" gives "\", "\" gives Nothing and "a.txt" gives "".</summary>
        Friend Function GetDirectoryName(ByVal path As String) As String
            If path Is Nothing OrElse path = "\" Then Return Nothing
            Dim i As Integer = path.LastIndexOf("\"c)
            If i < 0 Then Return String.Empty
            Return If(i = 0, "\", path.Substring(0, i))
        End Function

    End Module
End Namespace

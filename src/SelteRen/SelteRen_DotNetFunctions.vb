Namespace DrawUserTexts.SelteRen
Public Module SelteRen_DotNetFunctions

    ''' <summary>
    ''' The file: URL of a path, such as file:///opt/plugin/Help/UserManual.html for that path.
    ''' </summary>
    Public Function FileUrlFromPath(path As String) As String
        Return New Uri(path).AbsoluteUri
    End Function

End Module
End Namespace

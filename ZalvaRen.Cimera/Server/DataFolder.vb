Namespace Server

    ''' <summary>
    ''' The data folder (appSettings DataFolder) that the Cimera services share
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class DataFolder

        ''' <summary>
        ''' The path of a name in a folder of the data folder, or Nothing when the name is not a plain file name
        ''' </summary>
        ''' <param name="lzFolder">Documents, Files or Index</param>
        ''' <param name="lzName">the file name</param>
        Friend Shared Function GetPath(ByVal lzFolder As String, ByVal lzName As String) As String
            If lzName = "" OrElse lzName = "." OrElse lzName = ".." OrElse lzName.IndexOfAny(New Char() {"/"c, "\"c}) >= 0 Then Return Nothing
            Dim lzPath As String = Path.Combine(ConfigurationManager.AppSettings("DataFolder") & "", lzFolder)
            Directory.CreateDirectory(lzPath)
            Return Path.Combine(lzPath, lzName)
        End Function

    End Class

End Namespace

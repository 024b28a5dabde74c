Public Class Util

    ''' <summary>
    ''' The folder that this library was loaded from. CodeBase gives its original place, also when
    ''' ASP.NET or a test runner loads a shadow copy.
    ''' </summary>
    Public Shared Function AppPath() As String
        Return System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
    End Function

End Class

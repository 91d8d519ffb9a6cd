Module AppPaths
    ''' <summary>
    ''' purpose: base path for everything.
    ''' </summary>
    Public CommonAppDataPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), System.Reflection.Assembly.GetExecutingAssembly.GetName.Name)

End Module

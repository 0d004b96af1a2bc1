Namespace Global.GalveTo
    ''' <summary>
    ''' Records take their root namespace from the entry assembly's entry point (BaseClassData._rootNameSpace),
    ''' which in the program is GalveTo.exe. The test domain has no entry assembly: Prepare runs this empty
    ''' Main once, so that the test assembly becomes it with an entry point in namespace GalveTo.
    ''' </summary>
    Public Module TestEntryPoint
        Public Sub Main()
        End Sub

        Public Sub Prepare()
            If Reflection.Assembly.GetEntryAssembly Is Nothing Then AppDomain.CurrentDomain.ExecuteAssembly(GetType(TestEntryPoint).Assembly.Location)
        End Sub
    End Module
End Namespace

' Stand-in for the Windows shell's COM object (ProgId Shell.Application): only its list of open browser tabs.

<ProgId("Shell.Application")>
Public Class ShellApplication
    ''' <summary>The open browser tabs of every process, in the order they were opened.</summary>
    Public Function Windows() As IEnumerable
        Return TabState.Load().Select(Function(t) New InternetExplorerApplication(t.WindowId, t.TabId)).ToList()
    End Function
End Class

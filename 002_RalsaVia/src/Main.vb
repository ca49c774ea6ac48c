Module Main
    <STAThread()> _
    Sub Main()
        ' My.User (the crash log's User) reads the thread's principal, which nothing else sets here.
        AppDomain.CurrentDomain.SetPrincipalPolicy(Security.Principal.PrincipalPolicy.WindowsPrincipal)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf My.Application.AppDomain_AssemblyResolve
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf My.Application.AppDomain_UnhandledException
        AddHandler Application.ThreadException, AddressOf My.Application.Application_ThreadException
        Classes.Client.Entry()
    End Sub
End Module

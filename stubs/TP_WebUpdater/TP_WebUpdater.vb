' Stand-in for the vendor's web updater TP_WebUpdater.exe, which 001's launcher starts (and
' downloads from the update site, also as TP_UpdateWebUpdater.exe). It records the command line
' it was started with in TP_WebUpdater.txt beside itself, and exits.
Module TP_WebUpdater
    Sub Main()
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TP_WebUpdater.txt"), Environment.CommandLine)
    End Sub
End Module

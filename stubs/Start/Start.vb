' The start of the stand-in for the host program, which is not here. It does the host's part
' and no more: opens the project's definition in project/, connects the data source through
' 016's BeforeConnectOuterDataSource, loads the tables through BeforeLoadOuterTable, calls
' Initialize (the parts are loaded as the host calls them), and shows the main window.
'   Start.exe [--user=NAME] [--drive=FOLDER]
' --user is the signed-in user (sign-in is not rebuilt; default 开发者); --drive is the folder
' the code's Windows drive (C:\…) points at (default: drive_c beside project/).
Module Start
    <STAThread>
    Sub Main(args As String())
        Dim project = Foxtable.Host.FindProject(AppDomain.CurrentDomain.BaseDirectory)
        Dim user = "开发者", drive = IO.Path.Combine(IO.Path.GetDirectoryName(project), "drive_c")
        For Each a In args
            If a.StartsWith("--user=") Then user = a.Substring(7)
            If a.StartsWith("--drive=") Then drive = IO.Path.GetFullPath(a.Substring(8))
        Next
        System.Windows.Forms.Application.EnableVisualStyles()
        ' An error in a handler is reported in the host's output, and the program goes on.
        System.Windows.Forms.Application.SetUnhandledExceptionMode(System.Windows.Forms.UnhandledExceptionMode.CatchException)
        AddHandler System.Windows.Forms.Application.ThreadException, Sub(s, e)
                                                                      Console.Error.WriteLine(e.Exception)
                                                                      Foxtable.Host.Trace("出错: " & e.Exception.Message)
                                                                  End Sub
        Foxtable.Host.Open(project, user, drive)
        System.Windows.Forms.Application.Run(Foxtable.MainWindow.Build())
    End Sub
End Module

' Runs the built program as the README starts it, beside pcscd, vpcd's readers and the stand-ins.
' The tests share the readers and the process list, so they stay in one class and run in turn.
Public Class ProgramTests
    Implements IDisposable
    ''' <summary>
    ''' Every Run starts in this folder, so relative arguments such as velroro.sh, Card.exe and
    ''' SmartCardReader.exe are found here.
    ''' </summary>
    Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Shared ReadOnly Program As String = Path.Combine(Folder, "SmartCardReader")
    ''' <summary>
    ''' This holds the processes one test started, in start order. xUnit makes a new instance for
    ''' each test and disposes it afterwards, so every test stops its own processes.
    ''' </summary>
    ReadOnly started As New List(Of Run)

    Class Run
        Public ReadOnly Process As Process
        ReadOnly output As New StringBuilder

        Sub New(file As String, arguments As String)
            Process = New Process With {.StartInfo = New ProcessStartInfo(file, arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Folder}}
            ' Lines arrive on another thread, so the lock is shared with Shows.
            AddHandler Process.OutputDataReceived, Sub(sender, e)
                                                       SyncLock output
                                                           output.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            Process.Start()
            Process.BeginOutputReadLine()
        End Sub

        ''' <summary>
        ''' Polls the output gathered so far for up to ten seconds. Output only grows, so text
        ''' printed before or after the call counts either way.
        ''' </summary>
        Function Shows(text As String) As Boolean
            Return Eventually(Function()
                                  SyncLock output
                                      Return output.ToString().Contains(text)
                                  End SyncLock
                              End Function)
        End Function
    End Class

    Function Start(file As String, Optional arguments As String = "") As Run
        started.Add(New Run(file, arguments))
        Return started.Last()
    End Function

    ' Under Mono a process is named after the file that it runs, as Windows names it after its .exe.
    Function StartProgram() As Run
        ' The copy is made once and kept for later tests.
        If Not File.Exists(Program) Then File.Copy("/usr/bin/mono", Program)
        Return Start(Program, "SmartCardReader.exe")
    End Function

    ''' <summary>
    ''' The condition is checked at least once. Between checks there is a 100 ms sleep, and False
    ''' comes only when it is still false after the ten-second deadline has passed.
    ''' </summary>
    Shared Function Eventually(condition As Func(Of Boolean)) As Boolean
        Dim deadline = Date.Now.AddSeconds(10)
        While Not condition()
            If Date.Now > deadline Then Return False
            Threading.Thread.Sleep(100)
        End While
        Return True
    End Function

    ' Mono keeps a key that a process has read, so each look is made in a new AppDomain.
    Shared Function Kodas() As String
        ' The domain's base is Folder. ReadKodas runs inside it and passes the value out through
        ' SetData, and GetData reads it back. Unloading the domain drops whatever it cached, so
        ' each call reads the registry anew.
        Dim domain = AppDomain.CreateDomain("registry", Nothing, Folder, Nothing, False)
        domain.DoCallBack(AddressOf ReadKodas)
        Kodas = CStr(domain.GetData("kodas"))
        AppDomain.Unload(domain)
    End Function

    Shared Sub ReadKodas()
        ' Registry.GetValue gives Nothing both when the key is missing and, through the default
        ' given here, when the value is missing.
        AppDomain.CurrentDomain.SetData("kodas", Registry.GetValue("HKEY_CURRENT_USER\Software\VB And VBA Program Settings\VELRORO9001_IVS\PARAMETRAI", "SYS_DarRegistered(kodas)", Nothing))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Later processes are ended first, so the program stops before the helpers it watches.
        ' Waiting for each exit keeps the next test from meeting leftovers.
        For Each run In Enumerable.Reverse(started)
            If Not run.Process.HasExited Then run.Process.Kill()
            run.Process.WaitForExit()
        Next
    End Sub

    <Fact>
    Sub PrintsTheStateOfEveryReader()
        Start("pcscd", "-f")
        Start("sh", "velroro.sh")
        Dim program = StartProgram()
        Assert.True(program.Shows("reader count: 2"))
        Assert.True(program.Shows("monitor count: 2"))
        Assert.True(program.Shows("Virtual PCD 00 00 state: Empty"))
    End Sub

    <Fact>
    Sub SecondCopyExits()
        Start("sh", "velroro.sh")
        Assert.True(StartProgram().Shows("velroro.exe: 1"))
        Dim second = StartProgram()
        ' WaitForExit(5000) is True only if the second copy ended within five seconds on its own.
        Assert.True(second.Process.WaitForExit(5000))
        Assert.True(second.Shows("smartcardreader.exe: 2"))
    End Sub

    <Fact>
    Sub ExitsWhenVelroroEnds()
        Dim velroro = Start("sh", "velroro.sh")
        Dim program = StartProgram()
        Assert.True(program.Shows("velroro.exe: 1"))
        velroro.Process.Kill()
        ' After velroro.sh is killed, the program must end within two seconds.
        Assert.True(program.Process.WaitForExit(2000))
        Assert.True(program.Shows("velroro.exe: 0"))
    End Sub

    <Fact>
    Sub ReadsEveryCardIntoTheRegistry()
        ' Passing False means a missing key is no error. With the key deleted, Kodas can only
        ' match a value written during this run.
        Registry.CurrentUser.DeleteSubKeyTree("Software\VB And VBA Program Settings\VELRORO9001_IVS", False)
        Start("pcscd", "-f")
        Start("sh", "velroro.sh")
        Dim program = StartProgram()
        Start("mono", "Card.exe 35963 04A1B2C3D4E5F6")
        ' The UID goes to vpcd's first reader, and the program must print both its leading bytes
        ' and the code.
        Assert.True(program.Shows("04A1B2C3"))
        Assert.True(program.Shows("77705923"))
        ' The registry write may come after the printed output, hence the polling.
        Assert.True(Eventually(Function() Kodas() = "77705923"))
        Start("mono", "Card.exe 35964 00A1B2000000")
        ' The text must end a line, so a longer hex string ending in A1B2 would not match.
        Assert.True(program.Shows("A1B2" & vbLf))
        Assert.True(program.Shows("41394"))
        Assert.True(Eventually(Function() Kodas() = "41394"))
    End Sub

    <Fact>
    Sub WaitsForReaders()
        Start("sh", "velroro.sh")
        Dim program = StartProgram()
        ' With pcscd not running yet, the program reports no readers. It must then find both
        ' readers and read a card without being restarted.
        Assert.True(program.Shows("reader count: 0"))
        Start("pcscd", "-f")
        Assert.True(program.Shows("reader count: 2"))
        Assert.True(program.Shows("monitor count: 2"))
        Start("mono", "Card.exe 35963 04A1B2C3D4E5F6")
        Assert.True(program.Shows("77705923"))
    End Sub
End Class

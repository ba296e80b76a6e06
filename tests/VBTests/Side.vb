Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>A working folder with its own Sample.ini (a free port) and the repository's Sample.def.</summary>
Friend NotInheritable Class Env
    Implements IDisposable

    ''' <summary>
    ''' Each Env gets a fresh temporary folder, so parallel tests do not share ini, def or log
    ''' files.
    ''' </summary>
    Public ReadOnly Dir As String = Directory.CreateTempSubdirectory("tds").FullName

    Public Sub New()
        ' Binding to port 0 lets the system pick a free port, which is released right away and
        ' written into the copied ini in place of PORT=5000.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        File.WriteAllText(Path.Combine(Dir, "Sample.ini"), File.ReadAllText(Root("Sample.ini")).Replace("PORT=5000", "PORT=" & port))
        File.Copy(Root("Sample.def"), Path.Combine(Dir, "Sample.def"))
    End Sub

    ''' <summary>
    ''' Walks up from the test binaries' folder and returns the path in the first folder that holds
    ''' name, throwing FileNotFoundException when none does.
    ''' </summary>
    Public Shared Function Root(name As String) As String
        Dim d As DirectoryInfo = New DirectoryInfo(AppContext.BaseDirectory)
        While d IsNot Nothing
            If File.Exists(Path.Combine(d.FullName, name)) Then Return Path.Combine(d.FullName, name)
            d = d.Parent
        End While
        Throw New FileNotFoundException(name)
    End Function

    Public Function Start(args As String) As Side
        ' Each program runs with the Env folder as its working directory, so relative paths it
        ' uses resolve inside that folder.
        Return New Side(Dir, Path.Combine(AppContext.BaseDirectory, "VBIo.dll"), args)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>One program started as the README starts it, answered at its prompts.</summary>
Friend NotInheritable Class Side
    Implements IDisposable

    Private ReadOnly p As Process
    Private ReadOnly o As New StringBuilder()

    Public Sub New(dir As String, dll As String, args As String)
        ' The dll path is quoted so a folder name with spaces stays one argument; UTF-8 decoding
        ' keeps the Japanese text the tests check.
        Dim psi As New ProcessStartInfo("dotnet", """" & dll & """ " & args) With {
            .WorkingDirectory = dir, .RedirectStandardInput = True, .RedirectStandardOutput = True,
            .UseShellExecute = False, .StandardOutputEncoding = Encoding.UTF8}
        p = Process.Start(psi)
        ' A background reader drains stdout in chunks of up to 4096 characters into o until end of
        ' stream, so the child does not stall on a full pipe and the thread does not keep the test
        ' process alive.
        Dim t As New Thread(Sub()
                                Dim b(4095) As Char
                                Dim n As Integer = p.StandardOutput.Read(b, 0, b.Length)
                                While n > 0
                                    SyncLock o
                                        o.Append(b, 0, n)
                                    End SyncLock
                                    n = p.StandardOutput.Read(b, 0, b.Length)
                                End While
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>
    ''' Returns a snapshot taken under the same lock the reader appends under.
    ''' </summary>
    Public ReadOnly Property Out As String
        Get
            SyncLock o
                Return o.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Flushing after all lines hands a whole menu answer to the child at once.
    ''' </summary>
    Public Sub Send(ParamArray lines As String())
        For Each l As String In lines
            p.StandardInput.WriteLine(l)
        Next
        p.StandardInput.Flush()
    End Sub

    ''' <summary>
    ''' Each search restarts one past the previous hit, so overlapping matches count; "aa" in "aaa"
    ''' counts 2.
    ''' </summary>
    Public Function Count(text As String) As Integer
        Dim s As String = Out, n As Integer = 0, i As Integer = s.IndexOf(text)
        While i >= 0
            n += 1
            i = s.IndexOf(text, i + 1)
        End While
        Return n
    End Function

    ''' <summary>Waits until text has been printed n times.</summary>
    Public Function WaitFor(text As String, Optional n As Integer = 1) As String
        ' Polls every 20 ms for up to 15 seconds; the timeout message carries everything printed
        ' so far.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Count(text) < n
            If sw.ElapsedMilliseconds > 15000 Then Throw New TimeoutException("'" & text & "' not printed; got:" & vbLf & Out)
            Thread.Sleep(20)
        End While
        Return Out
    End Function

    Public Function [Exit]() As String
        ' "0" is the menu answer that ends the program; the test fails if the program has not
        ' exited within 15 seconds.
        Send("0")
        If Not p.WaitForExit(15000) Then Throw New TimeoutException(Out)
        p.WaitForExit()
        Return Out
    End Function

    ''' <summary>Ctrl+C, as a terminal sends it; gives the exit code.</summary>
    Public Function Interrupt() As Integer
        ' Sends SIGINT to the process id through the kill command, so it needs a system that
        ' provides kill.
        Process.Start("kill", "-INT " & p.Id).WaitForExit()
        If Not p.WaitForExit(15000) Then Throw New TimeoutException(Out)
        Return p.ExitCode
    End Function

    ''' <summary>
    ''' done makes a second Dispose a no-op.
    ''' </summary>
    Private done As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        If done Then Return
        done = True
        ' Kills a still-running process, so a failed test leaves no child behind.
        If Not p.HasExited Then p.Kill()
        p.Dispose()
    End Sub
End Class

''' <summary>A host started, then an equipment, until the host is selected.</summary>
Friend NotInheritable Class Pair
    Implements IDisposable

    Public ReadOnly H As Side, E As Side

    Public Sub New(env As Env, opt As String)
        ' The equipment starts only after the host prints "(H) Opened". The constructor returns
        ' once the host is selected and the equipment has printed "Req (", so tests begin with a
        ' live link.
        H = env.Start("h " & opt)
        H.WaitFor("(H) Opened")
        E = env.Start("e " & opt)
        H.WaitFor("(H) Selected")
        E.WaitFor("Req (")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        H.Dispose()
        E.Dispose()
    End Sub
End Class

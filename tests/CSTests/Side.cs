/*
 * Test harness that runs the CSIo program as a child process in a throwaway folder and checks what
 * it prints. Env makes a temp folder with Sample.ini set to a free loopback port and a copy of
 * Sample.def, then Start launches a Side there. Side runs `dotnet CSIo.dll args`, and a background
 * thread gathers stdout into a locked buffer. Tests Send input lines, poll with WaitFor, then end
 * the run with Exit, Interrupt or Dispose.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace CSTests;

/// A working folder with its own Sample.ini (a free port) and the repository's Sample.def.
sealed class Env : IDisposable
{
    public readonly string Dir = Directory.CreateTempSubdirectory("tds").FullName;

    public Env()
    {
        // Port 0 lets the OS pick a free port; the listener stops before the program binds it, so
        // the port is only likely to be free.
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        // Only the exact text "PORT=5000" is replaced; without it the ini is copied unchanged.
        File.WriteAllText(Path.Combine(Dir, "Sample.ini"), File.ReadAllText(Root("Sample.ini")).Replace("PORT=5000", "PORT=" + port));
        File.Copy(Root("Sample.def"), Path.Combine(Dir, "Sample.def"));
    }

    public static string Root(string name)
    {
        // Searches the output folder, then each parent in turn; the nearest match wins.
        for (var d = new DirectoryInfo(AppContext.BaseDirectory); d != null; d = d.Parent)
            if (File.Exists(Path.Combine(d.FullName, name))) return Path.Combine(d.FullName, name);
        throw new FileNotFoundException(name);
    }

    public Side Start(string args) => new Side(Dir, Path.Combine(AppContext.BaseDirectory, "CSIo.dll"), args);

    public void Dispose() => Directory.Delete(Dir, true);
}

/// One program started as the README starts it, answered at its prompts.
sealed class Side : IDisposable
{
    readonly Process p;
    readonly StringBuilder o = new();

    public Side(string dir, string dll, string args)
    {
        var psi = new ProcessStartInfo("dotnet", $"\"{dll}\" {args}")
        {
            WorkingDirectory = dir, RedirectStandardInput = true, RedirectStandardOutput = true, UseShellExecute = false,
            StandardOutputEncoding = Encoding.UTF8,
        };
        p = Process.Start(psi)!;
        // Draining stdout keeps the child from blocking on a full pipe; Read returns 0 at end of
        // stream.
        new Thread(() =>
        {
            var b = new char[4096];
            int n;
            while ((n = p.StandardOutput.Read(b, 0, b.Length)) > 0) lock (o) o.Append(b, 0, n);
        }) { IsBackground = true }.Start();
    }

    public string Out { get { lock (o) return o.ToString(); } }

    public void Send(params string[] lines)
    {
        foreach (var l in lines) p.StandardInput.WriteLine(l);
        p.StandardInput.Flush();
    }

    public int Count(string text)
    {
        string s = Out;
        int n = 0;
        // The search resumes at i+1, so overlapping matches count: "aa" in "aaa" gives 2.
        for (int i = s.IndexOf(text); i >= 0; i = s.IndexOf(text, i + 1)) n++;
        return n;
    }

    /// Waits until text has been printed n times.
    public string WaitFor(string text, int n = 1, int ms = 15000)
    {
        var sw = Stopwatch.StartNew();
        // Counts cover all output since start, so n must include earlier prints.
        while (Count(text) < n)
        {
            if (sw.ElapsedMilliseconds > ms) throw new TimeoutException($"'{text}' x{n} not printed; got:\n{Out}");
            Thread.Sleep(20);
        }
        return Out;
    }

    public string Exit()
    {
        Send("0");
        if (!p.WaitForExit(15000)) throw new TimeoutException(Out);
        p.WaitForExit();
        return Out;
    }

    /// Ctrl+C, as a terminal sends it; gives the exit code.
    public int Interrupt()
    {
        // Sends SIGINT through the external kill command, so this needs a system that has kill.
        Process.Start("kill", $"-INT {p.Id}")!.WaitForExit();
        if (!p.WaitForExit(15000)) throw new TimeoutException(Out);
        return p.ExitCode;
    }

    public void Dispose()
    {
        if (!p.HasExited) p.Kill();
        p.Dispose();
    }
}

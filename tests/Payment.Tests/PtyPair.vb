''' <summary>
''' A socat pty pair: the ECR's end (a serial port for the payment library, which needs the pty shim
''' in LD_PRELOAD, as .ci/run sets it) and the far end. The processes started here end with it.
''' </summary>
Public Class PtyPair
    Implements IDisposable

    Public ReadOnly Ecr, Far As String
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "zvt-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _processes As New List(Of Process)

    Public Sub New()
        Assert.True(If(Environment.GetEnvironmentVariable("LD_PRELOAD"), "").Contains("ptyshim"), "LD_PRELOAD must name the pty shim (see .ci/run)")
        Directory.CreateDirectory(_folder)
        Ecr = Path.Combine(_folder, "ecr")
        Far = Path.Combine(_folder, "pt")
        Start("socat", $"pty,raw,echo=0,link={Ecr} pty,raw,echo=0,link={Far}")
        Dim deadline = Date.Now.AddSeconds(5)
        While Not (File.Exists(Ecr) AndAlso File.Exists(Far)) AndAlso Date.Now < deadline
            Thread.Sleep(20)
        End While
    End Sub

    Public Function Start(program As String, arguments As String) As Process
        Dim started = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _processes.Add(started)
        Return started
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each started In _processes
            Try
                started.Kill()
            Catch ex As InvalidOperationException
            End Try
        Next
        Directory.Delete(_folder, True)
    End Sub

End Class

''' <summary>The terminal stand-in on the far end: password 123456, 500.00 credit on its card.</summary>
Public Class TerminalFixture
    Inherits PtyPair

    Public Sub New()
        Dim terminal = Start("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PaymentTerminal.exe")}"" ""{Far}"" 123456 500")
        Dim ready = Task.Run(Function() terminal.StandardOutput.ReadLine())
        Assert.True(ready.Wait(15000) AndAlso ready.Result.StartsWith("terminal ready"), "terminal stand-in did not start")
    End Sub

End Class

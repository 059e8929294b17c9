Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The device side of a pseudo-terminal pair made by socat. The port side is linked as COMn in the
''' working directory, where Mono opens a port named COMn.
''' </summary>
Public Class SerialDevice
    Implements IDisposable

    Private ReadOnly Socat As Process
    Public ReadOnly PortName As String

    Public Sub New(ByVal Number As Integer)
        PortName = "COM" & Number
        Dim info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & PortName & " -")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Socat = Process.Start(info)
        Dim until As Date = Now.AddSeconds(5)
        Do Until File.Exists(PortName) OrElse Now > until
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub Send(ByVal Bytes() As Byte)
        Socat.StandardInput.BaseStream.Write(Bytes, 0, Bytes.Length)
        Socat.StandardInput.BaseStream.Flush()
    End Sub

    ''' <summary>
    ''' The next Count bytes that the port sent, or fewer when no more come within five seconds.
    ''' </summary>
    Public Function Receive(ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Received As Integer = 0
        Do While Received < Count
            Dim Reading = Socat.StandardOutput.BaseStream.ReadAsync(Buffer, Received, Count - Received)
            If Not Reading.Wait(5000) OrElse Reading.Result = 0 Then Exit Do
            Received += Reading.Result
        Loop
        ReDim Preserve Buffer(Received - 1)
        Return Buffer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Socat.StandardInput.Close()
        If Not Socat.WaitForExit(3000) Then Socat.Kill()
        If File.Exists(PortName) Then File.Delete(PortName)
    End Sub
End Class

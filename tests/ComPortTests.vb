Imports System.Collections.Generic
Imports System.IO.Ports
Imports System.Text
Imports VBLibraries.Communication
Imports Xunit

Public Class ComPortTests
    Implements IDisposable

    ''' <summary>
    ''' A socat pair linked as COM22 gives each test a device to talk to.
    ''' </summary>
    Private ReadOnly Device As New SerialDevice(22)
    ''' <summary>
    ''' WithEvents lets the Handles clauses below log every event, in order, into Reports.
    ''' </summary>
    Private WithEvents Port As New ComPort
    Private ReadOnly Reports As New List(Of String)

    Private Sub Port_OnComPortStatusReport(ByVal Sender As Object, ByVal Message As String) Handles Port.OnComPortStatusReport
        Reports.Add("status: " & Message)
    End Sub
    Private Sub Port_OnPortStateChange(ByVal Sender As Object, ByVal PortOpenState As Boolean) Handles Port.OnPortStateChange
        Reports.Add("open: " & PortOpenState)
    End Sub
    Private Sub Port_OnTxReport(ByVal Sender As Object, ByVal Message As String) Handles Port.OnTxReport
        Reports.Add("tx: " & Message)
    End Sub
    Private Sub Port_OnComPortError(ByVal Sender As Object, ByVal ErrorMessage As String) Handles Port.OnComPortError
        Reports.Add("error")
    End Sub

    Private Function OpenPort() As Boolean
        Port.SetPortName(Device.PortName)
        ' Reports is cleared after the name is set, so only what Open reports is kept.
        Reports.Clear()
        Return Port.Open()
    End Function

    <Fact>
    Public Sub OpenAndCloseReportTheirState()
        Assert.True(OpenPort())
        Assert.True(Port.isPortOpen)
        Assert.True(Port.Close())
        Assert.False(Port.isPortOpen)
        ' For both open and close, the status report comes before the state change.
        Assert.Equal({"status: Com port open", "open: True", "status: Com port close", "open: False"}, Reports)
    End Sub

    <Fact>
    Public Sub SentBytesAndLinesArriveAndAreTraced()
        Assert.True(OpenPort())
        Reports.Clear()
        Assert.True(Port.SendBytes({&H1, &HAB}))
        Assert.True(Port.SendLine("AB"))
        ' SendLine adds 0A and 0D after the text.
        Assert.Equal(New Byte() {&H1, &HAB, &H41, &H42, &HA, &HD}, Device.Receive(6))
        ' Each Tx report shows every byte as two hex digits plus a space; the line report covers
        ' only the text.
        Assert.Equal({"tx: 01 AB ", "tx: 41 42 "}, Reports)
    End Sub

    <Fact>
    Public Sub SettingChangedWhileOpenReopensThePort()
        Assert.True(OpenPort())
        ' Setting a value while the port is open should leave it open and still able to send.
        Assert.True(Port.SetPortBaudRate(9600))
        Assert.Equal(9600, Port.BaudRate)
        Assert.True(Port.isPortOpen)
        Assert.True(Port.SendBytes({&H55}))
        Assert.Equal(New Byte() {&H55}, Device.Receive(1))
    End Sub

    <Fact>
    Public Sub FailuresReturnFalseAndReportAnError()
        ' Sending on a port that was never opened gives False and a single error report.
        Assert.False(Port.SendBytes({&H1}))
        Assert.Equal({"error"}, Reports)
        ' No device is linked as COM23.
        Port.SetPortName("COM23")
        Reports.Clear()
        Assert.False(Port.Open())
        Assert.Equal({"error"}, Reports)
    End Sub

    <Fact>
    Public Sub AutodetectPortManualFindsTheDevice()
        Assert.Contains(Device.PortName, ComPort.AutodetectPortManual())
    End Sub

    <Fact>
    Public Sub AutodetectPortGivesTheSystemPortsSorted()
        Dim Expected As String() = SerialPort.GetPortNames()
        Array.Sort(Expected)
        ' With no system ports, the result is expected to be an array holding a single Nothing.
        If Expected.Length = 0 Then Expected = {Nothing}
        Assert.Equal(Expected, ComPort.AutodetectPort())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Port.Close()
        Device.Dispose()
    End Sub
End Class

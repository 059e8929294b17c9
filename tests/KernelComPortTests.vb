Imports System.Collections.Concurrent
Imports VBLibraries.Communication
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class KernelComPortTests
    Implements IDisposable

    ''' <summary>
    ''' The device is linked as COM21, matching the port number that OpenPort passes.
    ''' </summary>
    Private ReadOnly Device As New SerialDevice(21)
    Private ReadOnly Port As New KernelComPort

    Private Function OpenPort() As Boolean
        Return Port.Open(21, 9600, 8, Rs232.DataParity.None, Rs232.DataStopBit.One, 256)
    End Function

    ''' <summary>
    ''' Waits up to five seconds for the first item, then 200 ms more for any that follow it.
    ''' </summary>
    Private Shared Sub WaitForItems(Of T)(ByVal Queue As ConcurrentQueue(Of T))
        Dim until As Date = Now.AddSeconds(5)
        Do While Queue.IsEmpty AndAlso Now < until
            Threading.Thread.Sleep(10)
        Loop
        ' The extra 200 ms lets any stray later item arrive, so that Single and Equal can catch
        ' it.
        Threading.Thread.Sleep(200)
    End Sub

    <Fact>
    Public Sub BytesFromTheDeviceArriveAsOneBlock()
        Dim Blocks As New ConcurrentQueue(Of Byte())
        Dim Reports As New ConcurrentQueue(Of String)
        AddHandler Port.OnDataInBuffer, Sub(s, b) Blocks.Enqueue(b)
        AddHandler Port.OnRxReport, Sub(s, m) Reports.Enqueue(m)
        Assert.True(OpenPort())
        Device.Send({1, 2, 3})
        WaitForItems(Reports)
        ' Three bytes sent together should come as one block and one Rx report.
        Assert.Equal({"01 02 03 "}, Reports)
        Assert.Equal(New Byte() {1, 2, 3}, Assert.Single(Blocks))
    End Sub

    <Fact>
    Public Sub OpenTwiceStartsOneReader()
        Dim Blocks As New ConcurrentQueue(Of Byte())
        AddHandler Port.OnDataInBuffer, Sub(s, b) Blocks.Enqueue(b)
        ' The second reader's start is a race, so it takes a few tries to show.
        For Attempt As Integer = 1 To 10
            Assert.True(OpenPort())
            ' The second Open must not start a second reader, which would split the bytes across
            ' blocks.
            Assert.True(OpenPort())
            Device.Send({1, 2, 3, 4, 5, 6, 7, 8})
            WaitForItems(Blocks)
            ' Terminating before the asserts closes the port so that the next attempt opens
            ' afresh.
            Port.Terminate()
            Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, Assert.Single(Blocks))
            ' The block is taken out so the next attempt starts with an empty queue.
            Blocks.TryDequeue(Nothing)
        Next
    End Sub

    <Fact>
    Public Sub WritesArriveAndAreTraced()
        Dim Reports As New ConcurrentQueue(Of String)
        AddHandler Port.OnTxReport, Sub(s, m) Reports.Enqueue(m)
        Assert.True(OpenPort())
        Port.Write(New Byte() {&H1, &HFE})
        Port.Write("AB")
        Assert.Equal(New Byte() {&H1, &HFE, &H41, &H42}, Device.Receive(4))
        Assert.Equal({"01 FE ", "41 42 "}, Reports)
    End Sub

    <Fact>
    Public Sub TerminateStopsTheReaderAndClosesThePort()
        Assert.True(OpenPort())
        ' Terminate runs on a task with a 5 s limit, so a reader that never stops fails the test
        ' instead of hanging it.
        Assert.True(Threading.Tasks.Task.Run(AddressOf Port.Terminate).Wait(5000))
        Assert.False(Port.IsOpen)
    End Sub

    <Fact>
    Public Sub OpenWithNoDeviceFails()
        ' No device is linked as COM24, so Open should return False.
        Assert.False(Port.Open(24, 9600, 8, Rs232.DataParity.None, Rs232.DataStopBit.One, 256))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This runs after every test, including those that already called Terminate.
        Port.Terminate()
        Device.Dispose()
    End Sub
End Class

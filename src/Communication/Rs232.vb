Imports System.IO.Ports

Namespace Communication
''' <summary>
''' Serial port numbered as COMn. Settings are applied when the port opens, and reads fill
''' InputStream a block at a time.
''' </summary>
Public Class Rs232

#Region "Constants"
    ''' <summary>
    ''' Milliseconds that Read waits for a byte before it throws, which ends a burst.
    ''' </summary>
    Public Const READ_TIME_OUT As Integer = 50
#End Region

    ''' <summary>
    ''' Values of System.IO.Ports.Parity, so each converts directly.
    ''' </summary>
    Public Enum DataParity
        None = System.IO.Ports.Parity.None
        Odd = System.IO.Ports.Parity.Odd
        Even = System.IO.Ports.Parity.Even
        Mark = System.IO.Ports.Parity.Mark
        Space = System.IO.Ports.Parity.Space
    End Enum
    ''' <summary>
    ''' Values of System.IO.Ports.StopBits, so each converts directly.
    ''' </summary>
    Public Enum DataStopBit
        None = StopBits.None
        One = StopBits.One
        Two = StopBits.Two
        OnePointFive = StopBits.OnePointFive
    End Enum

    'CLASS VARIABLES
    Private _serialPort As SerialPort

    'GETTERS AND SETTERS
    ''' <summary>
    ''' Port n is the port named "COM" &amp; n.
    ''' </summary>
    Public Property Port As Integer = 1
    Public Property BaudRate As Integer = 9600
    Public Property DataBit As Integer = 8
    Public Property Parity As DataParity = DataParity.None
    Public Property StopBit As DataStopBit = DataStopBit.One
    ''' <summary>
    ''' Size of the read buffer in bytes.
    ''' </summary>
    Public Property BufferSize As Integer = 4096
    ''' <summary>
    ''' The bytes taken by the last Read.
    ''' </summary>
    Public InputStream() As Byte

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return _serialPort.IsOpen
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        _serialPort = New SerialPort
    End Sub

    ''' <summary>
    ''' Applies the settings and opens the port. Throws when the port can't be opened.
    ''' </summary>
    Public Sub Open()
        _serialPort.PortName = "COM" & Port
        _serialPort.BaudRate = BaudRate
        _serialPort.DataBits = DataBit
        _serialPort.Parity = Parity
        _serialPort.StopBits = StopBit
        _serialPort.ReadBufferSize = BufferSize
        _serialPort.ReadTimeout = READ_TIME_OUT
        _serialPort.Open()
    End Sub
    Public Sub Close()
        _serialPort.Close()
    End Sub

    ''' <summary>
    ''' Reads up to Bytes bytes into InputStream and returns how many arrived. Throws a
    ''' TimeoutException when none arrives within READ_TIME_OUT.
    ''' </summary>
    Public Function Read(ByVal Bytes As Integer) As Integer
        ReDim InputStream(Bytes - 1)
        Return _serialPort.Read(InputStream, 0, Bytes)
    End Function
    Public Sub Write(ByVal Buffer() As Byte)
        _serialPort.Write(Buffer, 0, Buffer.Length)
    End Sub
    Public Sub Write(ByVal Buffer As String)
        _serialPort.Write(Buffer)
    End Sub

    ''' <summary>
    ''' The pause between reads. It runs on the reader thread, so it only sleeps.
    ''' </summary>
    Public Sub Wait()
        System.Threading.Thread.Sleep(1)
    End Sub

End Class
End Namespace

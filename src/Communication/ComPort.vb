' Wraps a System.IO.Ports.SerialPort so callers can configure, open, close, write to and receive
' from a port, with results given as Boolean returns and events instead of thrown exceptions. Each
' setter that changes a line setting while the port is open closes the port, applies the value and
' reopens it. The constructor runs these setters to apply its defaults. Sent and received bytes
' are turned into space-separated two-digit hex text for OnTxReport and OnRxReport when
' GenerateOnTxandRxReport is on. Close sets StopFlag before closing so that a running receive loop
' stops, and Open clears the flag again.
Imports System.IO.Ports
Imports VBLibraries.Utils.BaseUtility

Namespace Communication
Public Class ComPort


#Region "Constants"
    'CONSTANT DECLARATIONS
    Public Const TIME_DELAY_FOR_CLOSING_PORT As ULong = 50UL
#End Region

    'CLASS VARIABLES
    Private WithEvents _serialPort As SerialPort
    ''' <summary>
    ''' Checked on every pass of the receive loop in _serialPort_DataReceived. Close sets it, and
    ''' Open, the constructor and a failed Close clear it, so bytes stop being collected as soon as
    ''' a close begins.
    ''' </summary>
    Private StopFlag As Boolean = False

#Region "Events"
    'CLASS EVENTS
    Public Event OnComPortStatusReport(ByVal Sender As Object, ByVal Message As String)
    Public Event OnRxReport(ByVal Sender As Object, ByVal Message As String)
    Public Event OnTxReport(ByVal Sender As Object, ByVal Message As String)
    Public Event OnComPortError(ByVal Sender As Object, ByVal ErrorMessage As String)
    Public Event OnPortStateChange(ByVal Sender As Object, ByVal PortOpenState As Boolean)
    Public Event OnDataInBuffer(ByVal Sender As Object, ByVal ByteArray() As Byte)
    Public Event OnPortNameChange(ByVal Sender As Object, ByVal NewPortName As String)
    Public Event OnPortBaudChange(ByVal Sender As Object, ByVal NewBaudRate As Integer)
    Public Event OnPortParityChange(ByVal Sender As Object, ByVal NewParityRate As Parity)
    Public Event OnPortHandshakeChange(ByVal Sender As Object, ByVal NewHandshake As Handshake)
#End Region


    'GETTERS AND SETTERS
    Public ReadOnly Property PortName() As String
        Get
            ' Each getter returns a fallback when reading the port throws. Returning Nothing gives
            ' 0 for the Integer properties and the zero member, Handshake.None, for Handshake.
            Try
                Return _serialPort.PortName
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Parity() As Parity
        Get
            Try
                Return _serialPort.Parity
            Catch ex As Exception
                Return Parity.None
            End Try
        End Get
    End Property
    Public ReadOnly Property BaudRate() As Integer
        Get
            Try
                Return _serialPort.BaudRate
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property StopBits() As StopBits
        Get
            Try
                Return _serialPort.StopBits
            Catch ex As Exception
                Return StopBits.None
            End Try
        End Get
    End Property
    Public ReadOnly Property DataBits() As Integer
        Get
            Try
                Return _serialPort.DataBits
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property Handshake() As Handshake
        Get
            Try
                Return _serialPort.Handshake
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Public ReadOnly Property isPortOpen() As Boolean
        Get
            Try
                Return _serialPort.IsOpen
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Backing field for the Tx and Rx hex reports; the constructor sets it to True, so reports are
    ''' on by default.
    ''' </summary>
    Private _GenerateOnTxandRxReport As Boolean
    Public Property GenerateOnTxandRxReport() As Boolean
        Get
            Return _GenerateOnTxandRxReport
        End Get
        Set(ByVal value As Boolean)
            _GenerateOnTxandRxReport = value
        End Set
    End Property


    ''' <summary>
    ''' Returns False instead of throwing when the port rejects the value, for example a negative
    ''' timeout other than SerialPort.InfiniteTimeout.
    ''' </summary>
    Public Function SetReadTimeOut(ByVal Value As Integer) As Boolean
        Try
            _serialPort.ReadTimeout = Value
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SetWriteTimeOut(ByVal Value As Integer) As Boolean
        Try
            _serialPort.WriteTimeout = Value
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Both branches drive DTR low and differ only in RTS. The method then blocks in Time.Wait(250)
    ''' before returning True, so the caller goes on only after that pause.
    ''' </summary>
    Public Function SetBootRomMode(ByVal Enabled As Boolean) As Boolean
        Try
            If Enabled Then
                'place in boot rom mode
                _serialPort.DtrEnable = False
                _serialPort.RtsEnable = True
            Else
                _serialPort.DtrEnable = False
                _serialPort.RtsEnable = False
            End If
            VBLibraries.Utils.BaseUtility.Time.Wait(250)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes and reopens the underlying port directly rather than through Close and Open, so
    ''' StopFlag is left as it is and no OnPortStateChange is raised. If reopening under the new
    ''' name throws, the port stays closed, OnComPortError is raised and False is returned.
    ''' </summary>
    Public Function SetPortName(ByVal newPortName As String) As Boolean
        Dim PreviousPortName As String

        ' VB treats Nothing as equal to "", so both an empty name and Nothing skip the change and
        ' return True without raising any event.
        If newPortName <> "" Then
            'Set new port name
            PreviousPortName = _serialPort.PortName
            Try
                If _serialPort.IsOpen Then
                    'Port is opened, close it
                    _serialPort.Close()
                    _serialPort.PortName = newPortName
                    'open port
                    _serialPort.Open()
                Else
                    _serialPort.PortName = newPortName
                End If
                ' Raised even when the name is unchanged, while the status report below is raised
                ' only for a real change.
                RaiseEvent OnPortNameChange(Me, newPortName)
                If PreviousPortName <> newPortName Then
                    RaiseEvent OnComPortStatusReport(Me, "Setting New Port: " & newPortName)
                End If
            Catch ex As Exception
                RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to change the selected com port: " & ex.Message)
                Return False
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' When the port is already open, no events are raised, but StopFlag is still cleared and True
    ''' is returned.
    ''' </summary>
    Public Function Open() As Boolean
        Try
            If Not _serialPort.IsOpen Then
                _serialPort.Open()
                Try
                    ' A failure to clear the break state is ignored, so it cannot make a
                    ' successful open report failure.
                    _serialPort.BreakState = False
                Catch ex As Exception
                End Try
                RaiseEvent OnComPortStatusReport(Me, "Com port open")
                RaiseEvent OnPortStateChange(Me, True)
            End If
            StopFlag = False
            Return True
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to open the com port: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Raises both close events even when the port was already closed.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            ' Set first so that a receive loop running on another thread exits at its next check
            ' instead of reading from a port that is being closed.
            StopFlag = True
            If _serialPort.IsOpen Then
                VBLibraries.Utils.BaseUtility.Time.Wait(TIME_DELAY_FOR_CLOSING_PORT)
                Try
                    _serialPort.DiscardInBuffer()
                    _serialPort.DiscardOutBuffer()
                Catch ex As Exception
                End Try
                _serialPort.Close()
            End If
            RaiseEvent OnComPortStatusReport(Me, "Com port close")
            RaiseEvent OnPortStateChange(Me, False)
            Return True
        Catch ex As Exception
            ' An error in the close steps is reported, and receiving is left enabled.
            StopFlag = False
            RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to close the com port: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' An unchanged rate returns True without any event or reopen. Inside the change branch the two
    ''' values always differ, so the status report always follows OnPortBaudChange.
    ''' </summary>
    Public Function SetPortBaudRate(ByVal newBaudRate As Integer) As Boolean
        Dim PreviousBaudRate As Integer

        Try
            'Sets the Baud Rate for serial port
            PreviousBaudRate = _serialPort.BaudRate
            If _serialPort.BaudRate <> newBaudRate Then
                'Baud rate has changed
                If _serialPort.IsOpen Then
                    'Port is Opened
                    _serialPort.Close()
                    ' If reopening throws, the port is left closed with the new rate already
                    ' applied, and OnComPortError is raised without any OnPortStateChange.
                    VBLibraries.Utils.BaseUtility.Time.Wait(TIME_DELAY_FOR_CLOSING_PORT)
                    _serialPort.BaudRate = newBaudRate
                    _serialPort.Open()
                Else
                    'Port is Closed
                    _serialPort.BaudRate = newBaudRate
                End If
                RaiseEvent OnPortBaudChange(Me, newBaudRate)
                If PreviousBaudRate <> newBaudRate Then
                    RaiseEvent OnComPortStatusReport(Me, "Setting Baud Rate: " & newBaudRate.ToString)
                End If
            End If
            Return True
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to set the com port baud rate: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Follows the same rules as SetPortBaudRate: nothing happens for an unchanged value, and a
    ''' failed reopen leaves the port closed with the new parity.
    ''' </summary>
    Public Function SetPortParity(ByVal newParity As Parity) As Boolean
        Dim PreviousParity As Parity

        Try
            '//Sets the Parity of serial port
            PreviousParity = _serialPort.Parity
            If _serialPort.Parity <> newParity Then
                'Parity has changed
                If _serialPort.IsOpen Then
                    'Port is Opened
                    _serialPort.Close()
                    VBLibraries.Utils.BaseUtility.Time.Wait(TIME_DELAY_FOR_CLOSING_PORT)
                    _serialPort.Parity = newParity
                    'open port
                    _serialPort.Open()
                Else
                    'port is Closed
                    _serialPort.Parity = newParity
                End If

                RaiseEvent OnPortParityChange(Me, newParity)
                If PreviousParity <> newParity Then
                    RaiseEvent OnComPortStatusReport(Me, "Setting parity: " & newParity.ToString)
                End If
            End If
            Return True
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to set the com port parity: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Follows the same steps as the other setters, but the only event raised is the status report,
    ''' since there is no data-bits change event.
    ''' </summary>
    Public Function SetPortDataBits(ByVal newDataBits As Integer) As Boolean
        Dim PreviousDataBits As Integer

        Try
            'Sets the data bits for serial port
            PreviousDataBits = _serialPort.DataBits
            If _serialPort.DataBits <> newDataBits Then
                'Data bits has changed
                If _serialPort.IsOpen Then
                    'Port is Opened
                    _serialPort.Close()
                    VBLibraries.Utils.BaseUtility.Time.Wait(TIME_DELAY_FOR_CLOSING_PORT)
                    _serialPort.DataBits = newDataBits
                    'open port
                    _serialPort.Open()
                Else
                    _serialPort.DataBits = newDataBits
                End If
                If PreviousDataBits <> newDataBits Then
                    RaiseEvent OnComPortStatusReport(Me, "Setting Port Data Bits: " & newDataBits.ToString)
                End If
            End If
            Return True
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to set the com port data bits: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Like SetPortDataBits, this raises only the status report on a change. StopBits.None is
    ''' rejected by SerialPort, so it comes back as False through the error path.
    ''' </summary>
    Public Function SetPortStopBits(ByVal newStopBits As StopBits) As Boolean
        Dim PreviousStopBits As StopBits

        Try
            'Sets the Stop Bits for serial port
            PreviousStopBits = _serialPort.StopBits
            If _serialPort.StopBits <> newStopBits Then
                'Stop Bits has changed
                If _serialPort.IsOpen Then
                    'Port is Opened
                    _serialPort.Close()
                    VBLibraries.Utils.BaseUtility.Time.Wait(TIME_DELAY_FOR_CLOSING_PORT)
                    _serialPort.StopBits = newStopBits
                    'open port
                    _serialPort.Open()
                Else
                    'Port is Closed
                    _serialPort.StopBits = newStopBits
                End If
                If PreviousStopBits <> newStopBits Then
                    RaiseEvent OnComPortStatusReport(Me, "Setting Port Stop Bits: " & newStopBits.ToString())
                End If
            End If
            Return True
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to set the com port stop bits: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Raises OnPortHandshakeChange and then the status report, and only when the handshake
    ''' actually differs from the current one.
    ''' </summary>
    Public Function SetPortHandshake(ByVal newHandshake As Handshake) As Boolean
        Dim PreviousHandshake As Handshake
        Try
            'Sets the Handshake for serial port
            PreviousHandshake = _serialPort.Handshake
            If _serialPort.Handshake <> newHandshake Then
                'Handshake has changed
                If _serialPort.IsOpen Then
                    'Port is Opened
                    _serialPort.Close()
                    VBLibraries.Utils.BaseUtility.Time.Wait(TIME_DELAY_FOR_CLOSING_PORT)
                    _serialPort.Handshake = newHandshake
                    'open port
                    _serialPort.Open()
                Else
                    'Port is Closed
                    _serialPort.Handshake = newHandshake
                End If


                RaiseEvent OnPortHandshakeChange(Me, newHandshake)
                If PreviousHandshake <> newHandshake Then
                    RaiseEvent OnComPortStatusReport(Me, "Setting Port Handshake: " & newHandshake.ToString())
                End If
            End If
            Return True
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while trying to set the com port hand shake protocol: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The array is not modified even though it is passed ByRef. For {&amp;H1A, &amp;H05} the
    ''' report text is "1A 05 ". The report is raised before writing, so it appears even when the
    ''' write then fails.
    ''' </summary>
    Public Function SendBytes(ByRef ByteArray() As Byte) As Boolean
        Dim Temp As String
        Dim I As Integer

        Try
            If _serialPort.IsOpen Then
                Temp = ""
                ' A Nothing array makes LBound throw, which is caught by the outer handler and
                ' reported as a transmit error.
                For I = LBound(ByteArray) To UBound(ByteArray)
                    Temp = Temp & String.Format("{0:X2}", ByteArray(I)) & " "
                Next
                Try
                    If _GenerateOnTxandRxReport Then
                        RaiseEvent OnTxReport(Me, Temp)
                    End If
                    ' Writes UBound+1 bytes from index 0, which covers the whole of a zero-based
                    ' array. An empty array has UBound -1 and writes zero bytes.
                    _serialPort.Write(ByteArray, 0, UBound(ByteArray) + 1)
                    Return True
                Catch ex As Exception
                    RaiseEvent OnComPortError(Me, "The application has encountered an error while transmitting data on the com port: " & ex.Message)
                    Return False

                End Try
            Else
                RaiseEvent OnComPortError(Me, "The application is trying to send a command while the port is closed.")
                Return False
            End If
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while transmitting data on the com port: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reports each character by its Asc code, so "AB" is reported as "41 42 ". The terminator is
    ''' not part of the report.
    ''' </summary>
    Public Function SendLine(ByVal Data As String) As Boolean

        Dim Temp As String
        Dim C As Char

        Try
            If _serialPort.IsOpen Then
                Try
                    Temp = ""
                    For Each C In Data
                        Temp = Temp & String.Format("{0:X2}", Asc(C)) & " "
                    Next
                    'clear out extra data
                    If _GenerateOnTxandRxReport Then RaiseEvent OnTxReport(Me, Temp)
                    Try
                        ' Received bytes still waiting in the input buffer are dropped before the
                        ' command goes out, so anything read afterwards arrived after this call; a
                        ' failure to discard is ignored.
                        _serialPort.DiscardInBuffer()
                    Catch ex As Exception
                    End Try
                    ' Appends LF and then CR, in that order, and encodes the text with the port's
                    ' Encoding setting.
                    _serialPort.Write(Data & vbLf & vbCr)
                    Return True
                Catch ex As Exception
                    RaiseEvent OnComPortError(Me, "The application has encountered an error while transmitting data on the com port: " & ex.Message)
                    Return False
                End Try
            Else
                RaiseEvent OnComPortError(Me, "The application is trying to send a command while the port is closed.")
                Return False
            End If
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "The application has encountered an error while transmitting data on the com port: " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Starts from a one-element array, so when no ports exist the result has length 1 holding
    ''' Nothing. If enumeration throws, whatever was collected is returned without sorting.
    ''' </summary>
    Public Shared Function AutodetectPort() As String()
        Dim EquippedPorts As String()
        Dim FoundPortName As String
        Dim Index As Integer

        ReDim EquippedPorts(0)
        Index = 0
        Try
            'Search for available COM ports in the system
            For Each FoundPortName In My.Computer.Ports.SerialPortNames
                ReDim Preserve EquippedPorts(Index)
                EquippedPorts(Index) = FoundPortName
                Index = Index + 1
            Next
            'sort array, from COM1 to COMXXX
            Array.Sort(EquippedPorts)
        Catch ex As Exception
        End Try
        Return EquippedPorts
    End Function
    ''' <summary>
    ''' Lists only COM1 to COM255 names that open successfully, so a port already open elsewhere is
    ''' left out. The results come out in probe order, and an empty search gives a single Nothing
    ''' element.
    ''' </summary>
    Public Shared Function AutodetectPortManual() As String()
        Dim PortNumber As Short
        Dim EquippedPorts As String()
        Dim Index As Short
        Dim ProbePort As New SerialPort
        Dim NewPortName As String

        'autodetect if there is an available port
        ReDim EquippedPorts(0)
        Index = 0

        'Search for available COM ports in the system
        For PortNumber = 1 To 255
            Try
                NewPortName = "COM" & PortNumber
                ProbePort.PortName = NewPortName
                Try
                    ProbePort.Open()
                    ReDim Preserve EquippedPorts(Index)
                    EquippedPorts(Index) = NewPortName
                    Index = Index + 1
                Catch ex As Exception
                End Try
            Catch ex As Exception
            Finally
                Try
                    ' Runs after every probe, whether or not the open succeeded, so each listed
                    ' port is closed again before the next name is tried.
                    ProbePort.Close()
                Catch ex As Exception
                End Try
            End Try
        Next
        Return EquippedPorts
    End Function


#Region "Constructors"
    ''' <summary>
    ''' The port is new and closed, so the setters below never reopen it. Setters whose value
    ''' already matches the SerialPort default raise no status report; the baud rate, for example,
    ''' changes from 9600 to 19200 and does report.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _serialPort = New SerialPort
        'Setup defauls
        SetPortName("COM1")
        SetPortBaudRate(19200)
        SetPortParity(Parity.None)
        SetPortDataBits(8)
        SetPortStopBits(System.IO.Ports.StopBits.One)
        SetPortHandshake(Handshake.None)
        SetBootRomMode(False)
        _serialPort.ReadTimeout = 100 'Returns exception if no data is available
        _serialPort.WriteTimeout = 100 'returns exception if data cannot be written in time allowed
        StopFlag = False
        ' Events raised in the constructor reach no handler, since none can be attached before New
        ' returns.
        If _serialPort.IsOpen Then
            RaiseEvent OnPortStateChange(Me, True)
        Else
            RaiseEvent OnPortStateChange(Me, False)
        End If
        _GenerateOnTxandRxReport = True
    End Sub


#End Region

    ''' <summary>
    ''' Event Triggered when data is received on the com port
    ''' </summary>
    ''' <param name="sender">The sender of this event</param>
    ''' <param name="e">Event Arguments</param>
    ''' <remarks>The received bytes will be formated into strings for data backwards compabitility with VB programs. But data is extracted in byte form.</remarks>
    Private Sub _serialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles _serialPort.DataReceived
        ' Runs on the thread SerialPort uses for DataReceived, so every event raised here reaches
        ' its handlers on that thread and not on a UI thread.
        Dim ByteBuffer(0) As Byte
        Dim RxByte As Byte
        Dim i As Short
        Dim Temp As String

        Try
            'Store entire data in byte array
            Temp = ""
            RxByte = 0
            i = 0
            ' BytesToRead is read again on each pass, so bytes that arrive during the loop join
            ' the same batch. Close setting StopFlag or closing the port ends the batch early, and
            ' the bytes read so far are still delivered.
            Do Until StopFlag OrElse Not _serialPort.IsOpen OrElse _serialPort.BytesToRead <= 0
                ' With the 100 ms read timeout set by the constructor, a ReadByte that finds no
                ' data throws. The catch below then drops the partly built batch and raises
                ' OnComPortError instead.
                RxByte = _serialPort.ReadByte
                ' Grows the buffer by one element per byte, so after n bytes its length is exactly
                ' n. For 0x02 then 0x41 the buffer is {2, 65} and Temp is "02 41 ".
                ReDim Preserve ByteBuffer(i)
                ByteBuffer(i) = RxByte
                ' i is a Short, so a batch of more than 32767 bytes in one call throws an
                ' overflow. That ends in the catch, and the batch is not delivered.
                i += 1
                Temp = Temp & String.Format("{0:X2}", RxByte) & " "

            Loop
            ' When no byte was read, the one-element starting buffer is never delivered and no
            ' report is raised.
            If i <> 0 Then
                RaiseEvent OnDataInBuffer(Me, ByteBuffer)
                If _GenerateOnTxandRxReport AndAlso Temp <> "" Then
                    RaiseEvent OnRxReport(Me, Temp)
                End If
            End If
        Catch ex As Exception
            RaiseEvent OnComPortError(Me, "Error in _serialPort_DataReceived: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace

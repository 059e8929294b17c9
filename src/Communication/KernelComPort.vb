Imports VBLibraries.Utils.BaseUtility

''' <summary>
''' Clase que deriva de la Rs232 e implementa una comunciación assincrona ya que puede recibir bytes en cualquier momento.
''' </summary>
''' <remarks></remarks>
Namespace Communication
Public Class KernelComPort
    Inherits Rs232
    Dim QuitThread As Boolean = False
    Dim ThreadRunning As Boolean = False


    Dim ReadT As System.Threading.Thread

    Public Event OnRxReport(ByVal Sender As Object, ByVal Message As String)
    Public Event OnTxReport(ByVal Sender As Object, ByVal Message As String)
    ''' <summary>
    ''' The Rx events are raised on the reader thread, so Windows Forms handlers must marshal to the
    ''' UI thread before touching controls.
    ''' </summary>
    Public Event OnDataInBuffer(ByVal Sender As Object, ByVal ByteArray() As Byte)

    Public Sub New()
        MyBase.New()
        Me.QuitThread = False
    End Sub

    ''' <summary>
    ''' Open cx and start Acumulate data thread
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Open() As Boolean
        Try
            If Me.IsOpen = False Then
                MyBase.Open()
            End If
            Me.QuitThread = False
            If (Not Me.ThreadRunning) Then
                Me.ReadT = New System.Threading.Thread(AddressOf Me.ReadThread)
                ' Set before the start, so a second Open right after this one starts no other reader.
                Me.ThreadRunning = True
                Me.ReadT.Start()
            End If
            Return True
        Catch ex As Exception
            ' Any failure returns False instead of throwing.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Open comunication and start Acumulate Data Thread
    ''' </summary>
    ''' <param name="Port">Port to open ie 1,2</param>
    ''' <param name="BaudRate">Baud rate</param>
    ''' <param name="DataBit">DataBites</param>
    ''' <param name="Parity">Parity</param>
    ''' <param name="StopBit">StopBit</param>
    ''' <param name="BufferSize">buffer size</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Open(ByVal Port As Integer, ByVal BaudRate As Integer, ByVal DataBit As Integer, ByVal Parity As DataParity, ByVal StopBit As DataStopBit, ByVal BufferSize As Integer) As Boolean
        ' If the port is already open, Open skips MyBase.Open, so these new settings are not
        ' applied until the port is closed.
        Me.Port = Port
        Me.BaudRate = BaudRate
        Me.DataBit = DataBit
        Me.Parity = Parity
        Me.StopBit = StopBit
        Me.BufferSize = BufferSize
        Return Me.Open()
    End Function

    ''' <summary>
    ''' thread func that acumulates the received data 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadThread()
        Try
            While ((Me.QuitThread = False) AndAlso (Me.IsOpen))
                Try
                    Dim strTmp As String = ""
                    ' The array starts with one element, and ReDim Preserve buffer(i) with i = 0
                    ' keeps that size, so three bytes read give a 3-byte array rather than 4.
                    Dim buffer() As Byte = {0}
                    Dim RxByte As Byte
                    Dim i As Integer = 0

                    Try
                        ' A block ends when Read(1) returns 0 or throws, so each burst of bytes is
                        ' reported as one event.
                        While Read(1) > 0


                            RxByte = InputStream(0)
                            strTmp += String.Format("{0:X2}", RxByte) + " "
                            ReDim Preserve buffer(i)
                            buffer(i) = RxByte
                            i += 1
                            Wait()
                        End While
                    Catch e As Exception
                    End Try
                    ' Events are raised only when at least one byte arrived.
                    If strTmp.Length > 0 Then
                        RaiseEvent OnRxReport(Me, strTmp)
                        RaiseEvent OnDataInBuffer(Me, buffer)
                    End If
                Catch ex As Exception

                End Try
                Wait()
            End While

        Catch ex As System.Exception

        Finally
            ' Clearing this lets a later Open start a new reader thread.
            Me.ThreadRunning = False
        End Try
    End Sub
    ''' <summary>
    ''' stop all threads and close all opened cxs and close ports
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Terminate()
        Try
            Me.QuitThread = True

            If (Me.IsOpen) Then
                Me.Close()

            End If
            ' Join waits for the reader thread to exit, so calling Terminate from an OnRxReport or
            ' OnDataInBuffer handler would wait on its own thread.
            If (Not ReadT Is Nothing) Then
                Me.ReadT.Join()
            End If
            Me.ReadT = Nothing

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' write data to a com port and reports event for tracing tx data
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <remarks></remarks>
    Public Overloads Sub Write(ByVal Buffer() As Byte)
        MyBase.Write(Buffer)
        Dim strTmp As String = ""


        ' An empty array still raises OnTxReport, with an empty trace.
        For lInd As Integer = LBound(Buffer) To UBound(Buffer)

            strTmp += String.Format("{0:X2}", Buffer(lInd)) + " "
        Next
        RaiseEvent OnTxReport(Me, strTmp)
    End Sub
    ''' <summary>
    ''' write data to a com port and reports event for tracing tx data
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <remarks></remarks>
    Public Overloads Sub Write(ByVal Buffer As String)
        MyBase.Write(Buffer)
        Dim strTmp As String = ""

        Dim character As Char
        For Each character In Buffer
            ' "AB" traces as "41 42 ".
            strTmp += String.Format("{0:X2}", Asc(character)) + " "
        Next

        RaiseEvent OnTxReport(Me, strTmp)
    End Sub

End Class
End Namespace

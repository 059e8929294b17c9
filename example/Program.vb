Imports VBLibraries.Communication
Imports VBLibraries.Utils.BaseUtility

''' <summary>
''' Sends a line of hex bytes and its checksum on COMn, and prints what comes back.
''' </summary>
Module Program
    ''' <summary>
    ''' Exit code 2 means wrong arguments and 1 means bad hex or a port that won't open.
    ''' </summary>
    Function Main(ByVal Args() As String) As Integer
        If Args.Length <> 2 Then
            Console.WriteLine("Usage: Example PORT ""HEX BYTES""")
            Return 2
        End If
        ' The test expects blank or empty text to give Nothing, which the next check catches.
        Dim Bytes() As Byte = Convert.StringOfHexSeparatedBySpaceToByteArray(Args(1))
        If Bytes Is Nothing Then
            Console.WriteLine("No hex bytes in """ & Args(1) & """.")
            Return 1
        End If
        ' Summing as Integer avoids Byte overflow; for bytes 01 02 the sum is 3 and the checksum
        ' is FD.
        Dim CheckSum As Byte = Primitive.ComputeCheckSum(Bytes.Sum(Function(B) CInt(B)))
        ' Raising the upper bound to the old length adds one slot at the end for the checksum.
        ReDim Preserve Bytes(Bytes.Length)
        Bytes(Bytes.Length - 1) = CheckSum

        Dim Port As New KernelComPort
        ' Both handlers are attached before the port opens, so the write and any reply are
        ' printed.
        AddHandler Port.OnTxReport, Sub(Sender, Message) Console.WriteLine("Tx: " & Message)
        AddHandler Port.OnRxReport, Sub(Sender, Message) Console.WriteLine("Rx: " & Message)
        If Not Port.Open(CInt(Args(0)), 9600, 8, Rs232.DataParity.None, Rs232.DataStopBit.One, 256) Then
            Console.WriteLine("COM" & Args(0) & " does not open.")
            Return 1
        End If
        Port.Write(Bytes)
        ' The second of waiting gives the reader time to report a reply before Terminate.
        Threading.Thread.Sleep(1000)
        Port.Terminate()
        Return 0
    End Function
End Module

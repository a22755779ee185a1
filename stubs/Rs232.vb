' Stand-in for the Rs232 serial port class that SerialDataCheck uses, with the members it calls.
' Port n is the file COMn in the current folder, a link to the serial device as Wine keeps them
' (a socat pseudo-terminal stands in for a GPS receiver). stty sets the line and the read timeout.
Public Class Rs232
    Public Enum DataParity
        Parity_None
    End Enum

    Public Enum DataStopBit
        StopBit_2 = 2
    End Enum

    Public Port As Integer
    Public BaudRate As Integer
    Public DataBit As Integer
    Public Parity As DataParity
    Public StopBit As DataStopBit
    ''' <summary>How long Read waits for data, in milliseconds (kept to tenths of a second).</summary>
    Public Timeout As Integer
    Private mStream As IO.FileStream
    Private mRead As Byte() = {}

    Public Sub Open()
        Dim device As String = "COM" & Port
        Dim line As String = String.Format("-F {0} {1} cs{2} -parenb {3} raw -echo min 0 time {4}", device, BaudRate, DataBit, If(StopBit = DataStopBit.StopBit_2, "cstopb", "-cstopb"), Math.Max(1, Timeout \ 100))
        Using stty As Process = Process.Start(New ProcessStartInfo("stty", line) With {.UseShellExecute = False})
            stty.WaitForExit()
            If stty.ExitCode <> 0 Then Throw New IO.IOException("Cannot open " & device)
        End Using
        mStream = New IO.FileStream(device, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, 1)
    End Sub

    ''' <summary>Reads what comes, up to bytes; nothing within the timeout throws.</summary>
    Public Function Read(ByVal bytes As Integer) As Integer
        Dim buffer(bytes - 1) As Byte
        Dim count As Integer = mStream.Read(buffer, 0, bytes)
        If count = 0 Then Throw New TimeoutException("No data from COM" & Port & " within " & Timeout & " ms")
        ReDim Preserve buffer(count - 1)
        mRead = buffer
        Return count
    End Function

    ''' <summary>What the last Read got, as text.</summary>
    Public ReadOnly Property InputStreamString As String
        Get
            Return Text.Encoding.ASCII.GetString(mRead)
        End Get
    End Property

    Public Sub Close()
        mStream.Close()
    End Sub
End Class

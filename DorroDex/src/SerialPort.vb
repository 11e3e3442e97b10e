Option Strict On
Imports System.Threading

''' <summary>
''' The serial port a bus master talks through. Parity and stop bits are counted as a Win32 DCB
''' counts them: parity 0 is none, stop bits 0 is one.
''' </summary>
Public Class SerialPort
    ' How long rx waits for the first byte of a reply.
    Private Const RX_WAIT As Integer = 1000

    Private port As System.IO.Ports.SerialPort

    Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As Integer, ByVal dataBits As Integer, ByVal stopBits As Integer)
        Dim stopBitsDCB() As IO.Ports.StopBits = {IO.Ports.StopBits.One, IO.Ports.StopBits.OnePointFive, IO.Ports.StopBits.Two}
        port = New System.IO.Ports.SerialPort(portName, baudRate, CType(parity, IO.Ports.Parity), dataBits, stopBitsDCB(stopBits))
        port.Open()
    End Sub

    Public Sub flushComIn()
        port.DiscardInBuffer()
    End Sub

    Public Sub tx(ByVal whatToSend As String)
        port.Write(whatToSend)
    End Sub

    ' Returns what has arrived, or "" when nothing comes within RX_WAIT.
    Public Function rx() As String
        Dim waited As Integer = 0
        While port.BytesToRead = 0 AndAlso waited < RX_WAIT
            Thread.Sleep(10)
            waited += 10
        End While
        Return port.ReadExisting()
    End Function
End Class

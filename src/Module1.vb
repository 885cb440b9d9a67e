' Holds the state that Form1's UI thread and its serial receive handler share, without any
' locking.
Imports System.IO.Ports
Module Module1

    Public com_port As String
    Public _serialPort As New SerialPort()
    Public _continue As Boolean = False
    Public PH5_connected As Boolean = False
    Public spath As String
    Public myProcess As Process
    Public PH5_DFU As Boolean = False
    Public boh As String

End Module

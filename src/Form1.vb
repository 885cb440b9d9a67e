' Launches DfuSeDemo.exe at startup, shows numbered Italian instructions, and on CONNETTI looks
' for CINQUE among the WMI-listed serial ports. When found, it opens that port, types "set
' upgrade" one character at a time, then polls until the receive handler clears _continue or five
' seconds pass. The handler reads until a read throws, and only an IOException sets PH5_DFU. All
' state lives in Module1, shared by both threads without locking.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Management
Public Class Form1
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' myProcess stays Nothing if the tool failed to start at load; the empty Catch absorbs
            ' that along with any other failure.
            myProcess.CloseMainWindow()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim screenWidth As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim screenHeight As Integer = Screen.PrimaryScreen.Bounds.Height
        PH5_DFU = False
        spath = Directory.GetCurrentDirectory()
        ' Resolved against the current directory, not the executable's folder; without the tool
        ' there, the program says so and goes on.
        Try
            myProcess = Process.Start(spath + "\DfuSeDemo.exe") 'start DFU
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "PH_CINQUE")
        End Try
        With Me
            ' Centres a 1120 by 612 window: on a 1920x1080 screen the corner lands at (400, 234).
            .Location = New Point(CInt(screenWidth / 2 - 560), CInt(screenHeight / 2 - 306))
        End With
        Button1.Text = "CONNETTI" '"Connetti"
        Button2.Text = "ESCI"       '"Esci"
        Label1.Text = vbLf + vbLf + "Premere il tasto CONNETTI e verificare la presenza del dispositivo in 'Available DFU Device'" + vbLf +
                      "Premere il tasto Choose in 'Upgrade or Verify Action' e scegliere il file .dfu" + vbLf +
                      "Premere il tasto Upgrade in 'Upgrade or Verify Action' ed attendere la fine del download" + vbLf +
                      "Premere il tasto Leave DFU Mode in 'Available DFU Device'" + vbLf +
                      "Premere il tasto ESCI"

        ' The line feeds only place the numbers 1 to 5 vertically; nothing ties them to Label1's
        ' lines.
        Label2.Text = vbLf + vbLf + "1." + vbLf + vbLf + vbLf + vbLf + "2." + vbLf + vbLf + vbLf + "3." + vbLf + vbLf + vbLf + vbLf + "4." + vbLf + vbLf + vbLf + "5."
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' premendo connetti ci preoccupiamo di verificare se il PH_5 è connesso via seriale
        Dim logBox As String
        Dim searcher = New ManagementObjectSearcher("SELECT * FROM Win32_SerialPort")
        Dim ports = searcher.Get
        ' Reset on each click; if several ports match, the last one enumerated sets com_port.
        PH5_connected = False
        For Each port As ManagementObject In ports
            logBox = "Unknown"
            If InStr(port.Properties("PNPDeviceID").Value, "VID_0403&PID_7CFF") <> 0 Then logBox = "RC_Touch"
            If InStr(port.Properties("PNPDeviceID").Value, "VID_0483&PID_5740") <> 0 Then
                logBox = "CINQUE"
                com_port = port.Properties("DeviceID").Value
                PH5_connected = True
            End If
            If InStr(port.Properties("PNPDeviceID").Value, "VID_0483&PID_374B") <> 0 Then logBox = "STM32Nucleo"
        Next
        ports.Dispose()
        searcher.Dispose()

        If PH5_connected = False Then
            MsgBox("CINQUE non trovato", vbOKOnly, "PH_CINQUE")
        Else
            Dim command As String
            Try
                ' PortName cannot change while the port is open, so any session left open is
                ' closed before init_open_port reconfigures it.
                If _serialPort.IsOpen Then _serialPort.Close()
                ' init_open_port reports its own errors; if the port did not open, the Write below
                ' throws into the Catch.
                init_open_port(False)
                ' DataReceivedHandler keeps reading only while this is True.
                _continue = True

                command = "set upgrade"

                ' Sends one character every 50 ms, so the 11-character command takes about 550 ms
                ' before the CR LF.
                For i As Integer = 0 To Len(command) - 1
                    _serialPort.Write(command(i))
                    Application.DoEvents()
                    Thread.Sleep(50)
                Next
                _serialPort.Write(vbCrLf)

                ' Exits when DataReceivedHandler clears _continue, or after 5 s (the long read timeout)
                ' if CINQUE sends nothing back; DoEvents keeps the window responsive meanwhile.
                Dim waiting = Stopwatch.StartNew()
                While _continue And waiting.ElapsedMilliseconds < 5000
                    Application.DoEvents()
                    Thread.Sleep(50)
                End While
                _serialPort.Close()
            Catch ex As Exception
                _serialPort.Close()
                MsgBox(ex.Message, vbOKOnly, "PH_CINQUE")
            End Try

        End If

    End Sub
    Private Sub init_open_port(flag_long_to As Boolean)
        Try
            _serialPort.PortName = com_port
            _serialPort.BaudRate = 115200
            _serialPort.Parity = Parity.None
            _serialPort.DataBits = 8
            _serialPort.StopBits = StopBits.One
            _serialPort.DtrEnable = False
            _serialPort.RtsEnable = True
            _serialPort.Handshake = Handshake.None
            _serialPort.NewLine = vbCr
            _serialPort.ReceivedBytesThreshold = 1                 ' set trigger level
            ' Only False is passed in this file, giving 500 ms per read.
            If flag_long_to = False Then
                _serialPort.ReadTimeout = 500
            Else
                _serialPort.ReadTimeout = 5000
            End If
            _serialPort.WriteTimeout = 500

            RemoveHandler _serialPort.DataReceived, AddressOf DataReceivedHandler ' attached once, however many clicks
            AddHandler _serialPort.DataReceived, AddressOf DataReceivedHandler
            _serialPort.Open()
            ' Drops anything buffered before this session, then waits 100 ms before the caller
            ' starts writing.
            _serialPort.DiscardInBuffer()
            _serialPort.DiscardOutBuffer()
            Thread.Sleep(100)
        Catch ex As Exception
            ' Errors are shown here and not passed on, so the caller cannot tell the port failed
            ' to open.
            MsgBox(ex.Message, vbOKOnly, "RC Touch")
            If (_serialPort.IsOpen = True) Then _serialPort.Close()
        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
        Me.Dispose()
    End Sub
    ''' <summary>
    ''' Shared and raised on a separate thread, it loops reading until an exception clears
    ''' _continue, which also ends the wait in Button1_Click.
    ''' </summary>
    Private Shared Sub DataReceivedHandler(sender As Object, e As SerialDataReceivedEventArgs)
        While _continue = True
            Try
                Dim for_asc As String = _serialPort.ReadChar
                If for_asc = "" Then
                    boh = ""
                Else
                    boh = boh + boh
                End If
            Catch ex As IOException
                ' An IOException is the only path that marks PH5_DFU; a read timeout
                ' (TimeoutException) falls to the next Catch and just stops the loop.
                PH5_DFU = True
                _continue = False
            Catch ex As Exception

                _continue = False
            End Try

        End While
    End Sub
End Class

''' <summary>
''' Checks Form1's start, quit and connect behaviour, with a new Form1 and a new random temp tree
''' for each test. The constructor sets the build folder as the current directory before creating
''' the form, and points WMI_ROOT at the tree, where AddUsbPort lays out USB devices for the
''' serial-port query. CaptionsShownBy runs an action while a timer records and closes every other
''' open window, so modal message boxes cannot block the test. Dispose undoes this shared state: it
''' disposes the form, kills myProcess if it still runs, clears WMI_ROOT and deletes the tree.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As Form1
    ''' <summary>
    ''' Only a name at first: nothing creates the folder until AddUsbPort or a test does, so Dispose
    ''' checks that it exists before deleting it.
    ''' </summary>
    Private ReadOnly tree As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' The program starts the DFU tool from the current folder, where the stand-in is built.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        form = New Form1()
        ' The WMI stand-in reads the serial ports from a sysfs tree under WMI_ROOT.
        Environment.SetEnvironmentVariable("WMI_ROOT", tree)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not form.IsDisposed Then form.Dispose()
        ' myProcess is Nothing when a test clears it, as the missing-tool test does.
        If myProcess IsNot Nothing AndAlso Not myProcess.HasExited Then myProcess.Kill()
        Environment.SetEnvironmentVariable("WMI_ROOT", Nothing)
        If Directory.Exists(tree) Then Directory.Delete(tree, True)
    End Sub

    Private Sub AddUsbPort(device As String, vendor As String, product As String, tty As String)
        Dim devices = Path.Combine(tree, "sys", "bus", "usb", "devices")
        ' A ttyACM port goes under the interface's tty folder and a ttyUSB port goes directly in
        ' the interface folder, as the query searches. For example, "1-2" with "ttyACM0" gives
        ' devices/1-2:1.0/tty/ttyACM0.
        Dim ttyFolder = If(tty.StartsWith("ttyACM"), Path.Combine("tty", tty), tty)
        Directory.CreateDirectory(Path.Combine(devices, device & ":1.0", ttyFolder))
        Directory.CreateDirectory(Path.Combine(devices, device))
        File.WriteAllText(Path.Combine(devices, device, "idVendor"), vendor & vbLf)
        File.WriteAllText(Path.Combine(devices, device, "idProduct"), product & vbLf)
        ' The query trims the newlines and builds an ID such as
        ' USB\VID_0483&PID_5740\3671365F3431.
        File.WriteAllText(Path.Combine(devices, device, "serial"), "3671365f3431" & vbLf)
    End Sub

    ' MsgBox is modal: a timer records the captions of the message boxes and closes them.
    Private Function CaptionsShownBy(action As Action) As List(Of String)
        Dim captions As New List(Of String)
        ' This Windows Forms timer ticks on the UI thread while a modal box pumps messages.
        ' Captions are added in the order the boxes appear.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                                        captions.Add(box.Text)
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        action()
        closer.Dispose()
        Return captions
    End Function

    Private Function ClickConnect() As List(Of String)
        form.Show()
        Return CaptionsShownBy(AddressOf form.Button1.PerformClick)
    End Function

    <Fact>
    Public Sub StartShowsTheStepsAndStartsTheDfuTool()
        form.Show()

        Dim bounds = Screen.PrimaryScreen.Bounds
        ' Screen centre minus (560, 306): on a 1920×1080 screen that is (400, 234).
        Assert.Equal(New Point(CInt(bounds.Width / 2 - 560), CInt(bounds.Height / 2 - 306)), form.Location)
        Assert.Equal("CONNETTI", form.Button1.Text)
        Assert.Equal("ESCI", form.Button2.Text)
        Assert.Equal(5, form.Label1.Text.Split(vbLf).Count(Function(line) line.StartsWith("Premere il tasto ")))
        Assert.Equal({"1.", "2.", "3.", "4.", "5."}, form.Label2.Text.Split(vbLf).Where(Function(line) line <> ""))
        Assert.False(myProcess.HasExited)
        Assert.EndsWith("DfuSeDemo.exe", myProcess.StartInfo.FileName)
    End Sub

    <Fact>
    Public Sub QuitClosesTheWindowAndTheDfuTool()
        form.Show()

        form.Button2.PerformClick()

        Assert.True(form.IsDisposed)
        ' The tool must exit within 10 seconds after quitting.
        Assert.True(myProcess.WaitForExit(10000))
    End Sub

    <Fact>
    Public Sub StartWithoutTheDfuToolInTheCurrentFolderSaysSoAndStillQuits()
        myProcess = Nothing
        Directory.CreateDirectory(tree)
        ' The form already exists, so the tool is sought only when the form is shown. It is not in
        ' this empty folder.
        Directory.SetCurrentDirectory(tree)

        Assert.Equal({"PH_CINQUE"}, CaptionsShownBy(AddressOf form.Show))
        Assert.True(form.Visible)
        form.Button2.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ConnectWithoutCinqueSaysNotFound()
        AddUsbPort("1-1", "0403", "7cff", "ttyUSB0") ' RC_Touch

        Assert.Equal({"PH_CINQUE"}, ClickConnect())
        ' The only port is a non-CINQUE device, so no connection is made.
        Assert.False(PH5_connected)
    End Sub

    <Fact>
    Public Sub ConnectFindsCinqueButMonoCannotSetUpItsPort()
        AddUsbPort("1-1", "0403", "7cff", "ttyUSB0") ' RC_Touch
        AddUsbPort("1-2", "0483", "5740", "ttyACM0") ' CINQUE

        ' Mono's SerialPort lacks ReceivedBytesThreshold, so init_open_port fails and the write then too.
        Assert.Equal({"RC Touch", "PH_CINQUE"}, ClickConnect())
        Assert.True(PH5_connected)
        ' The port name is the DeviceID built under WMI_ROOT.
        Assert.Equal(Path.Combine(tree, "dev", "ttyACM0"), com_port)
        Assert.False(_serialPort.IsOpen)
    End Sub
End Class

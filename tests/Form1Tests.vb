Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As Form1

    Public Sub New()
        ' The program starts the DFU tool from the current folder, where the stand-in is built.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        form = New Form1()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not form.IsDisposed Then form.Dispose()
        If myProcess IsNot Nothing AndAlso Not myProcess.HasExited Then myProcess.Kill()
    End Sub

    <Fact>
    Public Sub StartShowsTheStepsAndStartsTheDfuTool()
        form.Show()

        Dim bounds = Screen.PrimaryScreen.Bounds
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
        Assert.True(myProcess.WaitForExit(10000))
    End Sub
End Class

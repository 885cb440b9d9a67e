' Stand-in for DfuSeDemo.exe, the DFU flashing tool, which is not on this machine: it only shows
' one empty window titled after the tool, so that UPG5 can start it and close it.
Module DfuSeDemo
    Sub Main()
        Application.Run(New Form With {.Text = "DfuSeDemo"})
    End Sub
End Module

Module Program
    'Starts the program on its one form
    <STAThread()>
    Sub Main()
        Application.Run(New frmBender())
    End Sub
End Module

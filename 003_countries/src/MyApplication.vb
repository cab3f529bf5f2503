Namespace My
    ''' <summary>
    ''' The start: Window1 is created with its objects and is the main form; the program's data
    ''' paths are relative to the program's folder.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
            Me.MainForm = RunProj.CreateWindow1()
        End Sub
    End Class
End Namespace

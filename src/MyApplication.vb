Namespace My
    ''' <summary>
    ''' Starts the program with SDRPlay2RSS as its main window.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            MainForm = Global.SDRPlayTest.SDRPlay2RSS
        End Sub
    End Class
End Namespace

' Stand-in for the main CodeLib program, which can't be had here: started from the dialog, it
' notes the time of its start in CodeLib.log beside itself and exits.
Module Program
    Sub Main()
        Dim folder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        System.IO.File.AppendAllText(System.IO.Path.Combine(folder, "CodeLib.log"), "Started " & DateTime.Now.ToString("s") & Environment.NewLine)
    End Sub
End Module

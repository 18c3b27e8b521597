' Stand-in for the main program (vProgram in src/frmUpdate.vb) that the updater starts when it closes:
' it only appends a line to started.log in its own folder, so a run can see that it was started.
Module MainProgram
    Sub Main()
        ' the updater starts it as "<folder>\SOLBEFEN.exe": its folder ends at that "\"
        Dim folder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        IO.File.AppendAllText(IO.Path.Combine(folder, "started.log"), "started " & Now.ToString("s") & vbNewLine)
    End Sub
End Module

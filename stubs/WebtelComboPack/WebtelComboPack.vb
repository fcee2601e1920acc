'Stand-in for the product WebtelComboPack.exe: records in WebtelComboPack.log beside it that it was started, and ends.
Module WebtelComboPack
    Sub Main()
        IO.File.AppendAllText(IO.Path.ChangeExtension(Reflection.Assembly.GetEntryAssembly().Location, "log"), Date.Now.ToString() & " : started" & vbCrLf)
    End Sub
End Module

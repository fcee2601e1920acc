'Stand-in for the product WebtelComboPack.exe: records in WebtelComboPack.log beside it that it was started, and ends.
Module WebtelComboPack
    Sub Main()
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebtelComboPack.log"), Date.Now.ToString() & " : started" & vbCrLf)
    End Sub
End Module

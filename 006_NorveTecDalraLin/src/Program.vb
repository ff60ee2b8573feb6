''' <summary>
''' The program's start: Main.vb's start-up sequence. The process then ends at once, as Mono's
''' own shutdown would abort threads still blocked in the engine link and network calls.
''' </summary>
Module Program
    Public Sub Main()
        Global.NorveTec.DalraLin.Main.ch()
        Environment.Exit(0)
    End Sub
End Module

''' <summary>
''' The program's start: Main.vb's start-up sequence.
''' </summary>
Module Program
    Public Sub Main()
        Global.NorveTec.DalraLin.Main.ch()
    End Sub
End Module

' Stand-in for the game: it does the script host's part and no more. It loads the scripts of its
' scripts folder, then reads input lines (see README) and runs ticks and frames on the in-memory
' world of ScriptHost.Engine, printing what the scripts show.
Module Program
    Sub Main()
        Dim engine As New ScriptHost.Engine
        engine.LoadScripts("scripts")
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso engine.Execute(line)
            line = Console.ReadLine()
        End While
    End Sub
End Module

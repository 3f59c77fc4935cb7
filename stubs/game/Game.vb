' Stand-in for the game that system.ini's launch names: it writes a line to game.log beside itself and ends.
Module Game

    Sub Main()
        System.IO.File.AppendAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "game.log"), "game started " & Now & vbLf)
    End Sub

End Module

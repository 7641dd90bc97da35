' The start: does the hook's part for DrinkAnywhere and no more. Each line of standard input is
' one frame; its words are the keys held in it (Keys names such as Home, or numbers for game
' keys). The script is ticked once a frame, and what it asked of the game is printed.
Imports GTA

Module Program
    Sub Main()
        Dim script As New DrinkAnywhere()
        PrintLog()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Game.KeysHeld.Clear()
            Game.GameKeysHeld.Clear()
            For Each word As String In line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim number As Integer
                If Integer.TryParse(word, number) Then
                    Game.GameKeysHeld.Add(CType(number, GameKey))
                Else
                    Game.KeysHeld.Add(CType([Enum].Parse(GetType(Keys), word), Keys))
                End If
            Next
            Console.WriteLine("-- frame: " & line)
            script.RaiseTick()
            PrintLog()
            line = Console.ReadLine()
        End While
    End Sub

    Private Sub PrintLog()
        For Each entry As String In Game.Log
            Console.WriteLine(entry)
        Next
        Game.Log.Clear()
    End Sub
End Module

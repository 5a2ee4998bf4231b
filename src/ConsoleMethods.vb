''' <summary>
''' Wraps the console for the rest of the program. Output goes straight to Console and keys are read
''' without echo. ReadKey(ValidKeys) loops until a listed key arrives, matching it
''' case-insensitively but returning it as written in the list. ReadYesNo builds on that: it keeps
''' waiting through ESCAPE and echoes Y or N.
''' </summary>
Public Module ConsoleMethods

    Public Sub Write(ByVal Text As String)
        Console.Write(Text)
    End Sub

    Public Sub WriteLine()
        Console.WriteLine()
    End Sub

    Public Sub WriteLine(ByVal Text As String)
        Console.WriteLine(Text)
    End Sub

    'one key, not echoed
    Public Function ReadKey() As ConsoleKeyInfo
        Return Console.ReadKey(True)
    End Function

    'waits for one of ValidKeys (either case) and returns it as given there; ESCAPE returns String.Empty
    Public Function ReadKey(ByVal ValidKeys As String) As String
        Do
            Dim k As ConsoleKeyInfo = ReadKey()
            If k.Key = ConsoleKey.Escape Then Return String.Empty
            ' This is an ordinal ignore-case search, so with "YN", pressing "y" finds index 0 and
            ' returns "Y".
            Dim i As Integer = ValidKeys.IndexOf(k.KeyChar.ToString(), StringComparison.OrdinalIgnoreCase)
            If i >= 0 Then Return ValidKeys.Substring(i, 1)
        Loop
    End Function

    Public Function ReadYesNo(ByVal Prompt As String) As Boolean
        Write(Prompt)
        Dim Answer As String
        Do
            Answer = ReadKey("YN")
        Loop While Answer = String.Empty
        WriteLine(Answer)
        Return Answer = "Y"
    End Function

End Module

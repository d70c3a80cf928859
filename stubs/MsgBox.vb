' Stand-in for Visual Basic's MsgBox, which throws PlatformNotSupportedException off Windows.
' Compiled into non-Windows builds only: it writes the prompt to standard error and answers OK.
Module MsgBoxStandIn

    Function MsgBox(Prompt As Object) As MsgBoxResult
        Console.Error.WriteLine(Prompt)
        Return MsgBoxResult.Ok
    End Function

End Module

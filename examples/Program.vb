''' <summary>
''' One short example a part: Examples.exe PART [arguments], PART being 001 to 006.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' Drops the part number so each example sees only its own arguments.
        Dim rest As String() = args.Skip(1).ToArray()
        ' No arguments at all select "", which reaches the usage message with exit code 2, as an
        ' unknown part does.
        Select Case If(args.Length > 0, args(0), "")
            Case "001"
                Return Example001.Run(rest)
            Case "002"
                Return Example002.Run(rest)
            Case "003"
                Return Example003.Run(rest)
            Case "004"
                Return Example004.Run(rest)
            Case "005"
                Return Example005.Run(rest)
            Case "006"
                Return Example006.Run(rest)
            Case Else
                Console.Error.WriteLine("usage: Examples.exe 001|002|003|004|005|006 [arguments] (see README.md)")
                Return 2
        End Select
        Return 0
    End Function
End Module

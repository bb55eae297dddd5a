''' <summary>
''' Console entry point that takes four positional arguments (data path, product list, server,
''' database), prints the usage text and returns 1 when any is missing or empty, and otherwise
''' passes them in order to Services.Compile8x. Any exception is printed in full and its Err.Number
''' becomes the exit code.
''' </summary>
Module Module1

    <STAThread>
    Function Main(ByVal CmdArgs() As String) As Integer
        Dim Services As New Services

        Try
            ' Or (not OrElse) evaluates all four indexes, so fewer than four arguments throws
            ' IndexOutOfRangeException and reaches the Catch below, which prints the same usage.
            If CmdArgs(0).Length = 0 Or CmdArgs(1).Length = 0 Or CmdArgs(2).Length = 0 Or CmdArgs(3).Length = 0 Then
                Console.WriteLine()
                Console.WriteLine("Syntax: Compiler8x ""Path"" ""Products"" ""Server"" ""Database""")
                Console.WriteLine("Example: Compiler8x ""C:\Data Files"" ""'030', '050', '0m0', '0n0', '090', '080', '0a0'"" ""dbserver.example"" ""exammaker""")
                Console.WriteLine()
                ' Showing usage returns 1, so a calling script sees that nothing was compiled.
                Main = 1
                Exit Function
            End If
        Catch ex As Exception
            Console.WriteLine()
            Console.WriteLine("Syntax: Compiler8x ""Path"" ""Products"" ""Server"" ""Database""")
            Console.WriteLine("Example: Compiler8x ""C:\Data Files"" ""'030', '050', '0m0', '0n0', '090', '080', '0a0'"" ""dbserver.example"" ""exammaker""")
            Console.WriteLine()
            Main = 1
            Exit Function
        End Try


        Console.WriteLine()
        Console.WriteLine("Compiling data files...")

        'Check variables.
        Try
            Console.WriteLine("Location: " & CmdArgs(0))
        Catch ex As Exception
            Console.WriteLine()
            Console.WriteLine(ex.ToString)
            Main = Err.Number
            Exit Function
        End Try

        Console.WriteLine()
        Try
            Services.Compile8x(CmdArgs(0), CmdArgs(1), CmdArgs(2), CmdArgs(3))
        Catch ex As Exception
            Console.WriteLine()
            Console.WriteLine(ex.ToString)
            ' Err.Number holds the number VB assigns to the caught exception, becoming the process
            ' exit code.
            Main = Err.Number
            Exit Function
        End Try
        Console.WriteLine()
        ' Main is not assigned on this path, so it returns 0.
        Console.WriteLine("Success!")

    End Function

End Module

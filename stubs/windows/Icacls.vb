' Stand-in for Windows' icacls.exe, put on PATH by the start command and the tests. Mono has no
' Windows ACLs: "icacls <folder> /grant ..." succeeds for a folder that exists and fails for one
' that doesn't, reporting as icacls does.
Imports System.IO

Module Icacls

    Function Main(args As String()) As Integer
        If args.Length > 0 AndAlso Directory.Exists(args(0)) Then
            Console.WriteLine("processed file: " & args(0))
            Console.WriteLine("Successfully processed 1 files; Failed processing 0 files")
            Return 0
        End If
        Console.Error.WriteLine(If(args.Length > 0, args(0), "") & ": The system cannot find the file specified.")
        Console.WriteLine("Successfully processed 0 files; Failed processing 1 files")
        Return 2
    End Function

End Module

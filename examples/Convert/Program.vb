' The host's part: creates the Converter, converts one project file and prints the result.
' Usage: mono Convert.exe <project file> <product code> <version>
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("Usage: Convert.exe <project file> <product code> <version>")
            Return 2
        End If
        Dim oConverter As New pelleno.DraraRel.Converter()
        Dim sOutFile As String = oConverter.ConvertProject(args(0), args(1), args(2))
        If sOutFile = "" Then
            Console.Error.WriteLine(oConverter.ErrorMessage)
            Return 1
        End If
        Console.WriteLine(sOutFile)
        Return 0
    End Function
End Module

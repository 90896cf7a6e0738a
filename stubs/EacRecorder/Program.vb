' Stand-in for the recorder EacRecorder.exe, another program that EacService only launches.
' It records nothing: it appends the arguments it was given to EacRecorder.log in its current
' directory and prints them.
Module Program
    Sub Main(ByVal args As String())
        Dim line As String = String.Join(" ", args)
        System.IO.File.AppendAllText("EacRecorder.log", line & Environment.NewLine)
        Console.WriteLine(line)
    End Sub
End Module

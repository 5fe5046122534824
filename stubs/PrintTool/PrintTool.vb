' Stand-in for the gsbatchprint64/gsbatchprint32 print tool: it prints nothing, it records the job
' in printjobs.log and copies the file into printed/, both beside itself.
Module PrintTool
    Function Main(args As String()) As Integer
        Dim values As New Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 2
            If args(i).StartsWith("-") Then values(args(i)) = args(i + 1)
        Next
        Dim get1 = Function(key As String) If(values.ContainsKey(key), values(key), "")
        Dim file As String = get1("-F")
        If file = "" OrElse Not IO.File.Exists(file) Then
            Console.Error.WriteLine(If(file = "", "gsbatchprint: no file given (-F)", "gsbatchprint: file not found: " & file))
            Return 1
        End If
        ' The program starts it as folder\gsbatchprint64, which Mono hands on with the backslash.
        Dim dir As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        IO.File.AppendAllText(Path.Combine(dir, "printjobs.log"),
            String.Join("|", get1("-P"), get1("-O"), get1("-N"), file, get1("-I")) & Environment.NewLine)
        Directory.CreateDirectory(Path.Combine(dir, "printed"))
        IO.File.Copy(file, Path.Combine(dir, "printed", Path.GetFileName(file)), True)
        Return 0
    End Function
End Module

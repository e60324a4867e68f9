' Stand-in for WMI, which Mono does not have: GetObject("winmgmts:...") returns a service whose
' ExecQuery answers "Select * from Win32_Process where name like '...'" from the processes really
' running here, matched by the name Linux gives them (/proc/PID/comm).
Public Module Wmi
    Public Function GetObject(PathName As String) As Object
        If Not PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then
            Return Interaction.GetObject(PathName)
        End If
        Return New WmiService()
    End Function
End Module

Public Class WmiService
    Public Function ExecQuery(query As String) As Object
        Dim found = Text.RegularExpressions.Regex.Match(query, "^Select \* from Win32_Process where name like '((?:[^'\\]|\\.)*)'$", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not found.Success Then Throw New NotSupportedException("the WMI stand-in answers only process queries: " & query)
        ' The LIKE pattern: % is any run, _ any one character, \ escapes the next one.
        Dim pattern = "^" & Text.RegularExpressions.Regex.Replace(found.Groups(1).Value, "\\(.)|%|_|[^%_\\]+",
            Function(m) If(m.Value = "%", ".*", If(m.Value = "_", ".", Text.RegularExpressions.Regex.Escape(If(m.Groups(1).Success, m.Groups(1).Value, m.Value))))) & "$"
        Dim names As New List(Of String)
        For Each folder In IO.Directory.GetDirectories("/proc")
            Dim comm = IO.Path.Combine(folder, "comm")
            Try
                Dim name = IO.File.ReadAllText(comm).TrimEnd(ControlChars.Lf)
                If Text.RegularExpressions.Regex.IsMatch(name, pattern, Text.RegularExpressions.RegexOptions.IgnoreCase) Then names.Add(name)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' A process that ended meanwhile, or a folder that is not a process.
            End Try
        Next
        Return names
    End Function
End Class

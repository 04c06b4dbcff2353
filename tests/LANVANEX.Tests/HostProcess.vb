Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Runs the host program (ArcMapHost.exe beside the tests, with the parts and ArcHydroTools.xml)
''' in its own process, as a user starts it: options and verb on the command line, in a data
''' folder the test writes; dialogs are closed as they open.
''' </summary>
Friend Module HostProcess

    ''' <summary>A new empty folder for a test's data.</summary>
    Friend Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "vbjobs-" & name & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a text file (folders made as needed); cells of a line are given joined by "|".</summary>
    Friend Sub WriteFile(ByVal folder As String, ByVal relPath As String, ParamArray lines() As String)
        Dim file As String = Path.Combine(folder, relPath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, lines.Select(Function(l) If(l.StartsWith("!") OrElse l.StartsWith("#"), l, l.Replace("|", vbTab))))
    End Sub

    ''' <summary>The data rows of a .tab file, each a map of field name to cell text.</summary>
    Friend Function ReadRows(ByVal file As String) As List(Of Dictionary(Of String, String))
        Dim lines = IO.File.ReadAllLines(file).Where(Function(l) l <> "" AndAlso Not l.StartsWith("!") AndAlso Not l.StartsWith("#")).ToList()
        Dim names = lines(0).Split(CChar(vbTab)).Select(Function(h) h.Split(":"c)(0)).ToArray()
        Dim rows As New List(Of Dictionary(Of String, String))
        For Each line As String In lines.Skip(1)
            Dim cells = line.Split(CChar(vbTab))
            Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To names.Length - 1
                row(names(i)) = If(i < cells.Length, cells(i), "")
            Next
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>Runs the host in the folder with the arguments; returns its exit code and what it
    ''' wrote (standard output, then standard error).</summary>
    Friend Function Run(ByVal folder As String, ParamArray args() As String) As (Code As Integer, Output As String)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcMapHost.exe")
        Dim quoted = args.Select(Function(a) """" & a.Replace("""", "\""") & """")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ --close-dialogs 0 " & String.Join(" ", quoted))
        psi.WorkingDirectory = folder
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            Dim out = p.StandardOutput.ReadToEndAsync()
            Dim err = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(180000) Then
                p.Kill()
                Return (-1, out.Result & err.Result & vbLf & "(host killed after 3 minutes)")
            End If
            Return (p.ExitCode, out.Result & err.Result)
        End Using
    End Function

End Module

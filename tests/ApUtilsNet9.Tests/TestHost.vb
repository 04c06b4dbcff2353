Imports System.IO

' The tests share one host and ApConfig's shared state: they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One host for the whole test run, as the desktop program holds one application and
''' ApConfig keeps its framework manager in shared state. Dialogs are closed as they open, each
''' with the next answer given to <see cref="Run"/>.</summary>
Friend Module TestHost
    Friend ReadOnly Host As ArcMapHost.Host = Start()

    Private Function Start() As ArcMapHost.Host
        ArcMapHost.Dialogs.CloseAfter = 0
        Return New ArcMapHost.Host()
    End Function

    ''' <summary>A new empty folder for a test's data.</summary>
    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Reflection.Assembly.GetExecutingAssembly().GetName().Name, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a text file, one line per argument (cells of a .tab line joined by tabs).</summary>
    Friend Sub WriteFile(ByVal file As String, ParamArray lines As String())
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, String.Join(vbLf, lines) & vbLf)
    End Sub

    ''' <summary>Opens the document as --doc does, with the selections --select makes (layer, where, ...).</summary>
    Friend Sub OpenDocument(ByVal doc As String, ParamArray selections As String())
        Host.OpenDocument(doc)
        For i As Integer = 0 To selections.Length - 2 Step 2
            Host.Select(selections(i), selections(i + 1))
        Next
    End Sub

    ''' <summary>Runs a command as `run` does: the dialogs it opens are answered in order
    ''' (--answer) after the controls named in fills ("control=value", --fill) are filled.
    ''' Returns what the dialogs showed.</summary>
    Friend Function Run(ByVal progId As String, ByVal answers As String(), ParamArray fills As String()) As List(Of String)
        ArcMapHost.Dialogs.Answers.Clear()
        ArcMapHost.Dialogs.Fills.Clear()
        For Each a As String In answers
            ArcMapHost.Dialogs.Answers.Enqueue(a)
        Next
        For Each f As String In fills
            Dim n As Integer = f.IndexOf("="c)
            ArcMapHost.Dialogs.Fills.Add(New KeyValuePair(Of String, String)(f.Substring(0, n), f.Substring(n + 1)))
        Next
        Dim seen As Integer = ArcMapHost.Dialogs.Seen.Count
        Host.Run(progId)
        Return ArcMapHost.Dialogs.Seen.Skip(seen).ToList()
    End Function

    ''' <summary>Runs the host program in its own process, in the folder, as a user starts it
    ''' (dialogs closed as they open); returns what it wrote on its standard output, which
    ''' ends with what the host shows when it ends.</summary>
    Friend Function RunHost(ByVal folder As String, ParamArray args As String()) As String
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcMapHost.exe")
        Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & exe & """ --close-dialogs 0 " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, output)
            Return output
        End Using
    End Function

    ''' <summary>The rows of a .tab file as field name to cell text.</summary>
    Friend Function ReadTable(ByVal file As String) As List(Of Dictionary(Of String, String))
        Dim lines As List(Of String) = IO.File.ReadAllLines(file).Where(Function(l) Not l.StartsWith("!") AndAlso Not l.StartsWith("#") AndAlso l <> "").ToList()
        Dim names As String() = lines(0).Split(ControlChars.Tab).Select(Function(h) h.Split(":"c)(0)).ToArray()
        Return lines.Skip(1).Select(Function(l)
                                        Dim cells As String() = l.Split(ControlChars.Tab)
                                        Return names.Select(Function(n, i) New KeyValuePair(Of String, String)(n, If(i < cells.Length, cells(i), ""))).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
                                    End Function).ToList()
    End Function
End Module

''' <summary>The configuration document of the framework manager that the commands share.</summary>
Friend Module ConfigDocument
    ''' <summary>Puts the shipped ApNConfig.xml back into the manager's document (a command run
    ''' before changes it in memory only).</summary>
    Friend Sub Reload()
        If ApUtilsNet9.ApConfig.apProgMgr IsNot Nothing Then
            ApUtilsNet9.ApConfig.apProgMgr.LoadXml(ApUtilsNet9.ApConfigBasic.getAppPath() & ApUtilsNet9.ApNConfig.XML_CONFIG)
        End If
    End Sub

    ''' <summary>The node at a path of the manager's document, or Nothing.</summary>
    Friend Function Node(ByVal path As String) As MSXML2.IXMLDOMNode
        Return ApUtilsNet9.ApConfig.apProgMgr.pXMLMgr.GetNodeByName(path)
    End Function

    ''' <summary>The text of the node at a path, or Nothing when there is none.</summary>
    Friend Function Text(ByVal path As String) As String
        Dim n As MSXML2.IXMLDOMNode = Node(path)
        Return If(n Is Nothing, Nothing, n.text)
    End Function

    Friend Function Attribute(ByVal path As String, ByVal name As String) As String
        Return ApUtilsNet9.ApConfig.apProgMgr.pXMLMgr.GetAttributeValue(Node(path), name)
    End Function
End Module

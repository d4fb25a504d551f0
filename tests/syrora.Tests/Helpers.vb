''' <summary>
''' Test helpers: temporary folders, the built programs, and running them as their users do
''' (mono, MONO_IOMAP=all).
''' </summary>
Friend Module Helpers

    Friend ReadOnly RepoRoot As String = FindRepoRoot()

    Private Function FindRepoRoot() As String
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(folder.FullName, "syrora.sln"))
            folder = folder.Parent
        End While
        Return folder.FullName
    End Function

    ''' <summary>The output folder of a part, built in the configuration of these tests.</summary>
    Friend Function AppFolder(ByVal part As String) As String
        Dim configuration As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)).Parent.Name
        Return Path.Combine(RepoRoot, part, "src", "bin", configuration, "net48")
    End Function

    ''' <summary>
    ''' All folders of one test run, removed when the run ends. Mono's registry of this process
    ''' (INIRegistry's tests) lies in its folder "registry": the variable is set here, before any
    ''' test starts a program, since a change of the environment while another thread copies it
    ''' for a new process can lose variables such as DISPLAY.
    ''' </summary>
    Private ReadOnly RunFolder As String = StartRunFolder()
    Friend ReadOnly RegistryFolder As String = Path.Combine(RunFolder, "registry")

    Private Function StartRunFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "syrora-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(folder, "registry"))
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Directory.Delete(folder, True)
        Return folder
    End Function

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(RunFolder, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes text lines as the programs' users write their files (CRLF, UTF-8).</summary>
    Friend Function WriteLines(ByVal file As String, ParamArray lines As String()) As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, String.Join(vbCrLf, lines) & vbCrLf)
        Return file
    End Function

    Friend Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)), True)
        Next
    End Sub

    ''' <summary>
    ''' Starts a program under Mono. Without display a message box throws instead of waiting, so
    ''' a run that should show none gets no display.
    ''' </summary>
    Friend Function Start(ByVal exe As String, ByVal arguments As String, ByVal environment As IDictionary(Of String, String), Optional ByVal withDisplay As Boolean = False) As Process
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {.UseShellExecute = False, .WorkingDirectory = RunFolder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If Not withDisplay Then info.EnvironmentVariables.Remove("DISPLAY")
        For Each pair As KeyValuePair(Of String, String) In environment
            info.EnvironmentVariables(pair.Key) = pair.Value
        Next
        Return Process.Start(info)
    End Function

    Friend Sub WaitForEnd(ByVal program As Process)
        If Not program.WaitForExit(60000) Then
            program.Kill()
            Assert.Fail("The program did not end.")
        End If
    End Sub

    Private Function Xdotool(ByVal arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tool As Process = Process.Start(info)
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Waits for the program's message box with that title on the display (xvfb-run), closes it
    ''' as a user would with Enter, and waits for the program to end.
    ''' </summary>
    Friend Sub CloseMessageBox(ByVal program As Process, ByVal title As String)
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "The message box tests need a display: run them under xvfb-run.")
        Dim seen As Boolean = False
        Dim deadline As Date = Now.AddSeconds(60)
        While Not program.WaitForExit(300) AndAlso Now < deadline
            Dim window As String = Xdotool("search --name ""^" & title & "$""").Split(CChar(vbLf))(0)
            If window <> "" Then
                seen = True
                Xdotool("key --window " & window & " Return")
            End If
        End While
        Assert.True(seen, "No message box """ & title & """ appeared; the program ended with " & program.ExitCode & ".")
        WaitForEnd(program)
    End Sub

End Module

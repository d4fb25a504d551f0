''' <summary>
''' The checks that end a program with a message box. They run one after another
''' on the display of xvfb-run, and close each box as a user would.
''' </summary>
Public Class MessageBoxTests

    <Fact>
    Public Sub Starter_WithoutRegistryData_EndsWithMessageBox()
        ' A fresh empty folder serves as the registry, so the starter finds none of its data, must
        ' stop with a box titled "Info", and must leave every type-library key without a default
        ' value.
        Dim registry As String = NewFolder()
        CloseMessageBox(StarterTests.StartStarter(registry), "Info")
        Assert.All(StarterTests.TypeLibKeys, Sub(key) Assert.Null(StarterTests.DefaultValue(registry, key)))
    End Sub

    <Theory, InlineData("cadprogram"), InlineData("NemAll_AllplanComServer10.dll")>
    Public Sub Starter_WithoutInstalledFile_EndsWithMessageBox(ByVal installedFile As String)
        ' Install fills this through its ByRef parameter with the registry folder it created.
        Dim registry As String = Nothing
        Dim target As String = StarterTests.Install(registry)
        ' Each case removes one installed file, either the program or the DLL, which must make the
        ' starter stop before launching anything.
        File.Delete(Path.Combine(target, installedFile))

        CloseMessageBox(StarterTests.StartStarter(registry), "Info")
        ' The pause gives a launched program time to write its log, so the absence check cannot
        ' pass merely because it ran too early.
        Threading.Thread.Sleep(500)
        Assert.False(File.Exists(Path.Combine(target, "started.log")))
        Assert.All(StarterTests.TypeLibKeys, Sub(key) Assert.Null(StarterTests.DefaultValue(registry, key)))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllCom_WithoutPlanverwMdb_EndsWithMessageBox(ByVal program As String)
        Dim setup As New AllComSetup(program)
        File.Delete(Path.Combine(setup.Root, "planverw.mdb"))
        ' The ini asks for the AllplanBereit step while planverw.mdb is missing; the program must
        ' stop with "Hinweis" and leave both result entries reported as "(missing)".
        WriteLines(setup.AllcomIni, "[allcom]", "ToDo=AllplanBereit")

        CloseMessageBox(Start(setup.Program, """" & setup.Temp & """", New Dictionary(Of String, String) From {{"CAD_SESSION", setup.Session}}, True), "Hinweis")
        Assert.Equal("(missing)", setup.Result("allcom", "result"))
        Assert.Equal("(missing)", setup.Result("DEF", "Path"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllCom_WithoutTemporaryFolder_EndsWithMessageBox(ByVal program As String)
        Dim setup As New AllComSetup(program)
        File.Delete(Path.Combine(setup.Bin, program & ".pdb"))

        ' TMPDIR points to a new empty folder and the pdb is gone; after the "Hinweis" box no
        ' allcom.ini may be left in the bin folder.
        CloseMessageBox(Start(setup.Program, "", New Dictionary(Of String, String) From {{"CAD_SESSION", setup.Session}, {"TMPDIR", NewFolder()}}, True), "Hinweis")
        Assert.False(File.Exists(Path.Combine(setup.Bin, "allcom.ini")))
    End Sub

End Class

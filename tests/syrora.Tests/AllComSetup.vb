''' <summary>
''' One user's setup of allCOM2022 or allCOM2017: the plan management folder with planverw.mdb,
''' planverw.ini and the AddOn language file; the program in its bin folder below it; the
''' temporary folder for allcom.ini; a project folder with plan.mdb; and the open CAD session.
''' </summary>
Friend Class AllComSetup

    Public ReadOnly Root As String = NewFolder()
    Public ReadOnly Bin As String = Path.Combine(Root, "bin")
    Public ReadOnly Temp As String = Path.Combine(Root, "tmp")
    Public ReadOnly ProjectFolder As String = Path.Combine(Root, "prj")
    Public ReadOnly Session As String = Path.Combine(Root, "session.ini")
    Public ReadOnly Program As String

    Public Sub New(ByVal programName As String)
        CopyFolder(AppFolder(If(programName = "allCOM2022", "003_syroraallCOM", "004_syroraallCOM")), Bin)
        Program = Path.Combine(Bin, programName & ".exe")
        WriteLines(Path.Combine(Root, "planverw.mdb"), "")
        WriteLines(Path.Combine(Root, "planverw.ini"), "[Allplan]", "Size=5", "[index]", "1=A", "2=B", "[Version]", "PlanArea=true")
        WriteLines(Path.Combine(Root, "AddOn", "deu2022.ini"), "[PlanDisplaymodeRead]", "1=Farbe", "[PlanTypeRead]", "2=Entwurf")
        WriteLines(Path.Combine(ProjectFolder, "plan.mdb"), "")
        WriteLines(Session,
            "[Project]", "Name=Demo House", "Path=C:\Projects\Demo", "Owner=Office", "ActiveLayout=1",
            "AttributeType.507=Plan title", "AttributeType.508=Drawn by", "Attribute.Plan title=Ground floor", "Attribute.Drawn by=AB",
            "[Layout 1]", "Name=Ground floor", "Label=GF-01", "HierarchyCode=A.01", "RevIndex=B", "DisplayMode=1", "Type=2",
            "Originator=AB", "CreationDate=2021-03-07", "CheckedDate=2021-04-01", "CheckedName=CD", "Scales=1:100",
            "PaperWidth=841", "PaperHeight=594", "Item.0=first", "Item.4=A1",
            "Alteration=0|A|First issue|2021-03-10|AB||||||", "Alteration=0|B|Door moved|2021-05-20|CD||||||",
            "[Layout 2]", "Name=O'Neil", "CreationDate=2021-02-01",
            "[Room]", "Name=syrora-pv", "Function=Office", "Attribute.RoomID=R1",
            "[SmartSymbol]", "Name=Window", "Attribute.RoomID=W1")
    End Sub

    Public ReadOnly Property AllcomIni As String
        Get
            Return Path.Combine(Temp, "allcom.ini")
        End Get
    End Property

    Public ReadOnly Property SqlLines As String()
        Get
            Return File.ReadAllLines(Path.Combine(Temp, "allcom.sql"))
        End Get
    End Property

    ''' <summary>Writes allcom.ini ([allcom] first), runs the program on the temporary folder, and waits for its end.</summary>
    Public Sub Run(ParamArray lines As String())
        WriteLines(AllcomIni, {"[allcom]"}.Concat(lines).ToArray())
        WaitForEnd(Start(Program, """" & Temp & """", New Dictionary(Of String, String) From {{"CAD_SESSION", Session}}, True))
    End Sub

    Public Function Result(ByVal section As String, ByVal key As String) As String
        Return New syrora.allSTART.INIansi(AllcomIni).WertLesen(section, key, "(missing)")
    End Function

    Public Function SessionValue(ByVal section As String, ByVal key As String) As String
        Return New syrora.allSTART.INIansi(Session).WertLesen(section, key, "(missing)")
    End Function

End Class

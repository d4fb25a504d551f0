''' <summary>allCOM2022 and allCOM2017 run as processes against a session file.</summary>
Public Class AllComTests

    ''' <summary>
    ''' Sets CAD_SESSION so the program finds the session file, and TMPDIR so that, under Mono,
    ''' Path.GetTempPath inside the started process points at the given folder and not at the shared
    ''' system temp.
    ''' </summary>
    Private Shared Function Env(ByVal setup As AllComSetup, ByVal tempFolder As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"CAD_SESSION", setup.Session}, {"TMPDIR", tempFolder}}
    End Function

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub Folders_FromAllcomDef(ByVal program As String)
        Dim setup As New AllComSetup(program)
        Dim planFolder As String = Path.Combine(setup.Root, "pv")
        Directory.CreateDirectory(planFolder)
        File.Move(Path.Combine(setup.Root, "planverw.mdb"), Path.Combine(planFolder, "planverw.mdb"))
        Dim tempFolder As String = Path.Combine(setup.Root, "work")
        ' With no argument the program must take both folders from allcom.def beside the
        ' executable: the plan management folder is moved to "pv" and the temporary folder to
        ' "work", so a pass shows those two entries were read.
        WriteLines(Path.Combine(setup.Bin, "allcom.def"), "[setting]", "PRGpath=" & planFolder & "\", "TMPpath=" & tempFolder & "\")
        WriteLines(Path.Combine(tempFolder, "allcom.ini"), "[allcom]", "ToDo=AllplanBereit")

        ' An empty argument list and a fresh, empty TMPDIR leave allcom.def as the only source for
        ' the temporary folder.
        WaitForEnd(Start(setup.Program, "", Env(setup, NewFolder()), True))

        Dim ini As New syrora.allSTART.INIansi(Path.Combine(tempFolder, "allcom.ini"))
        Assert.Equal("true", ini.WertLesen("allcom", "result"))
        ' The program records its own executable path under [DEF] Path in the allcom.ini it
        ' answered.
        Assert.Equal(setup.Program, ini.WertLesen("DEF", "Path"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub Folders_FallBackToTempPvThenProgramFolder(ByVal program As String)
        Dim setup As New AllComSetup(program)
        Dim systemTemp As String = NewFolder()
        WriteLines(Path.Combine(systemTemp, "pv", "allcom.ini"), "[allcom]", "ToDo=AllplanBereit")

        ' The argument names a folder that does not exist, so the answer is expected in the "pv"
        ' subfolder of TMPDIR, where the test put allcom.ini.
        WaitForEnd(Start(setup.Program, """" & Path.Combine(setup.Root, "nowhere") & """", Env(setup, systemTemp), True))
        Assert.Equal("true", New syrora.allSTART.INIansi(Path.Combine(systemTemp, "pv", "allcom.ini")).WertLesen("allcom", "result"))

        WaitForEnd(Start(setup.Program, "", Env(setup, NewFolder()), True))
        Assert.Equal("false", New syrora.allSTART.INIansi(Path.Combine(setup.Bin, "allcom.ini")).WertLesen("allcom", "result"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllplanBereit_TrueOnlyWithOpenSession(ByVal program As String)
        Dim setup As New AllComSetup(program)
        setup.Run("ToDo=AllplanBereit")
        Assert.Equal("true", setup.Result("allcom", "result"))

        File.Delete(setup.Session)
        setup.Run("ToDo=allplanbereit")
        Assert.Equal("false", setup.Result("allcom", "result"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllplanSprache_WritesAttributeNamesAndProgress(ByVal program As String)
        Dim setup As New AllComSetup(program)
        setup.Run("ToDo=AllplanSprache")

        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("Plan title", setup.Result("Language", "Project507"))
        Assert.Equal("Drawn by", setup.Result("Language", "Project508"))
        ' The test expects the value 67 under [allcom] Info after this command.
        Assert.Equal("67", setup.Result("allcom", "Info"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllplanPrjAufruf_WritesProject(ByVal program As String)
        Dim setup As New AllComSetup(program)
        setup.Run("ToDo=AllplanPrjAufruf")

        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("Demo House", setup.Result("Projekt", "Name"))
        Assert.Equal("C:\Projects\Demo", setup.Result("Projekt", "Path"))
        Assert.Equal("Office", setup.Result("Projekt", "Owner"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllplanIstPlanAktuell_ComparesNrWithActiveLayout(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' ActiveLayout=1 in the session matches Nr=1; Nr=2 names another layout and the text "one"
        ' is not a number, and both give "false".
        setup.Run("ToDo=AllplanIstPlanAktuell", "Nr=1")
        Assert.Equal("true", setup.Result("allcom", "result"))

        setup.Run("ToDo=AllplanIstPlanAktuell", "Nr=2")
        Assert.Equal("false", setup.Result("allcom", "result"))

        setup.Run("ToDo=AllplanIstPlanAktuell", "Nr=one")
        Assert.Equal("false", setup.Result("allcom", "result"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllplanPlanWechsel_ChangesActiveLayout(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' Switching to layout 2 rewrites ActiveLayout in the session file itself. Nr=9 has no
        ' [Layout 9] section, so the command fails and leaves ActiveLayout at 2.
        setup.Run("ToDo=AllplanPlanWechsel", "Nr=2")
        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("2", setup.SessionValue("Project", "ActiveLayout"))

        setup.Run("ToDo=AllplanPlanWechsel", "Nr=9")
        Assert.Equal("false", setup.Result("allcom", "result"))
        Assert.Equal("2", setup.SessionValue("Project", "ActiveLayout"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub PlanLesenV0_WritesIndexRowsAndPlanUpdate(ByVal program As String)
        Dim setup As New AllComSetup(program)
        setup.Run("ToDo=AllplanPlanLesen", "PRJpfad=" & setup.ProjectFolder, "Language=deu", "Version=2022")

        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("1", setup.Result("ToDo", "PNr"))
        Assert.Equal({
            "DELETE FROM [Index] where [Nr] = 1",
            "INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(1,0,#03-07-2021#,'AB')",
            "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(1,1,'A',#03-10-2021#,'AB','First issue')",
            "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(1,2,'B',#05-20-2021#,'CD','Door moved')",
            "UPDATE [Plan] set [Name]='Ground floor',[Bezeichnung]='GF-01',[Gliederung]='A.01',[Index]='B',[Darstellung]='Farbe',[Typ]='Entwurf'," &
            "[Freigabe_Datum]=#04-01-2021#,[Freigabe_Name]='CD',[Iindex_Nr]=2,[Iindex]='B',[Idatum]=#05-20-2021#,[IBearbeiter]='CD',[IBemerkung]='Door moved'," &
            "[Merkmal03]='0.500' where Nr =1"}, setup.SqlLines)
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub PlanLesenV1_TakesWertSizeAndScaleFromLayoutItems(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' With PRJTyp=1 the Wert and Size columns come from the layout's Item entries. Item.0
        ' ("first") becomes Wert01, and Item.4 ("A1") becomes Size and not Wert05. Items that are
        ' not present give empty strings up to Wert20. Scale is taken from Scales.
        setup.Run("ToDo=AllplanPlanLesen", "PRJTyp=1", "PRJpfad=" & setup.ProjectFolder)

        Assert.Equal("true", setup.Result("allcom", "result"))
        Dim update As String = setup.SqlLines.Last()
        Assert.StartsWith("UPDATE [Plan] set [Name]='Ground floor',", update)
        Assert.Contains(",[Wert01]='first',[Wert02]='',[Wert03]='',[Wert04]='',[Wert06]='',", update)
        Assert.Contains(",[Wert20]='',[Scale]='1:100',[Size]='A1',[Freigabe_Datum]=#04-01-2021#,", update)
        Assert.DoesNotContain("[Wert05]", update)
        Assert.EndsWith(",[Merkmal03]='0.500' where Nr =1", update)
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub PlanLesen_IndexZeichenTrimsRemarksAndBegrenzungWritesOneLine(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' IndexZeichen=3 cuts each remark to three characters, e.g. "First issue" becomes "Fir".
        ' Index 2 is the first alteration row, after DELETE and row 0.
        setup.Run("ToDo=AllplanPlanLesen", "PRJpfad=" & setup.ProjectFolder, "IndexZeichen=3")
        Assert.Contains("VALUES(1,1,'A',#03-10-2021#,'AB','Fir')", setup.SqlLines(2))

        ' The old SQL file is removed so that the line count checked below covers only the next
        ' run.
        File.Delete(Path.Combine(setup.Temp, "allcom.sql"))
        ' Begrenzung=5 in the project's PlanVerw.ini makes the program join its statements into
        ' one '|'-separated line that starts with the plan number. In this run only row 0 appears,
        ' and it is written with plain Index instead of [Index], together with an extra Update of
        ' row 0.
        WriteLines(Path.Combine(setup.ProjectFolder, "PlanVerw.ini"), "[Index]", "Begrenzung=5")
        setup.Run("ToDo=AllplanPlanLesen", "PRJpfad=" & setup.ProjectFolder, "IndexZeichen=0")
        Assert.Equal("|1|INSERT INTO Index ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(1,0,#03-07-2021#,'AB')" &
                     "|UPDATE [Plan] set [Iindex_Nr]=0,[Iindex]='',[Idatum]=#03-07-2021#,[IBearbeiter]='AB',[IBemerkung]='' where Nr =1" &
                     "|Update Index set Datum=#03-07-2021#,Bearbeiter='AB' where Nr = 1 and Index_Nr=0", setup.SqlLines(0))
        ' After the delete, the file holds exactly two lines.
        Assert.Equal(2, setup.SqlLines.Length)
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub PlanLesen_NullDateEmptyAlterationsAndQuotes(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' Switching first makes PlanLesen read Layout 2. That layout has only a name and a
        ' creation date, so it tests the fallbacks.
        setup.Run("ToDo=AllplanPlanWechsel", "Nr=2")
        setup.Run("ToDo=AllplanPlanLesen", "PRJpfad=" & setup.ProjectFolder)

        ' A missing Originator is written as ' ?'.
        Assert.Equal("INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(2,0,#02-01-2021#,' ?')", setup.SqlLines(1))
        ' The apostrophe in O'Neil is doubled for SQL. A missing CheckedDate gives Null instead of
        ' a date literal. A missing display mode, type or checked name gives ' '. With no
        ' alterations, Iindex_Nr is 0 and the dates fall back to the creation date.
        Assert.Equal("UPDATE [Plan] set [Name]='O''Neil',[Bezeichnung]='',[Gliederung]='',[Index]='',[Darstellung]=' ',[Typ]=' '," &
                     "[Freigabe_Datum]=Null,[Freigabe_Name]=' ',[Iindex_Nr]=0,[Iindex]='',[Idatum]=#02-01-2021#,[IBearbeiter]=' ?',[IBemerkung]=''," &
                     "[Merkmal03]='0.000' where Nr =2", setup.SqlLines(2))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub PlanSpeichernV0_WritesSectionsBackIntoSession(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' Each value in a Save section carries a leading "x" that is dropped before writing, so
        ' "Label=x" stores an empty label. AllplanWert and AllplanMerkmal turn Wert01 into the
        ' room attribute "Wert 01", Size into "Merkmal 01" and Merkmal06 into "Merkmal 06".
        setup.Run("ToDo=AllplanPlanSpeichern", "AllplanWert=Wert", "AllplanMerkmal=Merkmal", "AllplanRoomID=RoomID", "PlanRefresh=true",
                  "[SavePrj]", "SavePrj=true", "Plan title=xNew title",
                  "[SavePlan]", "SavePlan=true", "Name=xFirst floor", "Label=x", "SetChecked_Name=xEF", "SetChecked_Date=x2022-01-02",
                  "[SaveIndex]", "SaveIndex=true", "Anzahl=1", "1.Index=xC", "1.Name=xEF", "1.Datum=x2022-01-05", "1.Memo=xRoof", "Originator=xGH",
                  "[SaveEigen]", "SaveEigen=true", "Wert01=xBlue", "Size=xA3",
                  "[SaveDok]", "SaveDok=true", "Merkmal06=xDoc")

        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("New title", setup.SessionValue("Project", "Attribute.Plan title"))
        ' "Drawn by" is not in [SavePrj], so it keeps its old value.
        Assert.Equal("AB", setup.SessionValue("Project", "Attribute.Drawn by"))
        Assert.Equal("First floor", setup.SessionValue("Layout 1", "Name"))
        ' WertLesen returns its default for an empty value, so the empty label is checked on the
        ' raw line.
        Assert.Contains("Label=", File.ReadAllLines(setup.Session))
        Assert.Equal("A.01", setup.SessionValue("Layout 1", "HierarchyCode"))
        ' The saved checked date gets a time of 00:00:00, while the alteration date below gets
        ' 18:00:00. Unused date fields are filled with 0001-01-01.
        Assert.Equal("2022-01-02 00:00:00", setup.SessionValue("Layout 1", "CheckedDate"))
        Assert.Equal("EF", setup.SessionValue("Layout 1", "CheckedName"))
        ' Anzahl=1 replaces both earlier Alteration lines with the single new one.
        Assert.Equal("0|C|Roof|2022-01-05 18:00:00|EF||0001-01-01 00:00:00|||0001-01-01 00:00:00|", setup.SessionValue("Layout 1", "Alteration"))
        Assert.Equal("GH", setup.SessionValue("Layout 1", "Originator"))
        ' allcom.xac is tab-separated: a header row with the RoomID key and the attribute names,
        ' then one row per room with its RoomID value R1. Each cell ends with a tab.
        Assert.Equal({"RoomID" & vbTab & "Wert 01" & vbTab & "Merkmal 01" & vbTab & "Merkmal 06" & vbTab, "R1" & vbTab & "Blue" & vbTab & "A3" & vbTab & "Doc" & vbTab},
                     File.ReadAllLines(Path.Combine(setup.Temp, "allcom.xac")))
        Assert.Equal("Blue", setup.SessionValue("Room", "Attribute.Wert 01"))
        Assert.Equal("A3", setup.SessionValue("Room", "Attribute.Merkmal 01"))
        Assert.Equal("Doc", setup.SessionValue("Room", "Attribute.Merkmal 06"))
        ' PlanRefresh=true leaves Update_Label under [Services] Executed.
        Assert.Equal("Update_Label", setup.SessionValue("Services", "Executed"))

        ' A second save rewrites allcom.xac with only its own column. It adds Wert 02 to the room
        ' and keeps the attributes written before.
        setup.Run("ToDo=AllplanPlanSpeichern", "AllplanWert=Wert", "AllplanRoomID=RoomID", "[SaveEigen]", "SaveEigen=true", "Wert02=xRed")
        Assert.Equal({"RoomID" & vbTab & "Wert 02" & vbTab, "R1" & vbTab & "Red" & vbTab}, File.ReadAllLines(Path.Combine(setup.Temp, "allcom.xac")))
        Assert.Equal("Red", setup.SessionValue("Room", "Attribute.Wert 02"))

        ' AllplanExtend=true makes PlanLesen append the room attributes to the UPDATE. "Merkmal
        ' 01" comes back as Size.
        setup.Run("ToDo=AllplanPlanLesen", "PRJpfad=" & setup.ProjectFolder, "AllplanExtend=true", "AllplanWert=Wert", "AllplanMerkmal=Merkmal")
        Assert.EndsWith(",[Wert01]='Blue',[Size]='A3',[Wert02]='Red' where Nr =1", setup.SqlLines.Last())
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub PlanSpeichern_EmptyAlterationListAndNoRefreshWithoutFlag(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' Anzahl=0 removes every Alteration line, and the run still counts as saved and refreshed.
        setup.Run("ToDo=AllplanPlanSpeichern", "PlanRefresh=true", "[SaveIndex]", "SaveIndex=true", "Anzahl=0")

        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("(missing)", setup.SessionValue("Layout 1", "Alteration"))
        Assert.Equal("Update_Label", setup.SessionValue("Services", "Executed"))

        setup.Run("ToDo=AllplanPlanSpeichern", "PlanRefresh=true", "[SaveIndex]", "SaveIndex=false", "Anzahl=0")
        ' After a second save with SaveIndex=false, the session holds exactly one
        ' Executed=Update_Label line.
        Assert.Equal(1, File.ReadAllLines(setup.Session).Count(Function(l) l = "Executed=Update_Label"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub PlanSpeichernV1_WritesWertAndSizeOntoLayoutItems(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' With PRJTyp=1, Wert01 goes to Item.0, Size goes to Item.4 and Wert20 goes to Item.19
        ' (empty after the "x" is dropped). The test expects Wert05 not to land on Item.4, Item.1
        ' to stay absent, and Scales to stay unchanged.
        setup.Run("ToDo=AllplanPlanSpeichern", "PRJTyp=1", "[SaveEigen]", "SaveEigen=true", "Wert01=xOne", "Wert05=xNot this", "Wert20=x", "Size=xA0", "Scale=x1:50")

        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("One", setup.SessionValue("Layout 1", "Item.0"))
        Assert.Equal("A0", setup.SessionValue("Layout 1", "Item.4"))
        ' The empty Item.19 would read as "(missing)" through WertLesen, so the raw line is
        ' checked.
        Assert.Contains("Item.19=", File.ReadAllLines(setup.Session))
        Assert.Equal("(missing)", setup.SessionValue("Layout 1", "Item.1"))
        Assert.Equal("1:100", setup.SessionValue("Layout 1", "Scales"))

        setup.Run("ToDo=AllplanPlanLesen", "PRJTyp=1", "PRJpfad=" & setup.ProjectFolder)
        Assert.Contains(",[Wert01]='One',", setup.SqlLines.Last())
        Assert.Contains(",[Size]='A0',", setup.SqlLines.Last())
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub AllplanMakroSpeichern_ImportsEachDefinitionThatFoundSymbols(ByVal program As String)
        Dim setup As New AllComSetup(program)
        ' "window " with a trailing space and in lower case matches the SmartSymbol named Window.
        ' Its attribute is set and written to allcom.xac under the symbol's RoomID W1. No object
        ' named Door exists, so definition 2 adds nothing, and the room is untouched.
        setup.Run("ToDo=AllplanMakroSpeichern", "AllplanRoomID=RoomID", "Max=2",
                  "1.MakroName=window ", "1.AttributeMakro=Room number", "1.AttributePV=101",
                  "2.MakroName=Door", "2.AttributeMakro=Room number", "2.AttributePV=102")

        Assert.Equal("true", setup.Result("allcom", "result"))
        Assert.Equal("101", setup.SessionValue("SmartSymbol", "Attribute.Room number"))
        Assert.Equal("(missing)", setup.SessionValue("Room", "Attribute.Room number"))
        Assert.Equal({"RoomID" & vbTab & "Room number" & vbTab, "W1" & vbTab & "101" & vbTab}, File.ReadAllLines(Path.Combine(setup.Temp, "allcom.xac")))

        ' A Max that is not a number makes the command fail.
        setup.Run("ToDo=AllplanMakroSpeichern", "AllplanRoomID=RoomID", "Max=two", "1.MakroName=Window")
        Assert.Equal("false", setup.Result("allcom", "result"))
    End Sub

    <Theory, InlineData("allCOM2022"), InlineData("allCOM2017")>
    Public Sub UnknownToDo_GivesFalse(ByVal program As String)
        Dim setup As New AllComSetup(program)
        setup.Run("ToDo=Something")
        Assert.Equal("false", setup.Result("allcom", "result"))
    End Sub

End Class

Imports System.IO
Imports System.Text

Partial Module Allgemein

    ''' <summary>
    ''' Starts without a path. Main points it at planverw.ini in the program folder. The workers use
    ''' it as the fallback source for index limits and index descriptions, and as the only source
    ''' for the area settings.
    ''' </summary>
    Dim iniPRG As New INIansi("") ' Allgemeine ini-Klasse mit INI-Pfad aus PlanVerw 
    ''' <summary>
    ''' The exchange file shared with the caller, pointed by Main at allcom.ini in the temporary
    ''' folder. It carries the command and its parameters in, and progress text ("Info"), the plan
    ''' number and the result out.
    ''' </summary>
    Dim iniTMP As New INIansi("") ' Allgemeine ini-Klasse mit INI-Pfad aus Argument
    ''' <summary>
    ''' The program folder that contains planverw.mdb, kept without a trailing backslash. Language
    ''' files are looked up in its AddOn subfolder.
    ''' </summary>
    Dim PVpfad As String = ""
    ''' <summary>
    ''' Set by Main to allcom.sql in the temporary folder. SQLWrite only appends to it, so
    ''' statements from this run are added after any lines already in the file.
    ''' </summary>
    Dim sqlDat As String = ""
    ''' <summary>
    ''' Set by Main to allcom.xac in the temporary folder. Each import deletes the file and rebuilds
    ''' it before handing it to Allplan.
    ''' </summary>
    Dim avaDat As String = ""
    ''' <summary>
    ''' The folder of the running program, without a trailing separator, so that it can be joined
    ''' with "\name" parts.
    ''' </summary>
    Dim BasePfad As String = ""
    ''' <summary>
    ''' Stays empty until a candidate folder passes its checks. Each later fallback in Main runs
    ''' only while this is still empty.
    ''' </summary>
    Dim TMPpfad As String = ""
    ''' <summary>
    ''' Scratch value that holds the candidate folder currently being tested before it is accepted
    ''' into PVpfad or TMPpfad.
    ''' </summary>
    Dim nTMPpfad As String = ""
    Dim iniDATEI As New INIansi("")


    ' Muss global verfügbar sein
    Dim Wartezeit As Integer = 199




    ''' <summary>
    ''' Entry point. Resolves both folders, stops with a message box if either cannot be found, and
    ''' otherwise runs exactly one command before ending the process.
    ''' </summary>
    Sub Main()
        ' Any runtime error in Main's own statements is skipped and execution continues with the
        ' next statement, so a failed step leaves its target value unchanged.
        On Error Resume Next


        ' ermittel Pfad
        BasePfad = AppDomain.CurrentDomain.BaseDirectory
        ' Drops a trailing separator so that later joins do not double it. For example,
        ' "C:\PV\bin\" becomes "C:\PV\bin".
        If Right(BasePfad, 1) = Path.DirectorySeparatorChar Then
            BasePfad = Left(BasePfad, BasePfad.Length - 1)
        End If
        ' ermittel Pfad aus allcom.def
        nTMPpfad = INIansiDirect.DirectRead(BasePfad & "\allcom.def", "setting", "PRGpath", "", 1024)
        ' DirectRead returns "" when allcom.def or the key is missing. In that case the existence
        ' check below fails and the parent-folder fallback is tried.
        If Right(nTMPpfad, 1) = "\" Then
            nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
        End If
        ' When the configured folder holds no planverw.mdb, the parent of the program folder is
        ' tried instead. For example, BasePfad "C:\PV\bin" gives "C:\PV".
        If Not File.Exists(nTMPpfad & "\planverw.mdb") Then
            nTMPpfad = Directory.GetParent(BasePfad).FullName
            If Right(nTMPpfad, 1) = "\" Then
                nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
            End If
        End If
        ' Second check after the fallback. End terminates the process here without writing any
        ' result key to allcom.ini.
        If Not File.Exists(nTMPpfad & "\planverw.mdb") Then
            ' info ausgabe - PlanVerwaltungs Pfad ist nicht definiert --> schnittstelle wird beendet
            MsgBox("PlanVerwaltungs Pfad ist nicht definiert!" & vbNewLine _
                & vbNewLine & "ALLcom-Schnittstelle wird beendet!", vbInformation + vbMsgBoxSetForeground, "Hinweis")
            End
        Else
            ' From here on, PVpfad is known to contain planverw.mdb.
            PVpfad = nTMPpfad
        End If
        ' setzte ini pfad um werte aus prg ini zu laden
        iniPRG.Pfad = PVpfad & "\planverw.ini"


        ' ermittel Pfad aus allcom.def
        nTMPpfad = INIansiDirect.DirectRead(BasePfad & "\allcom.def", "setting", "TMPpath", "", 1024)
        ' Same trimming as for PRGpath. An empty value stays empty and fails the directory check
        ' below.
        If Right(nTMPpfad, 1) = "\" Then
            nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
        End If
        ' The configured temporary folder only has to exist. Unlike the fallbacks below, it is not
        ' required to contain allcom.ini.
        If System.IO.Directory.Exists(nTMPpfad) Then
            TMPpfad = nTMPpfad
        End If

        ' wenn normaler Pfad nicht vorhanden
        If TMPpfad = "" Then
            ' ermittle argument
            Dim args() As String = Environment.GetCommandLineArgs
            ' Element 0 of GetCommandLineArgs is the program itself, so an upper bound above 0
            ' means at least one real argument was passed.
            If UBound(args) > 0 Then
                ' The first argument is taken as a folder, with all double quotes removed and the
                ' result trimmed. For example, "\"C:\tmp\x\"" becomes C:\tmp\x.
                nTMPpfad = Trim(Replace(args(1), """", "", 1, -1, CompareMethod.Text))
                If Right(TMPpfad, 1) = "\" Then
                    TMPpfad = Right(TMPpfad, TMPpfad.Length - 1)
                End If
                ' The argument is accepted only when the folder exists and already holds
                ' allcom.ini, because the command is read from that file.
                If System.IO.Directory.Exists(nTMPpfad) AndAlso System.IO.File.Exists(nTMPpfad & "\allcom.ini") Then
                    TMPpfad = nTMPpfad
                End If
            End If
        End If
        ' wenn normaler Pfad nicht vorhanden (und argument)
        If TMPpfad = "" Then
            ' ermittel TMP Pfad
            nTMPpfad = System.IO.Path.GetTempPath()
            If Right(TMPpfad, 1) = "\" Then
                TMPpfad = Right(TMPpfad, TMPpfad.Length - 1)
            End If
            ' The candidate is the pv subfolder of the user temp folder. Like the argument, it is
            ' accepted only when allcom.ini is inside it.
            nTMPpfad &= "\pv"
            If System.IO.Directory.Exists(nTMPpfad) AndAlso System.IO.File.Exists(nTMPpfad & "\allcom.ini") Then
                TMPpfad = nTMPpfad
            End If
        End If
        ' wenn Pfade oben nicht laufen und allcom im bin
        If TMPpfad = "" AndAlso System.IO.File.Exists(BasePfad & "\allCOM2017.pdb") Then
            TMPpfad = BasePfad
        End If
        ' info ausgabe wenn kein tmppfad vorhanden ist und allcom nicht im bin
        If TMPpfad = "" Then
            ' The process stops here, so no allcom.ini is opened and no result is written.
            MsgBox("Temporärer Pfad ist nicht definiert!" & vbNewLine _
                & vbNewLine & "ALLcom-Schnittstelle wird beendet!", vbInformation + vbMsgBoxSetForeground, "Hinweis")
            End
        End If
        ' All three exchange files use fixed names inside the resolved temporary folder.
        sqlDat = TMPpfad & "\allcom.sql"
        avaDat = TMPpfad & "\allcom.xac"
        iniTMP.Pfad = TMPpfad & "\allcom.ini"
        ' The program's own location is recorded under DEF/Path on every run, before the command
        ' is read.
        iniTMP.WertSchreiben("DEF", "Path", System.Reflection.Assembly.GetExecutingAssembly.Location)


        ' setzte todo on global infos from arg = INIpfad
        Dim nToDo As String = LCase(iniTMP.WertLesen("allcom", "ToDo", "", 1024))



        ' check if allplan is ready
        If nToDo = LCase("AllplanBereit") Then
            ' Each branch follows the same pattern: the worker's Boolean is mapped to the string
            ' "true" or "false" in allcom/result.
            If allplanBereit() = True Then
                iniTMP.WertSchreiben("allcom", "result", "true")
            Else
                iniTMP.WertSchreiben("allcom", "result", "false")
            End If

        ElseIf nToDo = LCase("AllplanSprache") Then
            If AllplanSprache() = True Then
                iniTMP.WertSchreiben("allcom", "result", "true")
            Else
                iniTMP.WertSchreiben("allcom", "result", "false")
            End If

            ' read one Plan from Allplan
        ElseIf nToDo = LCase("AllplanPlanLesen") Then
            ' A PRJTyp of exactly "1" selects the V1 reader. Any other value, including a missing
            ' key, selects AllplanPlanLesenV0.
            If iniTMP.WertLesen("allcom", "PRJTyp", "", 1024) = "1" Then
                If AllplanPlanLesenV1() = True Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If
            Else
                If AllplanPlanLesenV0() = True Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If
            End If
            ' save one plan to Allplan
        ElseIf nToDo = LCase("AllplanPlanSpeichern") Then
            ' Same PRJTyp selection as for reading: "1" chooses V1, and anything else chooses
            ' AllplanPlanSpeichernV0.
            If iniTMP.WertLesen("allcom", "PRJTyp", "", 1024) = "1" Then
                If AllplanPlanSpeichernV1() = True Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If
            Else
                If AllplanPlanSpeichernV0() = True Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If
            End If

            ' check if plan ist active in Allplan
        ElseIf nToDo = LCase("AllplanIstPlanAktuell") Then
            ' The plan number to check comes from allcom/Nr, which the worker reads itself.
            If AllplanIstPlanAktuell() = True Then
                iniTMP.WertSchreiben("allcom", "result", "true")
            Else
                iniTMP.WertSchreiben("allcom", "result", "false")
            End If


            ' change plan if this ist not the active plan in Allplan
        ElseIf nToDo = LCase("AllplanPlanWechsel") Then
            ' A "true" result also covers the case where the requested plan was already active and
            ' nothing was switched.
            If AllplanPlanWechsel() = True Then
                iniTMP.WertSchreiben("allcom", "result", "true")
            Else
                iniTMP.WertSchreiben("allcom", "result", "false")
            End If

            ' read infos of active project in Allplan
        ElseIf nToDo = LCase("AllplanPrjAufruf") Then
            ' The project data is written to the [Projekt] section, which the caller reads after
            ' this run.
            If AllplanPrjAufruf() = True Then
                iniTMP.WertSchreiben("allcom", "result", "true")
            Else
                iniTMP.WertSchreiben("allcom", "result", "false")
            End If

        ElseIf nToDo = LCase("AllplanMakroSpeichern") Then
            ' "false" is written here both for a missing or non-numeric Max value and for any
            ' Allplan failure inside the worker.
            If AllplanMakroSpeichern() = True Then
                iniTMP.WertSchreiben("allcom", "result", "true")
            Else
                iniTMP.WertSchreiben("allcom", "result", "false")
            End If

        Else
            ' An unknown or empty command still produces a definite "false", so the caller is
            ' never left without a result.
            iniTMP.WertSchreiben("allcom", "result", "false")
        End If

        ' shut down allplan com
        End
    End Sub


    ''' <summary>
    ''' Has two exclusive modes. The default mode doubles apostrophes so the value can sit inside a
    ''' single-quoted SQL literal, e.g. O'Hara becomes O''Hara. The extended mode instead rewrites
    ''' characters that are not allowed in file names and leaves apostrophes untouched.
    ''' </summary>
    Function SonderZeichenErsetzen(ByVal nString As String, Optional ByVal Erweitert As Boolean = False) As String
        ' The function name doubles as the working value, so a failing step returns whatever the
        ' previous steps had produced.
        On Error Resume Next
        SonderZeichenErsetzen = nString
        ' Extended mode maps a double quote to an apostrophe, brackets to parentheses and * to x,
        ' and removes : ? \ / | < >. For example, A:B*C? becomes ABxC.
        If Erweitert = True Then
            ' Each Replace runs only when InStr finds the character. Since these are punctuation
            ' characters, the text comparison mode does not change the result.
            If InStr(SonderZeichenErsetzen, """", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, """", "'", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "[", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "[", "(", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "]", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "]", ")", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, ":", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, ":", "", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "*", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "*", "x", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "?", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "?", "", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "\", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "\", "", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "/", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "/", "", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "|", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "|", "", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, "<", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "<", "", 1, -1, CompareMethod.Text)
            End If
            If InStr(SonderZeichenErsetzen, ">", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, ">", "", 1, -1, CompareMethod.Text)
            End If
        Else
            ' Default mode touches only apostrophes, so brackets and other characters pass through
            ' into the SQL text unchanged.
            If InStr(SonderZeichenErsetzen, "'", CompareMethod.Text) > 0 Then
                SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "'", "''", 1, -1, CompareMethod.Text)
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends one line to the given file and creates the file if it is missing, using the system's
    ''' default ANSI encoding. It has no error handling, so an open failure propagates into the
    ''' caller's Try block. It is used for both the SQL file and the AVA import file.
    ''' </summary>
    Public Sub SQLWrite(ByVal nPfad As String, ByVal nWert As String)
        Dim Writer As New System.IO.StreamWriter(nPfad, True, Encoding.Default)
        Writer.WriteLine(nWert)
        ' Closing after every line flushes the text and releases the file, so the next append or
        ' an AVA import can open it.
        Writer.Close()
    End Sub

    ''' <summary>
    ''' Reports whether an Allplan application object can be created through COM. Any exception on
    ''' creation gives False.
    ''' </summary>
    Public Function allplanBereit() As Boolean
        Dim aBereit As Boolean = True
        Try
            ' The Err object is cleared before creation so that the check below can only see an
            ' error raised by this creation.
            Err.Number = 0
            Dim Allpl = New NALLCOMSERVERLib.AllplApplication
            If Err.Number <> 0 Then aBereit = False
            ' The reference is dropped right away; only the success of the creation matters here.
            Allpl = Nothing
        Catch ex As Exception
            aBereit = False
        End Try
        Return aBereit
    End Function

    ''' <summary>
    ''' Lists the active project's attribute types into the [Language] section, one key per type,
    ''' and reports progress in allcom/Info. Any COM failure returns False, and entries already
    ''' written stay in the file.
    ''' </summary>
    Public Function AllplanSprache() As Boolean
        Try
            ' Always False in this code, so the progress branch below is the one that runs.
            Dim debugMode As Boolean = False

            Dim Allpl = New NALLCOMSERVERLib.AllplApplication
            Dim Prj = Allpl.ActiveProject
            Dim AnzahlTypen As Integer = Prj.AttributeTypes.Count

            ' Für alle Indextypen durchlaufen
            For Ix As Integer = 1 To AnzahlTypen
                If debugMode = True Then
                    Debug.Print(Ix & "/" & AnzahlTypen)
                Else
                    ' Dividing by count + 1 keeps the progress below 100 until the loop finishes.
                    ' For example, with 4 types the values are 20, 40, 60 and 80.
                    iniTMP.WertSchreiben("allcom", "Info", CLng((Ix * 100) / (AnzahlTypen + 1)))
                End If
                ' Wert schreiben
                iniTMP.WertSchreiben("Language", "Project" & Prj.AttributeTypes.Item(Ix).ID, Prj.AttributeTypes.Item(Ix).Name)    ' als Type
            Next
            Prj = Nothing
            Allpl = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the active project's name, path and owner, each trimmed, into the [Projekt] section.
    ''' Any failure returns False after writing whatever succeeded before it.
    ''' </summary>
    Public Function AllplanPrjAufruf() As Boolean
        Try
            Dim Allpl = New NALLCOMSERVERLib.AllplApplication
            Dim Prj = Allpl.ActiveProject

            iniTMP.WertSchreiben("Projekt", "Name", Trim(Prj.Name))
            iniTMP.WertSchreiben("Projekt", "Path", Trim(Prj.Path))
            iniTMP.WertSchreiben("Projekt", "Owner", Trim(Prj.Owner))
            Prj = Nothing
            Allpl = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares the active layout number with allcom/Nr. A non-numeric or missing Nr returns False
    ''' without contacting Allplan, and so does any COM error.
    ''' </summary>
    Public Function AllplanIstPlanAktuell() As Boolean
        Try
            Dim nPid As String = iniTMP.WertLesen("allcom", "Nr", "", 1024)
            If IsNumeric(nPid) = True Then
                Dim Allpl = New NALLCOMSERVERLib.AllplApplication
                Dim Prj = Allpl.ActiveProject
                ' CLng converts the ini text. For example, Nr "0012" matches layout number 12.
                If Prj.ActiveLayout.Number = CLng(nPid) Then
                    Return True
                End If
                Prj = Nothing
                Allpl = Nothing
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Makes the plan given in allcom/Nr the active layout. It switches only when a different plan
    ''' is active, then applies the project and shows everything in the active document.
    ''' </summary>
    Public Function AllplanPlanWechsel() As Boolean
        Try
            Dim nPid As String = iniTMP.WertLesen("allcom", "Nr", "", 1024)
            If IsNumeric(nPid) = True Then
                Dim Allpl = New NALLCOMSERVERLib.AllplApplication
                Dim Prj = Allpl.ActiveProject
                ' Skipping the switch when the plan is already active avoids reloading the project
                ' and redrawing it.
                If Prj.ActiveLayout.Number <> CLng(nPid) Then
                    Prj.ChangeActiveLayout(CLng(nPid))
                    ' The layout change is applied to the project before the active document is
                    ' fetched, so ShowAll acts on the newly loaded plan.
                    Allpl.ApplyProject()
                    Dim ActDoc = Allpl.ActiveDocument
                    ActDoc.ShowAll()
                    ActDoc = Nothing
                End If
                Prj = Nothing
                Allpl = Nothing

            End If
            ' True for any numeric Nr, both when the plan was already active and after a switch. A
            ' non-numeric Nr returns False.
            Return IsNumeric(nPid)
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the room's Name for "Name" or its Function for "Function". Any other selector, or a
    ''' COM error while reading, returns "".
    ''' </summary>
    Public Function AllplanRaumName(ByVal nAllplanRoom As NALLCOMSERVERLib.Room, ByVal nBereich As String) As String
        Dim nRoomName As String = ""
        Try
            If nBereich = "Name" Then
                nRoomName = nAllplanRoom.Name
            ElseIf nBereich = "Function" Then
                nRoomName = nAllplanRoom.Function
            End If
        Catch ex As Exception
        End Try
        Return nRoomName
    End Function

    ''' <summary>
    ''' Reads the active layout's attributes and revision history from Allplan and appends SQL to
    ''' allcom.sql. The output is a DELETE plus INSERTs for the [Index] rows of that plan number and
    ''' one UPDATE of its [Plan] row. It requires the folder in allcom/PRJpfad to exist and to
    ''' contain plan.mdb; otherwise it returns False without writing anything.
    ''' </summary>
    Public Function AllplanPlanLesenV0() As Boolean
        Dim bOK As Boolean = False

        Try
            ' Language File
            Dim iniLang As New INIansi(PVpfad & "\AddOn\" & iniTMP.WertLesen("allcom", "Language", "", 1024) & iniTMP.WertLesen("allcom", "Version", "", 1024) & ".ini") ' Allgemeine ini-Klasse mit INI-Pfad 
            Dim nPrjPath As String = iniTMP.WertLesen("allcom", "PRJpfad", "", 1024)
            If System.IO.Directory.Exists(nPrjPath) Then
                Dim iniPRJ As New INIansi(nPrjPath & "\PlanVerw.ini")
                If System.IO.File.Exists(nPrjPath & "\plan.mdb") Then
                    ' When the project's own ini sets Index/prj to true, the revision descriptions
                    ' are read from that ini instead of from the program ini.
                    Dim mIndex As Boolean = LCase(iniPRJ.WertLesen("Index", "prj", "", 1024)) = LCase("true")
                    ' The default of 100 applies unless allcom/IndexZeichen is numeric. The value
                    ' limits the memo length and also decides which index branch runs below.
                    Dim mIndexBegr As Long = 100
                    If IsNumeric(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024)) = True Then
                        mIndexBegr = CLng(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024))
                    End If
                    Dim nTemp As String = ""
                    Dim nPlanFreigabeName As String = ""
                    Dim nPlanFreigabeDatum As Date

                    ' These Object variables receive the revision arrays from GetAlteration by
                    ' reference. Their upper bound is -1 when the plan has no revisions.
                    Dim nCadIndex As Object = Nothing
                    Dim nCadIndexText As Object = Nothing
                    Dim nCadIndexMemo As Object = Nothing
                    Dim nCadIndexDate As Object = Nothing
                    Dim nCadIndexOriginator As Object = Nothing
                    Dim nCadIndexOriginName As Object = Nothing
                    Dim nCadIndexVerify As Object = Nothing
                    Dim nCadIndexVerifyName As Object = Nothing
                    Dim nCadIndexVerifyDate As Object = Nothing
                    Dim nCadIndexApproval As Object = Nothing
                    Dim nCadIndexApprovalDate As Object = Nothing


                    ' allplan begin

                    Dim Allpl = New NALLCOMSERVERLib.AllplApplication

                    Dim Pla = Allpl.ActiveProject.ActiveLayout
                    ' einlesen infos aus allplan


                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Plan)...")

                    iniTMP.WertSchreiben("ToDo", "PNr", CStr(Pla.Number))
                    ' einlesen pflicht infos
                    nTemp = nTemp & ",[Name]='" & SonderZeichenErsetzen(Pla.Name) & "'"
                    nTemp = nTemp & ",[Bezeichnung]='" & SonderZeichenErsetzen(Pla.Label) & "'"
                    nTemp = nTemp & ",[Gliederung]='" & SonderZeichenErsetzen(Pla.HierarchyCode) & "'"
                    nTemp = nTemp & ",[Index]='" & SonderZeichenErsetzen(Pla.RevIndex) & "'"


                    ' Display mode and plan type are translated through language-file sections
                    ' keyed by Allplan's value. A missing translation becomes a single space
                    ' rather than an empty string.
                    Dim nCadDisplayMode As String = iniLang.WertLesen("PlanDisplaymodeRead", Pla.DisplayMode, "", 1024)
                    If Trim(nCadDisplayMode) = "" Then
                        nCadDisplayMode = " "
                    End If
                    Dim nCadType As String = iniLang.WertLesen("PlanTypeRead", Pla.Type, "", 1024)
                    If Trim(nCadType) = "" Then
                        nCadType = " "
                    End If
                    nTemp = nTemp & ",[Darstellung]='" & SonderZeichenErsetzen(nCadDisplayMode) & "'"
                    nTemp = nTemp & ",[Typ]='" & SonderZeichenErsetzen(nCadType) & "'"

                    ' The SQL keyword Null stays unquoted. A valid date becomes an Access date
                    ' literal; for example, 5 March 2021 gives #03-05-2021#.
                    Dim acceptDate As String = "Null"
                    Dim acceptName As String = " "
                    Try
                        ' GetChecked fills the date and name by reference. Its own Try keeps a
                        ' failure here from aborting the whole read.
                        Pla.GetChecked(nPlanFreigabeDatum, nPlanFreigabeName)
                        If IsDate(nPlanFreigabeDatum) = True Then
                            ' A date equal to midnight of the zero date counts as "not approved"
                            ' and keeps the column Null.
                            If nPlanFreigabeDatum = "00:00:00" Then
                                acceptDate = "Null"
                            Else
                                acceptDate = "#" & Format(nPlanFreigabeDatum, "MM-dd-yyyy") & "#"
                            End If
                        End If
                        acceptName = nPlanFreigabeName
                        ' An empty approver name is stored as a single space.
                        If acceptName = "" Then
                            acceptName = " "
                        End If
                    Catch ex As Exception
                    End Try
                    nTemp = nTemp & ",[Freigabe_Datum]=" & acceptDate
                    nTemp = nTemp & ",[Freigabe_Name]='" & SonderZeichenErsetzen(acceptName) & "'"

                    ' update memo einlesen
                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Index)...")

                    ' Today's date is the fallback. It is replaced by the plan's creation date
                    ' when Allplan returns a non-zero one.
                    Dim nowTimeIndex As String = Format(Now.Date, "MM-dd-yyyy")
                    ' Erstellungsdatum des Plans verwenden, sonst das aktuelle Datum
                    Try
                        If IsDate(Pla.CreationDate) = True Then
                            If Pla.CreationDate = "00:00:00" Then
                            Else
                                nowTimeIndex = Format(Pla.CreationDate, "MM-dd-yyyy")
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    Dim nBearbeiter As String = Pla.Originator
                    ' An empty or "?" originator is stored as " ?".
                    If Trim(nBearbeiter) = "" Or nBearbeiter = "?" Then
                        nBearbeiter = " ?"
                    End If

                    ' IndexAnzahl ermitteln
                    Dim nIndexanzahl As String = Trim(iniPRJ.WertLesen("Index", "Begrenzung", "", 1024))
                    If IsNumeric(nIndexanzahl) = False Then
                        nIndexanzahl = iniPRG.WertLesen("Index", "Begrenzung", "", 1024)
                    End If
                    If IsNumeric(nIndexanzahl) = False Then
                        nIndexanzahl = "100"
                    End If

                    ' With the defaults (limit "100", IndexZeichen 100) the detailed branch runs.
                    ' The compact branch below runs only when the limit differs from "100" and
                    ' IndexZeichen is 0 or less; for example, Begrenzung 5 with IndexZeichen 0.
                    If nIndexanzahl = "100" Or mIndexBegr > 0 Then
                        ' The plan's old index rows are deleted first so that a repeated read
                        ' replaces them instead of duplicating them. Row 0 then records the
                        ' creation date and the originator.
                        SQLWrite(sqlDat, "DELETE FROM [Index] where [Nr] = " & Pla.Number)
                        Dim Message As String = "INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & Pla.Number & ",0,#" & nowTimeIndex & "#,'" & SonderZeichenErsetzen(nBearbeiter) & "')"
                        SQLWrite(sqlDat, Message)

                        ' ermitteln Index Alteration
                        Pla.GetAlteration(nCadIndex, nCadIndexText, nCadIndexMemo, nCadIndexDate, nCadIndexOriginator, nCadIndexOriginName, _
                            nCadIndexVerify, nCadIndexVerifyName, nCadIndexVerifyDate, nCadIndexApproval, nCadIndexApprovalDate)

                        ' An upper bound below 0 means the plan has no revisions, so the plan row
                        ' gets revision 0 with empty text.
                        If UBound(nCadIndex) < 0 Then
                            nTemp = nTemp & ",[Iindex_Nr]=0"
                            nTemp = nTemp & ",[Iindex]=''"
                            nTemp = nTemp & ",[Idatum]=#" & nowTimeIndex & "#"
                            nTemp = nTemp & ",[IBearbeiter]='" & SonderZeichenErsetzen(nBearbeiter) & "'"
                            nTemp = nTemp & ",[IBemerkung]=''"
                        Else

                            ' Revision array slot Ix becomes Index_Nr Ix + 1, and its description
                            ' comes from the [index] ini key Ix + 1. For example, slot 0 gives
                            ' Index_Nr 1 and key "1".
                            For Ix As Integer = 0 To UBound(nCadIndex)
                                Dim nIndexTxt As String = nCadIndexMemo(Ix)

                                ' The memo is cut to the limit. For example, 150 characters with a
                                ' limit of 100 keep the first 100.
                                If mIndexBegr > 0 AndAlso nIndexTxt.Length > mIndexBegr Then
                                    nIndexTxt = Left(nIndexTxt, CInt(mIndexBegr))
                                End If
                                ' Apostrophes are removed from the memo rather than doubled, so
                                ' the later SonderZeichenErsetzen call finds none in it.
                                If InStr(1, nIndexTxt, "'", CompareMethod.Text) > 0 Then
                                    nIndexTxt = Replace(nIndexTxt, "'", "", 1, -1, CompareMethod.Text)
                                End If

                                Dim nIndexBesch As String = ""
                                If mIndex = True Then
                                    nIndexBesch = iniPRJ.WertLesen("index", CStr(Ix + 1), "", 1024)
                                Else
                                    nIndexBesch = iniPRG.WertLesen("index", CStr(Ix + 1), "", 1024)
                                End If

                                ' Revision dates go through CDate and are rewritten as
                                ' #MM-dd-yyyy#, the same form used for the other date columns.
                                Dim Message2 As String = "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(" & Pla.Number & "," & Ix + 1 & ",'" & SonderZeichenErsetzen(nIndexBesch) & "',#" & Format(CDate(nCadIndexDate(Ix)), "MM-dd-yyyy") & "#,'" & SonderZeichenErsetzen(nCadIndexOriginator(Ix)) & "','" & SonderZeichenErsetzen(nIndexTxt) & "')"
                                SQLWrite(sqlDat, Message2)

                                'eintrag in plan mit höchsten index_nr
                                If Ix = UBound(nCadIndex) Then
                                    ' Only the last array element, which carries the highest
                                    ' Index_Nr, copies its values into the plan row's
                                    ' current-revision columns.
                                    nTemp = nTemp & ",[Iindex_Nr]=" & Ix + 1
                                    nTemp = nTemp & ",[Iindex]='" & SonderZeichenErsetzen(nIndexBesch) & "'"
                                    nTemp = nTemp & ",[Idatum]=#" & Format(CDate(nCadIndexDate(Ix)), "MM-dd-yyyy") & "#"
                                    nTemp = nTemp & ",[IBearbeiter]='" & SonderZeichenErsetzen(nCadIndexOriginator(Ix)) & "'"
                                    nTemp = nTemp & ",[IBemerkung]='" & SonderZeichenErsetzen(nIndexTxt) & "'"
                                End If

                            Next
                        End If

                    Else
                        ' Three statements are joined by vertical bars behind a leading "|1|"
                        ' marker and written as a single line. Unlike the detailed branch, this
                        ' branch issues no DELETE first.
                        Dim Message3 As String = "|1|INSERT INTO Index ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & Pla.Number & ",0,#" & nowTimeIndex & "#,'" & SonderZeichenErsetzen(nBearbeiter) & "')"
                        Message3 = Message3 & "|UPDATE [Plan] set [Iindex_Nr]=0,[Iindex]='',[Idatum]=#" & nowTimeIndex & "#,[IBearbeiter]='" & SonderZeichenErsetzen(nBearbeiter) & "',[IBemerkung]='' where Nr =" & Pla.Number
                        Message3 = Message3 & "|Update Index set Datum=#" & nowTimeIndex & "#,Bearbeiter='" & SonderZeichenErsetzen(nBearbeiter) & "' where Nr = " & Pla.Number & " and Index_Nr=0"
                        SQLWrite(sqlDat, Message3)
                    End If

                    ' Planeigene Attribute
                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Eigen)...")

                    Try
                        ' The area column is enabled by Version/RaumArea. If that key is empty,
                        ' Version/PlanArea is used instead; only the text "true" enables it.
                        Dim nRead As String = iniPRG.WertLesen("Version", "RaumArea", "", 1024)
                        If nRead = "" Then
                            nRead = iniPRG.WertLesen("Version", "PlanArea", "", 1024)
                        End If
                        If LCase(nRead) = LCase("true") Then
                            Dim nFormat As String = iniPRG.WertLesen("Version", "RaumAreaFormat", "", 1024)
                            If nFormat = "" Then
                                ' Default number format when no RaumAreaFormat is configured.
                                nFormat = "##,##0.000"
                            End If
                            Dim nFak As String = iniPRG.WertLesen("Version", "RaumAreaFaktor", "", 1024)
                            If IsNumeric(nFak) = False Then
                                nFak = "1"
                            End If
                            Dim PaperWidth As Double = 0
                            Dim PaperHeight As Double = 0
                            'Annahme Allplan liefert metrisch genaue Masse!
                            Pla.PaperSize(PaperWidth, PaperHeight)
                            ' Each paper dimension is divided by 1000 before multiplying, then
                            ' scaled by the factor. For example, 841 × 594 with factor 1 gives
                            ' 0.499554, shown as 0.500; the decimal separator follows the current
                            ' culture.
                            nTemp = nTemp & ",[Merkmal03]='" & Format(((PaperWidth / 1000) * (PaperHeight / 1000)) * CDbl(nFak), nFormat) & "'"
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        ' Attribute names are built from these prefixes plus a space and two
                        ' digits. For example, prefix "W" and number 3 give "W 03".
                        Dim nRoomWert As String = iniTMP.WertLesen("allcom", "AllplanWert", "", 1024)
                        Dim nRoomMerk As String = iniTMP.WertLesen("allcom", "AllplanMerkmal", "", 1024)

                        Dim nRoomeigen As String = ""
                        Dim nRoomExt As String = iniTMP.WertLesen("allcom", "AllplanExtend", "", 1024)

                        ' Room attributes are read only when allcom/AllplanExtend is "true". Any
                        ' failure in this part is swallowed, and the plan row keeps the columns
                        ' collected so far.
                        If LCase(nRoomExt) = LCase("true") Then
                            ' Elemente (Dialogboxanpassung eigene Attribute)
                            Dim AllplanRoom As NALLCOMSERVERLib.Room
                            Dim RoomsFullFilter As NALLCOMSERVERLib.CadElementFilter = New NALLCOMSERVERLib.CadElementFilter
                            Dim AllplanDoc As NALLCOMSERVERLib.AllplDocument = Allpl.ActiveDocument
                            Dim PlainRooms As NALLCOMSERVERLib.CadElements
                            ' The filter selects every room in the active document. Only marked
                            ' rooms contribute values.
                            RoomsFullFilter.SetFilterAllRooms()
                            PlainRooms = AllplanDoc.Select(RoomsFullFilter)
                            If PlainRooms.Count > 0 Then

                                For Each AllplanRoom In PlainRooms
                                    ' Only the plan's own room, named as on saving, gives its values.
                                    Dim nRoomAnzeigeName As String = AllplanRaumName(AllplanRoom, "Name")
                                    nRoomeigen = IIf(LCase(nRoomAnzeigeName) = LCase("csp-pv") Or LCase(nRoomAnzeigeName) = LCase("syrora-pv"), "true", "")

                                    ' Raumattribute orginal ausgeben
                                    For Each AllplanRoomAttribut As Object In AllplanRoom.Attributes

                                        ' Attribute names are matched case-insensitively. "<Wert
                                        ' prefix> 01" to "20" map to [Wert01] to [Wert20], and
                                        ' "<Merkmal prefix> 01" and "02" map to [Size] and
                                        ' [Scale].
                                        Select Case LCase(AllplanRoomAttribut.Name)
                                            Case LCase(nRoomWert & " 01")
                                                ' The InStr test keeps the first value found. If
                                                ' several marked rooms carry the same attribute,
                                                ' each column still appears only once in the UPDATE.
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert01]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert01]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 02")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert02]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert02]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 03")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert03]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert03]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 04")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert04]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert04]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 05")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert05]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert05]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 06")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert06]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert06]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 07")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert07]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert07]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 08")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert08]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert08]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 09")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert09]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert09]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 10")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert10]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert10]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 11")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert11]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert11]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 12")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert12]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert12]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 13")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert13]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert13]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 14")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert14]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert14]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 15")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert15]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert15]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 16")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert16]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert16]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 17")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert17]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert17]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 18")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert18]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert18]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 19")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert19]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert19]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomWert & " 20")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Wert20]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Wert20]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomMerk & " 01")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Size]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Size]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                            Case LCase(nRoomMerk & " 02")
                                                If nRoomeigen = "true" And InStr(nTemp, "[Scale]", CompareMethod.Text) = 0 Then
                                                    nTemp = nTemp & ",[Scale]='" & SonderZeichenErsetzen(AllplanRoomAttribut.Value) & "'"
                                                End If
                                        End Select
                                    Next
                                Next


                            End If
                            ' The Allplan selection objects are released once the rooms have been
                            ' read.
                            PlainRooms = Nothing
                            AllplanDoc = Nothing
                            RoomsFullFilter = Nothing
                        End If
                    Catch ex As Exception
                    End Try

                    If Not nTemp = "" Then
                        ' Removes the leading comma. For example, ",[Name]='A',[Typ]=' '" becomes
                        ' "[Name]='A',[Typ]=' '".
                        nTemp = Right(nTemp, Len(nTemp) - 1)
                        SQLWrite(sqlDat, "UPDATE [Plan] set " & nTemp & " where Nr =" & Pla.Number)
                    End If

                    Pla = Nothing
                    Allpl = Nothing

                    ' True only once the UPDATE has been written. The optional parts above
                    ' (approval, creation date, area, rooms) each catch their own errors, so their
                    ' failure does not fail the whole read.
                    bOK = True
                End If
            End If
        Catch ex As Exception
        End Try
        Return bOK
    End Function



    ''' <summary>
    ''' Writes values from allcom.ini into the active project and plan in Allplan. Each part is
    ''' switched on by a same-named key set to "true": SavePrj, SavePlan, SaveIndex, SaveEigen or
    ''' SaveDok. Every value carries one leading character that is stripped before use; a missing or
    ''' empty key leaves Allplan's value unchanged. Returns True only when every enabled part ran
    ''' without an exception.
    ''' </summary>
    Public Function AllplanPlanSpeichernV0() As Boolean
        Dim bOK As Boolean = False

        Try

            Dim mIS_Project As Boolean
            Dim mIS_Plan As Boolean
            Dim mIS_Index As Boolean
            Dim mIS_EigenAttribute As Boolean
            Dim mIS_Dokumentation As Boolean
            Dim nTemp As String
            Dim nCadVars As Object
            Dim nCadVarIx As Integer


            If LCase(iniTMP.WertLesen("SavePrj", "SavePrj", "", 1024)) = LCase("true") Then
                mIS_Project = True
            Else
                mIS_Project = False
            End If

            If LCase(iniTMP.WertLesen("SavePlan", "SavePlan", "", 1024)) = LCase("true") Then
                mIS_Plan = True
            Else
                mIS_Plan = False
            End If

            If LCase(iniTMP.WertLesen("SaveIndex", "SaveIndex", "", 1024)) = LCase("true") Then
                mIS_Index = True
            Else
                mIS_Index = False
            End If

            If LCase(iniTMP.WertLesen("SaveEigen", "SaveEigen", "", 1024)) = LCase("true") Then
                mIS_EigenAttribute = True
            Else
                mIS_EigenAttribute = False
            End If

            If LCase(iniTMP.WertLesen("SaveDok", "SaveDok", "", 1024)) = LCase("true") Then
                mIS_Dokumentation = True
            Else
                mIS_Dokumentation = False
            End If

            ' connect to allplan
            Dim Allpl = New NALLCOMSERVERLib.AllplApplication
            Dim Prj = Allpl.ActiveProject

            If mIS_Project = True Then
                iniTMP.WertSchreiben("allcom", "Info", "Projektattribute in Allplan speichern ... ")
                ' The project attributes form a two-dimensional array: row 0 holds the names and
                ' row 1 the values, and the loop runs over the second dimension.
                nCadVars = Prj.Attributes

                For nCadVarIx = 0 To UBound(nCadVars, 2)
                    ' wert aus ini lesen SavePrj
                    nTemp = iniTMP.WertLesen("SavePrj", nCadVars(0, nCadVarIx), "", 1024)

                    ' wenn vorhanden in Allplan nutzen
                    If Len(nTemp) >= 1 Then
                        ' Only attributes that have a SavePrj key are replaced. For example,
                        ' "_Alpha" becomes Alpha, and a one-character value sets the attribute to
                        ' "".
                        nCadVars(1, nCadVarIx) = Right(nTemp, Len(nTemp) - 1)
                    End If
                Next
                ' übertragung in allplan
                Prj.Attributes = nCadVars
                ' The changed array is assigned back and then applied; nothing reaches Allplan
                ' before ApplyAttributes is called.
                Prj.ApplyAttributes()
            End If

            'Plan schreiben

            If mIS_Plan = True Or mIS_Index = True Then

                ' The plan object is fetched whenever plan or index data is to be written, so both
                ' parts share the single ApplyAttributes call further down.
                Dim Pla = Allpl.ActiveProject.ActiveLayout

                If mIS_Plan = True Then

                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute in Allplan speichern ... ")

                    nTemp = iniTMP.WertLesen("SavePlan", "Name", "", 1024)
                    If Len(nTemp) >= 1 Then
                        ' Uses the same one-character prefix rule. For example, "_A-101" sets the
                        ' name A-101.
                        Pla.Name = Right(nTemp, Len(nTemp) - 1)
                    End If
                    nTemp = iniTMP.WertLesen("SavePlan", "Label", "", 1024)
                    If Len(nTemp) >= 1 Then
                        Pla.Label = Right(nTemp, Len(nTemp) - 1)
                    End If
                    nTemp = iniTMP.WertLesen("SavePlan", "Index", "", 1024)
                    If Len(nTemp) >= 1 Then
                        Pla.RevIndex = Right(nTemp, Len(nTemp) - 1)
                    End If
                    nTemp = iniTMP.WertLesen("SavePlan", "HierarchyCode", "", 1024)
                    If Len(nTemp) >= 1 Then
                        Pla.HierarchyCode = Right(nTemp, Len(nTemp) - 1)
                    End If

                    nTemp = iniTMP.WertLesen("SavePlan", "DisplayMode", "", 1024)
                    If Len(nTemp) >= 1 Then
                        ' Display mode and type are also trimmed after the prefix is removed, so
                        ' surrounding spaces do not reach Allplan.
                        Pla.DisplayMode = Trim(Right(nTemp, Len(nTemp) - 1))
                    End If
                    nTemp = iniTMP.WertLesen("SavePlan", "Type", "", 1024)
                    If Len(nTemp) >= 1 Then
                        Pla.Type = Trim(Right(nTemp, Len(nTemp) - 1))
                    End If

                    Dim acceptName As String = ""
                    Dim acceptDate As Date
                    nTemp = iniTMP.WertLesen("SavePlan", "SetChecked_Name", "", 1024)
                    If Len(nTemp) >= 1 Then
                        acceptName = Right(nTemp, Len(nTemp) - 1)
                    End If
                    nTemp = iniTMP.WertLesen("SavePlan", "SetChecked_Date", "", 1024)
                    ' SetChecked is called only when a valid date is supplied. A name given
                    ' without a valid date is not written.
                    If Len(nTemp) >= 1 Then
                        nTemp = Right(nTemp, Len(nTemp) - 1)
                        If IsDate(nTemp) = True Then
                            acceptDate = CDate(nTemp)
                            Pla.SetChecked(acceptDate, acceptName)
                        End If
                    End If

                End If
                'Plan END

                ' INDEX SCHREIBEN
                If mIS_Index = True Then

                    iniTMP.WertSchreiben("allcom", "Info", "Planindex in Allplan speichern ... ")
                    Dim mCadIndexAnzahl As Long = 0
                    ' A missing or non-numeric count is treated as 0.
                    nTemp = iniTMP.WertLesen("SaveIndex", "Anzahl", "", 1024)
                    If IsNumeric(nTemp) = True Then
                        mCadIndexAnzahl = CLng(nTemp)
                    End If

                    ' The arrays are sized to the count. A count of 0 gives an upper bound of -1,
                    ' which is an empty array.
                    Dim mCadIndex() As Integer = New Integer(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexText() As String = New String(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexMemo() As String = New String(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexDate() As Date = New Date(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexOriginator() As String = New String(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexOriginName() As String = New String(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexVerify() As String = New String(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexVerifyName() As String = New String(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexVerifyDate() As Date = New Date(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexApproval() As String = New String(mCadIndexAnzahl - 1) {}
                    Dim mCadIndexApprovalDate() As Date = New Date(mCadIndexAnzahl - 1) {}

                    ' For a count of 0 or less, every array is reset to an empty array before it
                    ' is passed to SetAlteration.
                    If mCadIndexAnzahl <= 0 Then
                        ReDim mCadIndex(-1)
                        ReDim mCadIndexText(-1)
                        ReDim mCadIndexMemo(-1)
                        ReDim mCadIndexDate(-1)
                        ReDim mCadIndexOriginator(-1)
                        ReDim mCadIndexOriginName(-1)
                        ReDim mCadIndexVerify(-1)
                        ReDim mCadIndexVerifyName(-1)
                        ReDim mCadIndexVerifyDate(-1)
                        ReDim mCadIndexApproval(-1)
                        ReDim mCadIndexApprovalDate(-1)


                    Else

                        ' Revision n is read from the keys "n.Index", "n.Name", "n.Datum" and
                        ' "n.Memo" and stored in array slot n - 1.
                        For Ix As Long = 1 To mCadIndexAnzahl
                            mCadIndex(Ix - 1) = 0

                            nTemp = iniTMP.WertLesen("SaveIndex", Ix & ".Index", "", 1024)
                            If Len(nTemp) >= 1 Then
                                mCadIndexText(Ix - 1) = Right(nTemp, Len(nTemp) - 1)
                            Else
                                mCadIndexText(Ix - 1) = ""
                            End If
                            nTemp = iniTMP.WertLesen("SaveIndex", Ix & ".Name", "", 1024)
                            If Len(nTemp) >= 1 Then
                                mCadIndexOriginName(Ix - 1) = Right(nTemp, Len(nTemp) - 1)
                            Else
                                mCadIndexOriginName(Ix - 1) = ""
                            End If
                            nTemp = iniTMP.WertLesen("SaveIndex", Ix & ".Datum", "", 1024)
                            If Len(nTemp) >= 1 Then
                                nTemp = Right(nTemp, Len(nTemp) - 1)
                            Else
                                nTemp = ""
                            End If
                            If IsDate(nTemp) = True Then
                                ' Because the argument is a string, String.Format ignores the
                                ' pattern and only appends " 18:00:00"; the text is then converted
                                ' to a Date. So valid dates get 6 pm as their time, and invalid
                                ' ones use the current time.
                                mCadIndexDate(Ix - 1) = String.Format("{0:MM/dd/yyyy HH:MM:SS}", nTemp & " 18:00:00")
                            Else
                                mCadIndexDate(Ix - 1) = Now()
                            End If
                            nTemp = iniTMP.WertLesen("SaveIndex", Ix & ".Memo", "", 1024)
                            If Len(nTemp) >= 1 Then
                                mCadIndexMemo(Ix - 1) = Right(nTemp, Len(nTemp) - 1)
                            Else
                                mCadIndexMemo(Ix - 1) = ""
                            End If
                            ' Verifier, originator and approval texts are sent empty. The
                            ' verification and approval dates keep their default Date value.
                            mCadIndexVerify(Ix - 1) = ""
                            mCadIndexVerifyName(Ix - 1) = ""
                            mCadIndexOriginator(Ix - 1) = ""
                            mCadIndexApproval(Ix - 1) = ""
                        Next
                    End If
                    Pla.SetAlteration(mCadIndex, mCadIndexText, mCadIndexMemo, mCadIndexDate, _
                        mCadIndexOriginName, mCadIndexApproval, mCadIndexVerifyDate, mCadIndexVerify, mCadIndexVerifyName, mCadIndexApprovalDate, mCadIndexOriginator)

                    ' A present but invalid CreationDate sets the current time. A missing key
                    ' leaves the creation date unchanged.
                    nTemp = iniTMP.WertLesen("SaveIndex", "CreationDate", "", 1024)
                    If Len(nTemp) >= 1 Then
                        nTemp = Right(nTemp, Len(nTemp) - 1)
                        If IsDate(nTemp) = True Then
                            Pla.CreationDate = CDate(nTemp)
                        Else
                            Pla.CreationDate = Now()
                        End If

                    End If

                    nTemp = iniTMP.WertLesen("SaveIndex", "Originator", "", 1024)
                    If Len(nTemp) >= 1 Then
                        Pla.Originator = Right(nTemp, Len(nTemp) - 1)
                    End If
                End If
                ' Plan and index changes are committed together here, then the plan reference is
                ' released.
                Pla.ApplyAttributes()
                Pla = Nothing
            End If
            If mIS_EigenAttribute = True Or mIS_Dokumentation = True Then

                ' Eigene Attribute
                iniTMP.WertSchreiben("allcom", "Info", "erweiterte Attribute in Allplan speichern ... ")

                Dim nRoomWert As String = iniTMP.WertLesen("allcom", "AllplanWert", "", 1024)
                Dim nRoomMerk As String = iniTMP.WertLesen("allcom", "AllplanMerkmal", "", 1024)

                ' Names the room attribute that holds the room's identifier. The same name also
                ' heads the first column of the AVA import file.
                Dim nRoomID As String = iniTMP.WertLesen("allcom", "AllplanRoomID", "", 1024)
                Dim nRoomName As String = iniTMP.WertLesen("allcom", "AllplanRoomName", "", 1024)
                Dim nRoomFunktion As String = iniTMP.WertLesen("allcom", "AllplanRoomFunction", "", 1024)
                Dim AllplanRoom As NALLCOMSERVERLib.Room
                Dim nRoomTemp As String = ""
                Dim RoomsFullFilter As NALLCOMSERVERLib.CadElementFilter = New NALLCOMSERVERLib.CadElementFilter
                Dim AllplanDoc As NALLCOMSERVERLib.AllplDocument = Allpl.ActiveDocument
                Dim PlainRooms As NALLCOMSERVERLib.CadElements
                RoomsFullFilter.SetFilterAllRooms()
                PlainRooms = AllplanDoc.Select(RoomsFullFilter)
                If PlainRooms.Count > 0 Then

                    For Each AllplanRoom In PlainRooms

                        ' bei gefunden Allplan Raum --> einell Werte
                        Dim nRoomAnzeigeName As String = AllplanRaumName(AllplanRoom, "Name")
                        ' Only rooms named "csp-pv" or "syrora-pv", in any letter case, are
                        ' collected. All other rooms are ignored.
                        If LCase(nRoomAnzeigeName) = LCase("csp-pv") Or LCase(nRoomAnzeigeName) = LCase("syrora-pv") Then

                            ' Only the identifier attribute is collected, and the loop leaves each
                            ' room after its first match. For example, marked rooms with IDs 7 and
                            ' 9 give "7,9".
                            For Each AllplanRoomAttribut As Object In AllplanRoom.Attributes
                                ' umsetzung mit englischen Attributnamen je nach Allplan Version
                                Select Case LCase(AllplanRoomAttribut.Name)
                                    Case LCase(nRoomID)

                                        If nRoomTemp = "" Then
                                            nRoomTemp = AllplanRoomAttribut.Value
                                        Else
                                            nRoomTemp = nRoomTemp & "," & AllplanRoomAttribut.Value
                                        End If

                                        Exit For
                                End Select
                            Next


                        End If
                    Next
                    ' Without any marked room that carries an ID, no import file is written.
                    If Not nRoomTemp = "" Then

                        ' Kopfzeile und Wertezeile für den AVA-Import aufbauen
                        Dim nHeader As String = vbTab
                        Dim nWerte As String = vbTab
                        nTemp = iniTMP.WertLesen("SaveEigen", "Funktion", "", 1024)
                        If Len(nTemp) >= 1 Then
                            nHeader = nHeader & nRoomFunktion & vbTab
                            If Len(nTemp) = 1 Then
                                nWerte &= " " & vbTab
                            Else
                                nWerte = nWerte & Right(nTemp, Len(nTemp) - 1) & vbTab
                            End If
                        End If

                        If mIS_EigenAttribute = True Then
                            ' Keys Wert01 to Wert20 become the columns "<Wert prefix> 01" to "20".
                            ' For example, Wert05 "_abc" with prefix "W" gives header "W 05" and
                            ' value abc.
                            For i As Integer = 1 To 20
                                nTemp = iniTMP.WertLesen("SaveEigen", "Wert" & Format(i, "00"), "", 1024)
                                If Len(nTemp) >= 1 Then
                                    nHeader = nHeader & nRoomWert & " " & Format(i, "00") & vbTab
                                    If Len(nTemp) = 1 Then
                                        nWerte &= " " & vbTab
                                    Else
                                        nWerte = nWerte & Right(nTemp, Len(nTemp) - 1) & vbTab
                                    End If
                                End If
                            Next
                            ' Size and Scale are written to Merkmal attributes 01 and 02, the same
                            ' pair that AllplanPlanLesenV0 reads back into [Size] and [Scale].
                            nTemp = iniTMP.WertLesen("SaveEigen", "Size", "", 1024)
                            If Len(nTemp) >= 1 Then
                                nHeader = nHeader & nRoomMerk & " 01" & vbTab
                                If Len(nTemp) = 1 Then
                                    nWerte &= " " & vbTab
                                Else
                                    nWerte = nWerte & Right(nTemp, Len(nTemp) - 1) & vbTab
                                End If
                            End If
                            nTemp = iniTMP.WertLesen("SaveEigen", "Scale", "", 1024)
                            If Len(nTemp) >= 1 Then
                                nHeader = nHeader & nRoomMerk & " 02" & vbTab
                                If Len(nTemp) = 1 Then
                                    nWerte &= " " & vbTab
                                Else
                                    nWerte = nWerte & Right(nTemp, Len(nTemp) - 1) & vbTab
                                End If
                            End If
                        End If

                        If mIS_Dokumentation = True Then
                            ' Documentation values cover only Merkmal06 to Merkmal20 and map to
                            ' "<Merkmal prefix> 06" to "20".
                            For i As Integer = 6 To 20
                                nTemp = iniTMP.WertLesen("SaveDok", "Merkmal" & Format(i, "00"), "", 1024)
                                If Len(nTemp) >= 1 Then
                                    nHeader = nHeader & nRoomMerk & " " & Format(i, "00") & vbTab
                                    If Len(nTemp) = 1 Then
                                        nWerte &= " " & vbTab
                                    Else
                                        nWerte = nWerte & Right(nTemp, Len(nTemp) - 1) & vbTab
                                    End If
                                End If
                            Next
                        End If

                        ' The file is written only when at least one column was added. It is
                        ' deleted first because SQLWrite appends. Each room ID then gets its own
                        ' line with the same value set.
                        If Not nHeader = vbTab Then
                            If System.IO.File.Exists(avaDat) Then System.IO.File.Delete(avaDat)
                            SQLWrite(avaDat, nRoomID & nHeader)
                            Dim nSaveRaume() As String = Split(nRoomTemp, ",")
                            For i As Integer = 0 To nSaveRaume.Length - 1
                                SQLWrite(avaDat, nSaveRaume(i) & nWerte)
                            Next
                            ' Allplan reads the finished file and applies the values to the rooms
                            ' whose IDs are listed in it.
                            AllplanDoc.CadUtility.AVAImport(avaDat)
                        End If
                    End If
                End If
                PlainRooms = Nothing
                AllplanDoc = Nothing
                RoomsFullFilter = Nothing
            End If


            If mIS_Project = True Or mIS_Plan = True Or mIS_Index = True Or mIS_EigenAttribute = True Or mIS_Dokumentation = True Then


                ' When allcom/PlanRefresh is "true" and any part was enabled, the Allplan service
                ' named Update_Label is run after writing.
                If LCase(iniTMP.WertLesen("allcom", "PlanRefresh", "", 1024)) = LCase("true") Then

                    Dim Svc As NALLCOMSERVERLib.AllplService = New NALLCOMSERVERLib.AllplService
                    Svc.Name = "Update_Label"
                    Svc.Execute()
                    Svc = Nothing
                End If

            End If
            Prj = Nothing
            Allpl = Nothing
            ' Reached only when no enabled part raised an exception; any earlier failure skips
            ' straight to returning False.
            bOK = True
        Catch ex As Exception
        End Try
        Return bOK
    End Function


    ''' <summary>
    ''' For each macro entry 1 to Max, finds the smart symbol instances whose symbol name matches
    ''' the entry's MakroName. It collects the value of their room-ID attribute and imports, through
    ''' the AVA file, the entry's AttributePV text under the column AttributeMakro for each
    ''' collected ID. A missing or non-numeric Max returns False without contacting Allplan.
    ''' </summary>
    Public Function AllplanMakroSpeichern() As Boolean
        Dim bOK As Boolean = False

        Try
            Dim nMakroAnzahl As Integer = 0
            Dim nRaumID As String = iniTMP.WertLesen("allcom", "AllplanRoomID", "", 1024)
            Dim nMaxTxt As String = Trim(iniTMP.WertLesen("allcom", "Max", "", 1024))


            If nMaxTxt = "" Or Not IsNumeric(nMaxTxt) Then
                ' info wenn nicht vorhanden
            Else

                nMakroAnzahl = CInt(nMaxTxt)
                ' The arrays hold Max + 1 slots, and slot 0 is never used, so entry i of the ini
                ' lives at index i.
                Dim nMakroName() As String = New String(nMakroAnzahl) {}
                Dim nAttributMakro() As String = New String(nMakroAnzahl) {}
                Dim nAttributPV() As String = New String(nMakroAnzahl) {}
                Dim nWert() As String = New String(nMakroAnzahl) {}

                For i As Integer = 1 To nMakroAnzahl
                    nMakroName(i) = Trim(iniTMP.WertLesen("allcom", i & ".MakroName", "", 1024))
                    nAttributMakro(i) = Trim(iniTMP.WertLesen("allcom", i & ".AttributeMakro", "", 1024))
                    nAttributPV(i) = Trim(iniTMP.WertLesen("allcom", i & ".AttributePV", "", 1024))
                    nWert(i) = ""
                Next

                Dim nSmartName As String = ""
                Dim Allpl = New NALLCOMSERVERLib.AllplApplication
                Dim AllplDoc As NALLCOMSERVERLib.AllplDocument = Allpl.ActiveDocument
                Dim elements As NALLCOMSERVERLib.CadElements
                Dim filter As NALLCOMSERVERLib.CadElementFilter
                Dim nInstance As NALLCOMSERVERLib.SmartSymbolInstance

                filter = New NALLCOMSERVERLib.CadElementFilter()


                filter.SetFilterAllSmartSymbolInstances()
                elements = AllplDoc.Select(filter)

                If elements.Count > 0 Then
                    ' Selected elements are indexed from 1. Each instance is tested against every
                    ' configured macro entry.
                    For i As Integer = 1 To elements.Count
                        nInstance = elements.Item(i)
                        nSmartName = nInstance.SmartSymbol.Name

                        For x As Integer = 1 To UBound(nMakroName)
                            ' Names are compared trimmed and lower-cased. If two entries use the
                            ' same macro name, both collect the instance's ID.
                            If nSmartName.Trim.ToLower = nMakroName(x).Trim.ToLower Then
                                ' allplan raum gefunden
                                For Each Al_SSAttribute As Object In nInstance.Attributes
                                    Select Case LCase(Al_SSAttribute.Name)
                                        Case LCase(nRaumID)
                                            If nWert(x) = "" Then
                                                nWert(x) = Al_SSAttribute.Value
                                            Else
                                                nWert(x) = nWert(x) & "," & Al_SSAttribute.Value
                                            End If
                                            ' Only the first attribute whose name matches the
                                            ' room-ID attribute is used per instance. The IDs are
                                            ' joined by commas; for example, two instances give
                                            ' "4,8".
                                            Exit For
                                    End Select
                                Next
                            End If
                        Next

                    Next
                End If
                nInstance = Nothing
                elements = Nothing
                filter = Nothing

                ' Each entry with collected IDs gets its own freshly written file and its own AVA
                ' import. Entries with no matches are skipped.
                For i As Integer = 1 To UBound(nWert)
                    If Not nWert(i) = "" Then
                        If System.IO.File.Exists(avaDat) Then
                            System.IO.File.Delete(avaDat)
                        End If
                        ' The header line names the ID column and the macro attribute. The lines
                        ' below give each ID the AttributePV text as its value.
                        SQLWrite(avaDat, nRaumID & vbTab & nAttributMakro(i) & vbTab)
                        ' bereich für multi math
                        Dim ReadValue() As String = Split(nWert(i), ",")

                        For ReadValueID As Integer = 0 To ReadValue.Length - 1
                            SQLWrite(avaDat, ReadValue(ReadValueID) & vbTab & nAttributPV(i) & vbTab)
                        Next
                        AllplDoc.CadUtility.AVAImport(avaDat)
                    End If
                Next

                ' True means that Max was numeric and the processing finished without an
                ' exception, even if no instance matched.
                bOK = True
            End If
        Catch ex As Exception
        End Try
        Return bOK
    End Function

End Module

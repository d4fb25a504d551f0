Imports System.IO
Imports NALLCOMSERVERLib

Module Allgemein

#Region "Deklarationen"

    Const OLE_E_ENUM_NOMORE = &H80040002        ' = -2147221502

    ''' <summary>
    ''' Settings file planverw.ini in PVpfad. Main assigns its path after the plan folder is found.
    ''' AllplanPlanLesenV0 reads index labels, the Begrenzung fallback and the room-area settings
    ''' from it.
    ''' </summary>
    Private iniPRG As New INIansi("")
    ''' <summary>
    ''' allcom.ini in the working folder. It carries the request parameters in and the result,
    ''' progress text and read values out. Every action reads it, so Main must set its Pfad before
    ''' the dispatch.
    ''' </summary>
    Private iniTMP As New INIansi("")

    ''' <summary>
    ''' Folder of planverw.mdb, without a trailing backslash. AllplanPlanLesenV0 resolves the AddOn
    ''' ini relative to it.
    ''' </summary>
    Private PVpfad As String = ""
    ''' <summary>
    ''' Fixed file names inside TMPpfad. SQL lines are appended to allcom.sql, and the tab-separated
    ''' import data goes to allcom.xac.
    ''' </summary>
    Private sqlDat As String = ""
    Private avaDat As String = ""

    ''' <summary>
    ''' Program folder without a trailing separator. It is the place to look for allcom.def and the
    ''' last fallback for the working folder.
    ''' </summary>
    Private BasePfad As String = ""
    Private TMPpfad As String = ""
    ''' <summary>
    ''' Scratch value that holds each candidate folder in turn until one passes its checks.
    ''' </summary>
    Private nTMPpfad As String = ""
    Private iniDATEI As New INIansi("")

    Private Wartezeit As Integer = 199

#End Region

#Region "Main"
    Sub Main()

        ' A statement that fails in Main is skipped and the next one runs. Because of this, the
        ' File.Exists and Directory.Exists checks that follow decide the outcome, not the failing
        ' call.
        On Error Resume Next

        '####################################################################################
        'PlanVerwalungs-Pfad feststellen
        '####################################################################################
        BasePfad = System.AppDomain.CurrentDomain.BaseDirectory
        ' Drops a trailing separator so that BasePfad & "\allcom.def" produces a single backslash.
        If Right(BasePfad, 1) = Path.DirectorySeparatorChar Then
            BasePfad = Left(BasePfad, BasePfad.Length - 1)
        End If

        ' Looks up PRGpath under setting in allcom.def next to the program. The trailing backslash
        ' is stripped for the same reason as BasePfad.
        nTMPpfad = INIansiDirect.DirectRead(BasePfad & "\allcom.def", "setting", "PRGpath", "", 1024)
        If Right(nTMPpfad, 1) = "\" Then
            nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
        End If
        ' When the configured folder has no planverw.mdb, and that includes an empty setting, the
        ' parent of the program folder is tried next.
        If Not File.Exists(nTMPpfad & "\planverw.mdb") Then
            nTMPpfad = Directory.GetParent(BasePfad).FullName
            If Right(nTMPpfad, 1) = "\" Then
                nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
            End If
        End If
        ' If neither candidate holds planverw.mdb, a message is shown and End stops the process
        ' before any result is written to allcom.ini.
        If Not File.Exists(nTMPpfad & "\planverw.mdb") Then
            MsgBox("PlanVerwaltungs Pfad ist nicht definiert!" & vbCrLf & vbCrLf & "ALLcom-Schnittstelle wird beendet!", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, "Hinweis")
            End
        Else
            PVpfad = nTMPpfad
        End If

        ' Only now is the program ini usable, because its path depends on the plan folder found
        ' above.
        iniPRG.Pfad = PVpfad & "\planverw.ini"

        '####################################################################################
        'Temporären Pfad feststellen
        '####################################################################################
        nTMPpfad = INIansiDirect.DirectRead(BasePfad & "\allcom.def", "setting", "TMPpath", "", 1024)
        ' The configured TMPpath is the first candidate for the working folder.
        If Right(nTMPpfad, 1) = "\" Then
            nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
        End If

        ' This candidate only has to exist. The later candidates must also contain allcom.ini.
        If Directory.Exists(nTMPpfad) Then
            TMPpfad = nTMPpfad
        End If

        If TMPpfad = "" Then
            ' Second candidate is the first command line argument. Element 0 of GetCommandLineArgs
            ' is the program itself, so UBound > 0 means at least one argument was passed.
            Dim tmpargs() As String = System.Environment.GetCommandLineArgs

            If UBound(tmpargs) > 0 Then
                ' Surrounding quotes and spaces are removed so that a quoted folder argument still
                ' matches Directory.Exists.
                nTMPpfad = Trim(Replace(tmpargs(1), ControlChars.Quote, ""))

                If Right(TMPpfad, 1) = "\" Then
                    TMPpfad = Right(TMPpfad, TMPpfad.Length - 1)
                End If

                ' The argument is accepted only when the folder exists and already contains
                ' allcom.ini.
                If Directory.Exists(nTMPpfad) Then
                    If File.Exists(nTMPpfad & "\allcom.ini") Then
                        TMPpfad = nTMPpfad
                    End If
                End If
            End If
        End If

        If TMPpfad = "" Then
            ' Third candidate is a "pv" subfolder of the user's temp folder, again accepted only
            ' when it holds allcom.ini.
            nTMPpfad = Path.GetTempPath

            If Right(nTMPpfad, 1) = "\" Then
                nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
            End If

            nTMPpfad = nTMPpfad & "\pv"
            If Directory.Exists(nTMPpfad) Then
                If File.Exists(nTMPpfad & "\allcom.ini") Then
                    TMPpfad = nTMPpfad
                End If
            End If
        End If

        If TMPpfad = "" Then
            ' Last candidate is the program folder itself, used when allCOM2022.pdb sits there.
            If File.Exists(BasePfad & "\allCOM2022.pdb") Then
                TMPpfad = BasePfad
            End If
        End If

        ' With no working folder there is no allcom.ini to answer in, so the process only shows a
        ' message and ends.
        If TMPpfad = "" Then
            MsgBox("Temporärer Pfad ist nicht definiert!" & vbCrLf & vbCrLf & "ALLcom-Schnittstelle wird beendet!", MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Information, "Hinweis")
            End
        End If

        ' Both files are fixed names in the working folder that was chosen. Every read or save
        ' function uses these paths.
        sqlDat = TMPpfad & "\allcom.sql"
        avaDat = TMPpfad & "\allcom.xac"

        iniTMP.Pfad = TMPpfad & "\allcom.ini"


        ' On every run, before any action, the full path of the running assembly is stored under
        ' [DEF] Path.
        iniTMP.WertSchreiben("DEF", "Path", System.Reflection.Assembly.GetExecutingAssembly.Location)

        Dim allcomToDo As String = LCase(iniTMP.WertLesen("allcom", "ToDo", "", 1024))
        Select Case allcomToDo
            Case LCase("AllplanBereit")
                If allplanBereit() Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If

            Case LCase("AllplanSprache")
                If AllplanSprache() Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If

            ' A PRJTyp of exactly "1" selects the V1 reader. Any other value, including a missing
            ' key, uses V0.
            Case LCase("AllplanPlanLesen")
                If iniTMP.WertLesen("allcom", "PRJTyp", "", 1024) = "1" Then
                    If AllplanPlanLesenV1() Then
                        iniTMP.WertSchreiben("allcom", "result", "true")
                    Else
                        iniTMP.WertSchreiben("allcom", "result", "false")
                    End If
                Else
                    If AllplanPlanLesenV0() Then
                        iniTMP.WertSchreiben("allcom", "result", "true")
                    Else
                        iniTMP.WertSchreiben("allcom", "result", "false")
                    End If
                End If

            Case LCase("AllplanPlanSpeichern")
                ' Same PRJTyp switch as for reading, selecting between the V1 and V0 save
                ' routines.
                If iniTMP.WertLesen("allcom", "PRJTyp", "", 1024) = "1" Then
                    If AllplanPlanSpeichernV1() Then
                        iniTMP.WertSchreiben("allcom", "result", "true")
                    Else
                        iniTMP.WertSchreiben("allcom", "result", "false")
                    End If
                Else
                    If AllplanPlanSpeichernV0() Then
                        iniTMP.WertSchreiben("allcom", "result", "true")
                    Else
                        iniTMP.WertSchreiben("allcom", "result", "false")
                    End If
                End If


            Case LCase("AllplanIstPlanAktuell")
                If AllplanIstPlanAktuell() Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If
            Case LCase("AllplanPlanWechsel")
                If AllplanPlanWechsel() Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If


            Case LCase("AllplanPrjAufruf")
                If AllplanPrjAufruf() Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If

            Case LCase("AllplanMakroSpeichern")
                If AllplanMakroSpeichern() Then
                    iniTMP.WertSchreiben("allcom", "result", "true")
                Else
                    iniTMP.WertSchreiben("allcom", "result", "false")
                End If

            Case Else
                iniTMP.WertSchreiben("allcom", "result", "false")
        End Select

        End
    End Sub
#End Region

#Region "Public Function"

    ''' <summary>
    ''' Prepares text for two uses. By default it doubles single quotes for a '...' SQL literal.
    ''' With Erweitert it rewrites or removes characters such as brackets, colon, asterisk, slashes
    ''' and angle brackets. Trace for Erweitert: A[1]:"x"*? becomes A(1)'x'x.
    ''' </summary>
    Public Function SonderZeichenErsetzen(ByVal nString As String, Optional ByVal Erweitert As Boolean = False) As String

        ' If a Replace fails, the function returns the text as processed up to that point, because
        ' the result was assigned first and errors are skipped.
        On Error Resume Next

        SonderZeichenErsetzen = nString
        If Erweitert Then
            ' Each InStr check only avoids a Replace call when the character is absent. The
            ' replacements run in the order written, so a double quote becomes an apostrophe
            ' before any other step.
            If InStr(SonderZeichenErsetzen, ControlChars.Quote, CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, ControlChars.Quote, "'")
            If InStr(SonderZeichenErsetzen, "[", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "[", "(")
            If InStr(SonderZeichenErsetzen, "]", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "]", ")")
            If InStr(SonderZeichenErsetzen, ":", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, ":", "")
            If InStr(SonderZeichenErsetzen, "*", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "*", "x")
            If InStr(SonderZeichenErsetzen, "?", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "?", "")
            If InStr(SonderZeichenErsetzen, "\", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "\", "")
            If InStr(SonderZeichenErsetzen, "/", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "/", "")
            If InStr(SonderZeichenErsetzen, "|", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "|", "")
            If InStr(SonderZeichenErsetzen, "<", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "<", "")
            If InStr(SonderZeichenErsetzen, ">", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, ">", "")
        Else
            ' Default mode doubles every apostrophe so the value can sit inside quotes in the
            ' generated SQL. For example, Plan 'A' becomes Plan ''A''.
            If InStr(SonderZeichenErsetzen, "'", CompareMethod.Text) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "'", "''")
        End If

    End Function
    ''' <summary>
    ''' Appends one line, opening and closing the file on each call and creating it when missing,
    ''' with the encoding Encoding.Default gives. It never truncates, so allcom.sql keeps lines from
    ''' earlier calls. The save functions delete allcom.xac themselves before rebuilding it. Errors
    ''' are not caught here; they reach the caller's Try block.
    ''' </summary>
    Public Sub SQLWrite(ByVal nPfad As String, ByVal nWert As String)

        Dim sqlWriter As StreamWriter = New StreamWriter(nPfad, True, System.Text.Encoding.Default)
        sqlWriter.WriteLine(nWert)
        sqlWriter.Close()

    End Sub

    Public Function allplanBereit() As Boolean
        Dim ret As Boolean = True
        ' Being ready means only that a new AllplApplication can be created. A creation failure
        ' raised as an exception is handled by the Catch and reports False.
        Try
            Err.Number = 0
            Dim tmpApp As New AllplApplication
            If Err.Number <> 0 Then ret = False

            ' Only the reference is dropped. No call is made on the object.
            tmpApp = Nothing
        Catch ex As Exception
            ret = False
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Copies the names of the active project's attribute types into [Language] of allcom.ini,
    ''' keyed by type ID, and reports progress as it goes.
    ''' </summary>
    Public Function AllplanSprache() As Boolean

        Try
            ' Set to False and never changed here, so progress always goes to [allcom] Info and
            ' never to debug output.
            Dim SchrittAnzeigen As Boolean = False

            Dim tmpApp As New AllplApplication
            Dim tmpPRJ As AllplProject = tmpApp.ActiveProject

            Dim iAnz As Integer = tmpPRJ.AttributeTypes.Count

            For i As Integer = 1 To iAnz  'Allplan-Zahlen fangen bei 1 an
                If SchrittAnzeigen Then
                    Debug.Print(i & "/" & iAnz)
                Else
                    ' Progress is i*100/(iAnz+1), so it never reaches 100. With 4 attribute types,
                    ' Info shows 20, 40, 60 and then 80.
                    iniTMP.WertSchreiben("allcom", "Info", CLng((i * 100) / (iAnz + 1)))
                End If
                ' The key is "Project" followed by the type ID. An ID of 12 with name Area writes
                ' Project12=Area.
                iniTMP.WertSchreiben("Language", "Project" & tmpPRJ.AttributeTypes.Item(i).ID, tmpPRJ.AttributeTypes.Item(i).Name)
            Next

            tmpPRJ = Nothing
            tmpApp = Nothing

            ' A project with no attribute types writes nothing and still returns True. An
            ' exception skips this Return, so the function ends with the Boolean default False.
            Return True
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Writes the active project's name, path and owner, each trimmed, to [Projekt] in allcom.ini.
    ''' A failure, for example no active project, returns False.
    ''' </summary>
    Public Function AllplanPrjAufruf() As Boolean

        Try
            Dim tmpApp As New AllplApplication
            Dim tmpPRJ As AllplProject = tmpApp.ActiveProject

            iniTMP.WertSchreiben("Projekt", "Name", Trim(tmpPRJ.Name))
            iniTMP.WertSchreiben("Projekt", "Path", Trim(tmpPRJ.Path))
            iniTMP.WertSchreiben("Projekt", "Owner", Trim(tmpPRJ.Owner))

            tmpPRJ = Nothing
            tmpApp = Nothing

            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Compares [allcom] Nr with the number of the active layout. It returns True only for a
    ''' numeric Nr that matches. A non-numeric Nr and any COM error both return False.
    ''' </summary>
    Public Function AllplanIstPlanAktuell() As Boolean

        Try
            Dim nPlanNummer As String = iniTMP.WertLesen("allcom", "Nr", "", 1024)

            If IsNumeric(nPlanNummer) Then
                Dim tmpApp As New AllplApplication
                Dim tmpPRJ As AllplProject = tmpApp.ActiveProject

                ' CLng turns numeric text such as "7.0" into 7, so it matches layout 7.
                If tmpPRJ.ActiveLayout.Number = CLng(nPlanNummer) Then
                    Return True
                End If

                tmpPRJ = Nothing
                tmpApp = Nothing
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Switches to layout Nr only when it is not already active. A non-numeric Nr returns False
    ''' without switching. A number beyond Integer range makes CInt throw, which reports False.
    ''' </summary>
    Public Function AllplanPlanWechsel() As Boolean

        Try
            Dim nPlanNummer As String = iniTMP.WertLesen("allcom", "Nr", "", 1024)

            If IsNumeric(nPlanNummer) Then
                Dim tmpApp As New AllplApplication
                Dim tmpPRJ As AllplProject = tmpApp.ActiveProject

                If Not (tmpPRJ.ActiveLayout.Number = CLng(nPlanNummer)) Then
                    ' After the switch, ApplyProject and ShowAll on the now active document
                    ' follow. AllplanChangeLayout uses the same sequence.
                    tmpPRJ.ChangeActiveLayout(CInt(nPlanNummer))

                    tmpApp.ApplyProject()

                    Dim tmpDoc As AllplDocument = tmpApp.ActiveDocument
                    tmpDoc.ShowAll()

                    tmpDoc = Nothing
                End If

                tmpPRJ = Nothing
                tmpApp = Nothing
            End If
            ' A numeric Nr gives True both when the layout was switched and when it was already
            ' active.
            Return IsNumeric(nPlanNummer)
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the room's Name for nBereich "Name" and its Function for "Function", with
    ''' case-sensitive matching. Any other nBereich, or a failure while reading the property, gives
    ''' "", because the result is set to "" first.
    ''' </summary>
    Public Function AllplanRaumName(ByVal nAllplanRoom As Room, ByVal nBereich As String) As String

        AllplanRaumName = ""

        Try
            If nBereich = "Name" Then
                AllplanRaumName = nAllplanRoom.Name
            ElseIf nBereich = "Function" Then
                AllplanRaumName = nAllplanRoom.Function
            End If
        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Reads the active layout's attributes, its revision entries and optional room values, and
    ''' appends the SQL that copies them into a plan database to allcom.sql. Every statement is
    ''' keyed by the layout number. It returns False before writing anything when the PRJpfad folder
    ''' or its plan.mdb is missing. A later failure returns False but leaves the lines already
    ''' appended in the file.
    ''' </summary>
    Public Function AllplanPlanLesenV0() As Boolean

        Try
            ' The name of the translation ini is built from Language and Version in allcom.ini.
            ' Language X with Version Y opens AddOn\XY.ini under PVpfad.
            Dim iniAExt As New INIansi(PVpfad & "\AddOn\" & iniTMP.WertLesen("allcom", "Language", "", 1024) & iniTMP.WertLesen("allcom", "Version", "", 1024) & ".ini")

            Dim nPath As String = iniTMP.WertLesen("allcom", "PRJpfad", "", 1024)

            ' Exit Function leaves the result at False, and nothing has been written yet.
            If Not Directory.Exists(nPath) Then Exit Function

            Dim iniProject As New INIansi(nPath & "\PlanVerw.ini")

            If Not File.Exists(nPath & "\plan.mdb") Then Exit Function
            ' When the project's PlanVerw.ini has [Index] prj=true (any case), revision labels
            ' come from that project file. Otherwise they come from planverw.ini.
            Dim indexProject As Boolean = LCase(iniProject.WertLesen("Index", "prj", "", 1024)) = LCase("true")

            ' Defaults to 100. A numeric IndexZeichen replaces it, and 0 or less turns memo
            ' truncation off. Together with a Begrenzung other than 100, a value of 0 or less also
            ' selects the pipe-joined branch further down.
            Dim nIndexZeichen As Long = 100
            If IsNumeric(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024)) Then nIndexZeichen = CLng(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024))

            ' Collects ",[Column]=value" pieces. Each piece starts with a comma so they can be
            ' chained, and the first comma is cut off before the UPDATE is written.
            Dim TMPSQLBefehl As String = ""

            Dim TMPPlanDisplaymodeRead As String
            Dim TMPPlanTypeRead As String

            Dim TMPDatum As Date
            Dim TMPvon As String = ""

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

            Dim nAllplanApplication As AllplApplication = New AllplApplication
            ' All reads below use this one layout, the active layout of the active project.
            Dim nAllplanLayout As AllplLayout = nAllplanApplication.ActiveProject.ActiveLayout

            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Plan)...")

            '********************************************************************************
            ' Planattribute 
            '********************************************************************************
            iniTMP.WertSchreiben("ToDo", "PNr", nAllplanLayout.Number)
            ' Text columns pass through SonderZeichenErsetzen so that apostrophes in names don't
            ' end the SQL literal early.
            TMPSQLBefehl = TMPSQLBefehl & ",[Name]='" & SonderZeichenErsetzen(nAllplanLayout.Name) & "'"
            TMPSQLBefehl = TMPSQLBefehl & ",[Bezeichnung]='" & SonderZeichenErsetzen(nAllplanLayout.Label) & "'"
            TMPSQLBefehl = TMPSQLBefehl & ",[Gliederung]='" & SonderZeichenErsetzen(nAllplanLayout.HierarchyCode) & "'"
            TMPSQLBefehl = TMPSQLBefehl & ",[Index]='" & SonderZeichenErsetzen(nAllplanLayout.RevIndex) & "'"

            ' The raw DisplayMode value is used as the key in section PlanDisplaymodeRead of the
            ' AddOn ini to get its stored text. A missing entry gives a blank, which becomes a
            ' single space so the column is not written empty.
            TMPPlanDisplaymodeRead = iniAExt.WertLesen("PlanDisplaymodeRead", nAllplanLayout.DisplayMode, "", 1024)
            If Trim(TMPPlanDisplaymodeRead) = "" Then TMPPlanDisplaymodeRead = " "
            ' Type is translated the same way, through section PlanTypeRead.
            TMPPlanTypeRead = iniAExt.WertLesen("PlanTypeRead", nAllplanLayout.Type, "", 1024)
            If Trim(TMPPlanTypeRead) = "" Then TMPPlanTypeRead = " "

            TMPSQLBefehl = TMPSQLBefehl & ",[Darstellung]='" & SonderZeichenErsetzen(TMPPlanDisplaymodeRead) & "'"
            TMPSQLBefehl = TMPSQLBefehl & ",[Typ]='" & SonderZeichenErsetzen(TMPPlanTypeRead) & "'"

            ' Both variables are reused here. The first now holds the SQL for Freigabe_Datum and
            ' starts as an unquoted Null. The second holds the checker name and starts as a space.
            TMPPlanDisplaymodeRead = "Null"
            TMPPlanTypeRead = " "
            Try
                ' GetChecked fills the date and the name by reference. If it throws,
                ' Freigabe_Datum stays Null and Freigabe_Name stays a space.
                nAllplanLayout.GetChecked(TMPDatum, TMPvon)
                If IsDate(TMPDatum) Then
                    ' A Date with no date part (the zero value) is treated as not checked and
                    ' written as Null.
                    If TMPDatum = CDate("00:00:00") Then
                        TMPPlanDisplaymodeRead = "Null"
                    ElseIf Format$(TMPDatum, "MM-dd-yyyy") = "11-30-1999" AndAlso TMPvon.Trim = "" Then
                        TMPPlanDisplaymodeRead = "Null"
                    Else
                        TMPPlanDisplaymodeRead = "#" & Format$(TMPDatum, "MM-dd-yyyy") & "#"
                    End If
                End If
                TMPPlanTypeRead = TMPvon
                If TMPPlanTypeRead = "" Then TMPPlanTypeRead = " "
            Catch ex As Exception
            End Try
            ' The value is unquoted because it is either Null or a #...# date literal.
            TMPSQLBefehl = TMPSQLBefehl & ",[Freigabe_Datum]=" & TMPPlanDisplaymodeRead
            TMPSQLBefehl = TMPSQLBefehl & ",[Freigabe_Name]='" & SonderZeichenErsetzen(TMPPlanTypeRead) & "'"

            'Index muss gesondert behandelt werden
            '********************************************************************************
            ' Planindex lesen
            '********************************************************************************
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Index)...")
            ' The date for revision row 0 defaults to today and is replaced by the layout's
            ' CreationDate unless that is the zero Date or reading it fails.
            Dim IndexDatumORG As String = Format$(Now.Date, "MM-dd-yyyy")
            Try
                If IsDate(nAllplanLayout.CreationDate) Then
                    If nAllplanLayout.CreationDate = CDate("00:00:00") Then
                        'OK
                    Else
                        IndexDatumORG = Format$(nAllplanLayout.CreationDate, "MM-dd-yyyy")
                    End If
                End If
            Catch ex As Exception
            End Try
            ' An empty originator, or one that is only "?", is stored as " ?" so the Bearbeiter
            ' column always has text.
            Dim IndexBearbeiter As String = nAllplanLayout.Originator : If Trim(IndexBearbeiter) = "" Or IndexBearbeiter = "?" Then IndexBearbeiter = " ?"
            ' The limit comes from the project ini first, then from planverw.ini, and finally
            ' defaults to "100". Any non-numeric value falls through to the next source.
            Dim Index_Begrenzung As String = Trim(iniProject.WertLesen("Index", "Begrenzung", "", 1024))
            If Not IsNumeric(Index_Begrenzung) Then
                Index_Begrenzung = iniPRG.WertLesen("Index", "Begrenzung", "", 1024)
            End If
            If Not IsNumeric(Index_Begrenzung) Then
                Index_Begrenzung = "100"
            End If

            ' With the default IndexZeichen of 100 this branch runs whatever the Begrenzung is.
            ' The other branch needs both a Begrenzung other than "100" and an IndexZeichen of 0
            ' or less.
            If Index_Begrenzung = "100" Or nIndexZeichen > 0 Then

                ' Deletes the layout's existing revision rows and inserts row 0 from the creation
                ' date and originator, so each read fully replaces the earlier rows.
                SQLWrite(sqlDat, "DELETE FROM [Index] where [Nr] = " & nAllplanLayout.Number)
                SQLWrite(sqlDat, "INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & nAllplanLayout.Number & ",0,#" & IndexDatumORG & "#,'" & SonderZeichenErsetzen(IndexBearbeiter) & "')")

                ' Fills eleven Object arguments by reference with parallel arrays. Only the count
                ' of nCadIndex and the memo, date and originator arrays are used below.
                nAllplanLayout.GetAlteration(nCadIndex, nCadIndexText, _
                    nCadIndexMemo, nCadIndexDate, nCadIndexOriginator, nCadIndexOriginName, _
                    nCadIndexVerify, nCadIndexVerifyName, nCadIndexVerifyDate, nCadIndexApproval, _
                    nCadIndexApprovalDate)
                ' An empty array means no revisions. The plan's current-revision columns then take
                ' row 0's date and originator with number 0.
                If UBound(nCadIndex) < 0 Then
                    TMPSQLBefehl = TMPSQLBefehl & ",[Iindex_Nr]=0"
                    TMPSQLBefehl = TMPSQLBefehl & ",[Iindex]=''"
                    TMPSQLBefehl = TMPSQLBefehl & ",[Idatum]=#" & IndexDatumORG & "#"
                    TMPSQLBefehl = TMPSQLBefehl & ",[IBearbeiter]='" & SonderZeichenErsetzen(IndexBearbeiter) & "'"
                    TMPSQLBefehl = TMPSQLBefehl & ",[IBemerkung]=''"
                Else
                    ' und Plandaten für neue Datenbank zusammenbauen
                    For AIndex As Integer = 0 To UBound(nCadIndex)
                        ' The variable is reused once more, now to hold this revision's memo text.
                        TMPPlanDisplaymodeRead = nCadIndexMemo(AIndex)

                        ' Keeps the first nIndexZeichen characters when the text is longer than
                        ' that. With 3, "A-Rev" becomes "A-R". With 100, texts of up to 100
                        ' characters stay unchanged.
                        If nIndexZeichen > 0 Then
                            If nIndexZeichen < TMPPlanDisplaymodeRead.Length Then
                                TMPPlanDisplaymodeRead = Left(TMPPlanDisplaymodeRead, nIndexZeichen)
                            End If
                        End If
                        ' Apostrophes are removed from the memo rather than doubled, and this
                        ' happens after truncation.
                        If InStr(1, TMPPlanDisplaymodeRead, "'", CompareMethod.Text) > 0 Then
                            TMPPlanDisplaymodeRead = Replace(TMPPlanDisplaymodeRead, "'", "", 1, -1, CompareMethod.Text)
                        End If
                        TMPPlanTypeRead = ""
                        If indexProject Then
                            ' The revision label comes from the ini key for its position (1, 2, 3
                            ' and so on), not from the nCadIndex values Allplan returned.
                            TMPPlanTypeRead = iniProject.WertLesen("index", AIndex + 1, "", 1024)
                        Else
                            TMPPlanTypeRead = iniPRG.WertLesen("index", AIndex + 1, "", 1024)
                        End If
                        ' Column mapping: the alteration's date goes to Datum, its originator to
                        ' Bearbeiter and its trimmed memo to Bemerkung.
                        ' CDate throws on a non-date entry and ends the whole read with False.
                        SQLWrite(sqlDat, "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(" & nAllplanLayout.Number & "," & AIndex + 1 & ",'" & SonderZeichenErsetzen(TMPPlanTypeRead) & "',#" & Format$(CDate(nCadIndexDate(AIndex)), "MM-dd-yyyy") & "#,'" & SonderZeichenErsetzen(nCadIndexOriginator(AIndex)) & "','" & SonderZeichenErsetzen(TMPPlanDisplaymodeRead) & "')")

                        ' The last revision also fills the plan's current-revision columns. With
                        ' three revisions, Iindex_Nr becomes 3 and Iindex gets ini label 3.
                        If AIndex = UBound(nCadIndex) Then
                            TMPSQLBefehl = TMPSQLBefehl & ",[Iindex_Nr]=" & AIndex + 1
                            TMPSQLBefehl = TMPSQLBefehl & ",[Iindex]='" & SonderZeichenErsetzen(TMPPlanTypeRead) & "'"
                            TMPSQLBefehl = TMPSQLBefehl & ",[Idatum]=#" & Format$(CDate(nCadIndexDate(AIndex)), "MM-dd-yyyy") & "#"
                            TMPSQLBefehl = TMPSQLBefehl & ",[IBearbeiter]='" & SonderZeichenErsetzen(nCadIndexOriginator(AIndex)) & "'"
                            TMPSQLBefehl = TMPSQLBefehl & ",[IBemerkung]='" & SonderZeichenErsetzen(TMPPlanDisplaymodeRead) & "'"
                        End If

                    Next
                End If
            Else
                ' This branch writes one line that starts with "|1|" and holds three statements
                ' separated by "|": insert row 0, point the plan at row 0, then update row 0.
                ' There is no delete and no revision read here.
                SQLWrite(sqlDat, "|1|INSERT INTO Index ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & nAllplanLayout.Number & ",0,#" & IndexDatumORG & "#,'" & SonderZeichenErsetzen(IndexBearbeiter) & "')|" & _
                "UPDATE [Plan] set [Iindex_Nr]=0,[Iindex]='',[Idatum]=#" & IndexDatumORG & "#,[IBearbeiter]='" & SonderZeichenErsetzen(IndexBearbeiter) & "',[IBemerkung]='' where Nr =" & nAllplanLayout.Number & "|" & _
                "Update Index set Datum=#" & IndexDatumORG & "#,Bearbeiter='" & SonderZeichenErsetzen(IndexBearbeiter) & "' where Nr = " & nAllplanLayout.Number & " and Index_Nr=0")
            End If

            '********************************************************************************
            ' Planattribute aus Raum übernehmen
            '********************************************************************************
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Eigen)...")
            Try
                ' RaumArea is read first. PlanArea is used only when RaumArea is empty, and the
                ' block runs only when the chosen value is "true".
                Dim nRaumArea As String = iniPRG.WertLesen("Version", "RaumArea", "", 1024)
                If nRaumArea = "" Then nRaumArea = iniPRG.WertLesen("Version", "PlanArea", "", 1024)
                If LCase(nRaumArea) = LCase("true") Then
                    Dim nFormat As String = iniPRG.WertLesen("Version", "RaumAreaFormat", "", 1024)
                    ' Defaults are the format ##,##0.000 and a factor of 1. A non-numeric factor
                    ' falls back to 1.
                    If nFormat = "" Then nFormat = "##,##0.000"
                    Dim nFaktor As String = iniPRG.WertLesen("Version", "RaumAreaFaktor", "", 1024)
                    If Not IsNumeric(nFaktor) Then nFaktor = "1"

                    Dim nPaperHeight As Double = 0
                    Dim nPaperWidth As Double = 0

                    ' PaperSize fills height and width by reference.
                    nAllplanLayout.PaperSize(nPaperHeight, nPaperWidth)

                    ' Each side is divided by 1000 before multiplying. With 841 and 594, a factor
                    ' of 1 and the default format, Merkmal03 gets 0.500 (0.499554 rounded). A
                    ' failure anywhere in this block only leaves Merkmal03 out.
                    TMPSQLBefehl = TMPSQLBefehl & ",[Merkmal03]='" & Format((nPaperHeight / 1000) * (nPaperWidth / 1000) * CDbl(nFaktor), nFormat) & "'"
                End If
            Catch ex As Exception
            End Try

            Try
                ' AllplanWert and AllplanMerkmal are the attribute-name prefixes. The numbered
                ' attribute names are built from them.
                Dim nAllplanWert As String = iniTMP.WertLesen("allcom", "AllplanWert", "", 1024)
                Dim nAllplanMerkmal As String = iniTMP.WertLesen("allcom", "AllplanMerkmal", "", 1024)
                Dim nAllplanExtend As String = iniTMP.WertLesen("allcom", "AllplanExtend", "", 1024)
                ' Room values are read only when [allcom] AllplanExtend is "true" (any case).
                If LCase(nAllplanExtend) = LCase("true") Then
                    Dim nCadElementFilter As New CadElementFilter
                    Dim nAllplanDocument As AllplDocument = nAllplanApplication.ActiveDocument

                    ' Every room in the active document is looked at. Only rooms named pelnodex-pv
                    ' or syrora-pv contribute values.
                    nCadElementFilter.SetFilterAllRooms()
                    Dim nCadElements As CadElements = nAllplanDocument.Select(nCadElementFilter)
                    If nCadElements.Count > 0 Then
                        For Each nAllplanRoom As Room In nCadElements
                            ' Only the plan's own room, named as on saving, gives its values.
                            Dim nRaumName As String = LCase(AllplanRaumName(nAllplanRoom, "Name"))
                            Dim nRaumEigen As String = IIf(nRaumName = LCase("pelnodex-pv") Or nRaumName = LCase("syrora-pv"), "true", "")
                            For Each nAttribut As Object In nAllplanRoom.Attributes
                                ' Attribute names are compared in lowercase with the prefix plus "
                                ' 01" to " 20". With prefix PV, an attribute "pv 05" fills
                                ' [Wert05]. The AllplanMerkmal prefix with " 01" fills [Size] and
                                ' with " 02" fills [Scale].
                                Select Case LCase(nAttribut.Name)
                                    Case LCase(nAllplanWert & " 01")
                                        ' The InStr test keeps only the first value found, so when
                                        ' several matching rooms carry the same attribute, the
                                        ' earliest one in the selection wins.
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert01]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert01]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 02")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert02]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert02]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 03")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert03]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert03]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 04")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert04]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert04]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 05")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert05]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert05]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 06")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert06]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert06]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 07")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert07]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert07]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 08")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert08]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert08]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 09")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert09]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert09]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 10")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert10]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert10]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 11")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert11]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert11]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 12")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert12]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert12]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 13")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert13]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert13]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 14")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert14]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert14]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 15")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert15]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert15]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 16")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert16]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert16]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 17")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert17]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert17]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 18")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert18]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert18]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 19")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert19]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert19]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanWert & " 20")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Wert20]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Wert20]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"

                                    Case LCase(nAllplanMerkmal & " 01")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Size]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Size]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"
                                    Case LCase(nAllplanMerkmal & " 02")
                                        If nRaumEigen = "true" And InStr(TMPSQLBefehl, "[Scale]", CompareMethod.Text) = 0 Then TMPSQLBefehl = TMPSQLBefehl & ",[Scale]='" & SonderZeichenErsetzen(nAttribut.Value) & "'"

                                End Select
                            Next
                        Next
                    End If

                    nCadElements = Nothing
                    nAllplanDocument = Nothing
                    nCadElementFilter = Nothing
                End If

            Catch ex As Exception
            End Try

            ' Cuts off the leading comma. ",[Name]='A',[Typ]='B'" becomes "[Name]='A',[Typ]='B'",
            ' ready for the single UPDATE.
            If TMPSQLBefehl <> "" Then
                TMPSQLBefehl = Right$(TMPSQLBefehl, Len(TMPSQLBefehl) - 1)
                SQLWrite(sqlDat, "UPDATE [Plan] set " & TMPSQLBefehl & " where Nr =" & nAllplanLayout.Number)
            End If

            nAllplanLayout = Nothing
            nAllplanApplication = Nothing

            ' True is returned once the UPDATE line has been appended. SQL lines from the revision
            ' step are already in the file at that point.
            Return True

        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Writes values from allcom.ini into Allplan in up to five independent groups: project
    ''' attributes, layout fields, layout revisions, room values and document values, each enabled
    ''' by its own flag. Every value uses a prefix convention: its first character is dropped. An
    ''' absent or empty key leaves the target unchanged, and a single character sets it empty (a
    ''' space for room values). Any exception ends with False, and the groups applied before it stay
    ''' applied.
    ''' </summary>
    Public Function AllplanPlanSpeichernV0() As Boolean

        Try
            Dim nPrjSTAT As Boolean
            Dim nPlanSTAT As Boolean
            Dim nIndexSTAT As Boolean
            Dim nEigenSTAT As Boolean
            Dim nDokuSTAT As Boolean

            Dim nString As String
            Dim AllplanApplication As AllplApplication
            Dim AllplanProject As AllplProject
            Dim tmpAttr As Object
            Dim Zaehler As Integer
            Dim I As Integer
            Dim AllplanLayout As AllplLayout
            Dim DatumChecked As Date
            Dim Anzahl As Long
            Dim nIndexNr(-1) As Integer
            Dim nIndex(-1) As String
            Dim nIndexName(-1) As String
            Dim nIndexDatum(-1) As Date
            Dim nIndexMemo(-1) As String
            Dim nAenderungAenderung(-1) As Date
            Dim nAenderungIndex(-1) As String
            Dim nAenderungMemo(-1) As String
            Dim nAenderungBearbeiter(-1) As String
            Dim nAenderungDatum(-1) As Date
            Dim nAenderungIndexNr(-1) As String
            Dim Index As Long
            Dim X As Long
            Dim nAllplanWert As String
            Dim nAllplanMerkmal As String
            Dim nAllplanRoomID As String
            Dim nRoomName As String
            Dim nRoomFunction As String
            Dim nWerte As String
            Dim nCadElementFilter As CadElementFilter
            Dim nAllplanDocument As AllplDocument
            Dim nCadElements As CadElements
            Dim nAllplanRoom As Room
            Dim nRaumName As String
            Dim tmpAttr1 As Object
            Dim TMPStr1 As String

            ' Each group's flag is the key of the same name in its own section, for example
            ' [SavePrj] SavePrj. Only the text "true" (any case) switches the group on.
            If LCase(iniTMP.WertLesen("SavePrj", "SavePrj", "", 1024)) = LCase("true") Then
                nPrjSTAT = True
            Else
                nPrjSTAT = False
            End If

            ' Projektwerte abholen
            'PRJ
            If LCase(iniTMP.WertLesen("SavePlan", "SavePlan", "", 1024)) = LCase("true") Then
                nPlanSTAT = True
            Else
                nPlanSTAT = False
            End If

            ' Planwerte abholen
            'PLAN
            If LCase(iniTMP.WertLesen("SaveIndex", "SaveIndex", "", 1024)) = LCase("true") Then
                nIndexSTAT = True
            Else
                nIndexSTAT = False
            End If

            ' Indexwerte abholen
            'INDEX
            If LCase(iniTMP.WertLesen("SaveEigen", "SaveEigen", "", 1024)) = LCase("true") Then
                nEigenSTAT = True
            Else
                nEigenSTAT = False
            End If

            ' Eigenwerte abholen
            'EIGEN
            If LCase(iniTMP.WertLesen("SaveDok", "SaveDok", "", 1024)) = LCase("true") Then
                nDokuSTAT = True
            Else
                nDokuSTAT = False
            End If

            ' Eigenwerte abholen
            'DOKU

            AllplanApplication = New AllplApplication
            AllplanProject = AllplanApplication.ActiveProject

            If nPrjSTAT Then
                iniTMP.WertSchreiben("allcom", "Info", "Projektattribute in Allplan speichern ... ")
                ' Attributes is a two-dimensional array whose row 0 holds names and row 1 holds
                ' values. Each column's name is looked up as a key in [SavePrj].
                tmpAttr = AllplanProject.Attributes
                For Zaehler = 0 To UBound(tmpAttr, 2)
                    TMPStr1 = iniTMP.WertLesen("SavePrj", tmpAttr(0, Zaehler), "", 1024)
                    ' The first character is dropped, so "xHall" stores "Hall" and "x" stores an
                    ' empty value. An absent key keeps the current value.
                    If Len(TMPStr1) >= 1 Then
                        tmpAttr(1, Zaehler) = Right(TMPStr1, Len(TMPStr1) - 1)
                    End If
                Next Zaehler
                ' The edited array is written back whole and then applied, so attributes without a
                ' key keep their old values.
                AllplanProject.Attributes = tmpAttr
                AllplanProject.ApplyAttributes()
            End If


            If nPlanSTAT Or nIndexSTAT Then
                ' Both the plan fields and the revision data go to the active layout and are
                ' applied together further down.
                AllplanLayout = AllplanApplication.ActiveProject.ActiveLayout
                If nPlanSTAT Then
                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute in Allplan speichern ... ")
                    TMPStr1 = iniTMP.WertLesen("SavePlan", "Name", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        AllplanLayout.Name = Right(TMPStr1, Len(TMPStr1) - 1)
                    End If

                    TMPStr1 = iniTMP.WertLesen("SavePlan", "Label", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        AllplanLayout.Label = Right(TMPStr1, Len(TMPStr1) - 1)
                    End If

                    TMPStr1 = iniTMP.WertLesen("SavePlan", "Index", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        AllplanLayout.RevIndex = Right(TMPStr1, Len(TMPStr1) - 1)
                    End If

                    TMPStr1 = iniTMP.WertLesen("SavePlan", "HierarchyCode", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        AllplanLayout.HierarchyCode = Right(TMPStr1, Len(TMPStr1) - 1)
                    End If

                    TMPStr1 = iniTMP.WertLesen("SavePlan", "DisplayMode", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        ' DisplayMode and Type are also trimmed after the prefix character is
                        ' dropped.
                        AllplanLayout.DisplayMode = Trim(Right(TMPStr1, Len(TMPStr1) - 1))
                    End If

                    TMPStr1 = iniTMP.WertLesen("SavePlan", "Type", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        AllplanLayout.Type = Trim(Right(TMPStr1, Len(TMPStr1) - 1))
                    End If

                    nString = ""
                    ' The checker name is optional and defaults to "". SetChecked runs only when
                    ' SetChecked_Date holds a valid date, so a name without a date is ignored.
                    TMPStr1 = iniTMP.WertLesen("SavePlan", "SetChecked_Name", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        nString = Right(TMPStr1, Len(TMPStr1) - 1)
                    End If

                    TMPStr1 = iniTMP.WertLesen("SavePlan", "SetChecked_Date", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        TMPStr1 = Right(TMPStr1, Len(TMPStr1) - 1)
                        If IsDate(TMPStr1) Then
                            DatumChecked = CDate(TMPStr1)
                            AllplanLayout.SetChecked(DatumChecked, nString)
                        End If
                    End If
                End If

                If nIndexSTAT Then
                    iniTMP.WertSchreiben("allcom", "Info", "Planindex in Allplan speichern ... ")
                    Anzahl = 0
                    TMPStr1 = iniTMP.WertLesen("SaveIndex", "Anzahl", "", 1024)
                    ' A missing or non-numeric Anzahl counts as 0.
                    If IsNumeric(TMPStr1) Then Anzahl = CLng(TMPStr1)

                    ' The arrays are sized to the count. Anzahl 3 gives indices 0 to 2, and Anzahl
                    ' 0 gives empty arrays.
                    ReDim nIndexNr(Anzahl - 1)
                    ReDim nIndex(Anzahl - 1)
                    ReDim nIndexName(Anzahl - 1)
                    ReDim nIndexDatum(Anzahl - 1)
                    ReDim nIndexMemo(Anzahl - 1)
                    ReDim nAenderungAenderung(Anzahl - 1)
                    ReDim nAenderungMemo(Anzahl - 1)
                    ReDim nAenderungBearbeiter(Anzahl - 1)
                    ReDim nAenderungIndexNr(Anzahl - 1)
                    ReDim nAenderungIndex(Anzahl - 1)
                    ReDim nAenderungDatum(Anzahl - 1)
                    If Anzahl > 0 Then
                        ' Entries are read 1-based from keys such as "1.Index", "1.Name",
                        ' "1.Datum" and "1.Memo" and stored at index minus 1.
                        For Index = 1 To Anzahl
                            ' Every revision number passed to SetAlteration is 0.
                            nIndexNr(Index - 1) = 0
                            TMPStr1 = iniTMP.WertLesen("SaveIndex", Index & ".Index", "", 1024)
                            If Len(TMPStr1) >= 1 Then
                                nIndex(Index - 1) = Right(TMPStr1, Len(TMPStr1) - 1)
                            Else
                                nIndex(Index - 1) = ""
                            End If

                            TMPStr1 = iniTMP.WertLesen("SaveIndex", Index & ".Name", "", 1024)
                            If Len(TMPStr1) >= 1 Then
                                nIndexName(Index - 1) = Right(TMPStr1, Len(TMPStr1) - 1)
                            Else
                                nIndexName(Index - 1) = ""
                            End If

                            TMPStr1 = iniTMP.WertLesen("SaveIndex", Index & ".Datum", "", 1024)
                            If Len(TMPStr1) >= 1 Then
                                TMPStr1 = Right(TMPStr1, Len(TMPStr1) - 1)
                            Else
                                TMPStr1 = ""
                            End If

                            If IsDate(TMPStr1) Then
                                ' String.Format with a string argument ignores the format
                                ' specifier, so CDate receives the date text with " 18:00:00"
                                ' appended and every revision date gets that time of day. A
                                ' missing or invalid date becomes Now.
                                nIndexDatum(Index - 1) = CDate(String.Format("{0:MM/dd/yyyy HH:MM:SS}", TMPStr1 & " 18:00:00"))
                            Else
                                nIndexDatum(Index - 1) = Now
                            End If

                            TMPStr1 = iniTMP.WertLesen("SaveIndex", Index & ".Memo", "", 1024)
                            If Len(TMPStr1) >= 1 Then
                                nIndexMemo(Index - 1) = Right(TMPStr1, Len(TMPStr1) - 1)
                            Else
                                nIndexMemo(Index - 1) = ""
                            End If

                            ' The change arrays get empty strings. Their date arrays keep the
                            ' default Date value.
                            nAenderungMemo(Index - 1) = ""
                            nAenderungBearbeiter(Index - 1) = ""
                            nAenderungIndex(Index - 1) = ""
                            nAenderungIndexNr(Index - 1) = ""
                        Next Index
                    Else
                        ReDim nIndexNr(-1)
                        ReDim nIndex(-1)
                        ReDim nIndexName(-1)
                        ReDim nIndexDatum(-1)
                        ReDim nIndexMemo(-1)
                        ReDim nAenderungMemo(-1)
                        ReDim nAenderungAenderung(-1)
                        ReDim nAenderungBearbeiter(-1)
                        ReDim nAenderungIndex(-1)
                        ReDim nAenderungDatum(-1)
                        ReDim nAenderungIndexNr(-1)
                    End If
                    ' The parallel arrays are handed over in one call. With Anzahl 0, every array
                    ' passed is empty.
                    AllplanLayout.SetAlteration(nIndexNr, nIndex, _
                nIndexMemo, nIndexDatum, nIndexName, nAenderungIndexNr, _
                nAenderungAenderung, nAenderungMemo, nAenderungBearbeiter, _
                nAenderungDatum, nAenderungIndex)

                    ' Index muss gesondert behandelt werden
                    TMPStr1 = iniTMP.WertLesen("SaveIndex", "CreationDate", "", 1024)
                    ' CreationDate changes only when the key is present. A present but invalid
                    ' date sets Now.
                    If Len(TMPStr1) >= 1 Then
                        TMPStr1 = Right(TMPStr1, Len(TMPStr1) - 1)

                        If IsDate(TMPStr1) Then
                            AllplanLayout.CreationDate = CDate(TMPStr1)
                        Else
                            AllplanLayout.CreationDate = Now
                        End If
                    End If

                    TMPStr1 = iniTMP.WertLesen("SaveIndex", "Originator", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        AllplanLayout.Originator = Right(TMPStr1, Len(TMPStr1) - 1)
                    End If
                End If
                ' One ApplyAttributes call commits both the plan fields and the revision data set
                ' above.
                AllplanLayout.ApplyAttributes()
                AllplanLayout = Nothing
            End If


            If nEigenSTAT Or nDokuSTAT Then
                iniTMP.WertSchreiben("allcom", "Info", "erweiterte Attribute in Allplan speichern ... ")
                ' These settings name the attribute prefixes, the room-ID attribute and the
                ' function column used to build allcom.xac.
                nAllplanWert = iniTMP.WertLesen("allcom", "AllplanWert", "", 1024)
                nAllplanMerkmal = iniTMP.WertLesen("allcom", "AllplanMerkmal", "", 1024)
                nAllplanRoomID = iniTMP.WertLesen("allcom", "AllplanRoomID", "", 1024)
                nRoomName = iniTMP.WertLesen("allcom", "AllplanRoomName", "", 1024)
                nRoomFunction = iniTMP.WertLesen("allcom", "AllplanRoomFunction", "", 1024)
                nWerte = ""

                nCadElementFilter = New CadElementFilter
                nAllplanDocument = AllplanApplication.ActiveDocument
                nCadElementFilter.SetFilterAllRooms()
                nCadElements = nAllplanDocument.Select(nCadElementFilter)
                ' Collects the room IDs of the rooms named pelnodex-pv or syrora-pv. Those IDs
                ' become the rows of the import file.
                If nCadElements.Count > 0 Then
                    For Each nAllplanRoom In nCadElements
                        nRaumName = AllplanRaumName(nAllplanRoom, "Name")
                        If LCase(nRaumName) = LCase("pelnodex-pv") Or LCase(nRaumName) = LCase("syrora-pv") Then
                            For Each tmpAttr1 In nAllplanRoom.Attributes

                                Select Case LCase(tmpAttr1.Name)
                                    ' The first attribute whose name matches AllplanRoomID (any
                                    ' case) gives the room's ID. IDs are joined with commas, so
                                    ' two rooms with IDs 11 and 12 give "11,12".
                                    Case LCase(nAllplanRoomID)
                                        If nWerte = "" Then
                                            nWerte = tmpAttr1.Value
                                        Else
                                            nWerte = nWerte & "," & tmpAttr1.Value
                                        End If
                                        Exit For
                                End Select
                            Next tmpAttr1
                        End If
                    Next nAllplanRoom
                End If

                ' Without an ID no file is written and nothing is imported.
                If nWerte <> "" Then
                    Dim TMPzeile1 As String
                    Dim TMPzeile2 As String
                    ' Both lines start with a tab. The header later gets the ID attribute's name
                    ' in front of it, and each value row gets one room ID.
                    TMPzeile1 = vbTab
                    TMPzeile2 = vbTab

                    ' The Funktion value goes under the column named by AllplanRoomFunction. A
                    ' single-character value writes a space so the column keeps its position.
                    TMPStr1 = iniTMP.WertLesen("SaveEigen", "Funktion", "", 1024)
                    If Len(TMPStr1) >= 1 Then
                        TMPzeile1 = TMPzeile1 & nRoomFunction & vbTab
                        If Len(TMPStr1) = 1 Then
                            TMPzeile2 = TMPzeile2 & " " & vbTab
                        Else
                            TMPzeile2 = TMPzeile2 & Right(TMPStr1, Len(TMPStr1) - 1) & vbTab
                        End If
                    End If

                    If nEigenSTAT Then
                        ' Wert01 to Wert20 become columns named with the AllplanWert prefix. With
                        ' prefix W, Wert03=x4.5 adds header "W 03" and value "4.5".
                        For I = 1 To 20
                            TMPStr1 = iniTMP.WertLesen("SaveEigen", "Wert" & Format(I, "00"), "", 1024)
                            If Len(TMPStr1) >= 1 Then
                                TMPzeile1 = TMPzeile1 & nAllplanWert & " " & Format(I, "00") & vbTab
                                If Len(TMPStr1) = 1 Then
                                    TMPzeile2 = TMPzeile2 & " " & vbTab
                                Else
                                    TMPzeile2 = TMPzeile2 & Right(TMPStr1, Len(TMPStr1) - 1) & vbTab
                                End If
                            End If
                        Next I

                        ' Size and Scale map to the AllplanMerkmal prefix with 01 and 02, the same
                        ' names AllplanPlanLesenV0 reads them back from.
                        TMPStr1 = iniTMP.WertLesen("SaveEigen", "Size", "", 1024)
                        If Len(TMPStr1) >= 1 Then
                            TMPzeile1 = TMPzeile1 & nAllplanMerkmal & " 01" & vbTab
                            If Len(TMPStr1) = 1 Then
                                TMPzeile2 = TMPzeile2 & " " & vbTab
                            Else
                                TMPzeile2 = TMPzeile2 & Right(TMPStr1, Len(TMPStr1) - 1) & vbTab
                            End If
                        End If

                        TMPStr1 = iniTMP.WertLesen("SaveEigen", "Scale", "", 1024)
                        If Len(TMPStr1) >= 1 Then
                            TMPzeile1 = TMPzeile1 & nAllplanMerkmal & " 02" & vbTab
                            If Len(TMPStr1) = 1 Then
                                TMPzeile2 = TMPzeile2 & " " & vbTab
                            Else
                                TMPzeile2 = TMPzeile2 & Right(TMPStr1, Len(TMPStr1) - 1) & vbTab
                            End If
                        End If
                    End If

                    If nDokuSTAT Then
                        ' Merkmal06 to Merkmal20 become columns named with the AllplanMerkmal
                        ' prefix and the same two-digit number.
                        For I = 6 To 20
                            TMPStr1 = iniTMP.WertLesen("SaveDok", "Merkmal" & Format(I, "00"), "", 1024)
                            If Len(TMPStr1) >= 1 Then
                                TMPzeile1 = TMPzeile1 & nAllplanMerkmal & " " & Format(I, "00") & vbTab
                                If Len(TMPStr1) = 1 Then
                                    TMPzeile2 = TMPzeile2 & " " & vbTab
                                Else
                                    TMPzeile2 = TMPzeile2 & Right(TMPStr1, Len(TMPStr1) - 1) & vbTab
                                End If
                            End If
                        Next I
                    End If


                    ' The file is written and imported only when at least one column was added.
                    ' allcom.xac is written anew: one header, then one row per room ID, all with
                    ' the same values.
                    If TMPzeile1 <> vbTab Then
                        If File.Exists(avaDat) Then File.Delete(avaDat)
                        SQLWrite(avaDat, nAllplanRoomID & TMPzeile1)

                        ' One row per collected ID, and every row carries the same value line.
                        Dim tmpArray() As String = Split(nWerte, ",")
                        For X = 0 To tmpArray.Length - 1
                            SQLWrite(avaDat, tmpArray(X) & TMPzeile2)
                        Next
                        ' The file is imported through the active document's CadUtility, which
                        ' applies the values to the rooms whose IDs it lists.
                        nAllplanDocument.CadUtility.AVAImport(avaDat)
                    End If

                End If
                nCadElements = Nothing
                nAllplanDocument = Nothing
                nCadElementFilter = Nothing
            End If

            ' The Update_Label service runs only when at least one group was enabled and [allcom]
            ' PlanRefresh is "true".
            If nPrjSTAT Or nPlanSTAT Or nIndexSTAT Or nEigenSTAT Or nDokuSTAT Then
                If LCase(iniTMP.WertLesen("allcom", "PlanRefresh", "", 1024)) = LCase("true") Then
                    Dim nLabelService As New AllplService

                    nLabelService.Name = "Update_Label"
                    nLabelService.Execute()

                    nLabelService = Nothing

                End If
            End If

            AllplanProject = Nothing
            AllplanApplication = Nothing
            ' True is returned after all enabled groups ran. An exception skips this line, so the
            ' result is False.
            Return True

        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' For each configured symbol name, collects the room IDs of the matching smart symbol
    ''' instances. It then imports one allcom.xac per name that sets one attribute to a fixed text
    ''' on every collected ID. A missing or non-numeric Max returns False before Allplan is
    ''' contacted.
    ''' </summary>
    Public Function AllplanMakroSpeichern() As Boolean

        Try

            Dim nAnz As Integer = 0
            Dim nAllplanRoomID As String = iniTMP.WertLesen("allcom", "AllplanRoomID", "", 1024)
            Dim nTMPStr As String = Trim(iniTMP.WertLesen("allcom", "Max", "", 1024))

            ' Exit Function here leaves the result at False.
            If nTMPStr = "" Or Not IsNumeric(nTMPStr) Then Exit Function

            nAnz = CInt(nTMPStr)
            ' The arrays run from 0 to nAnz. Slot 0 is never filled, and entries use 1 to nAnz.
            Dim nMakroName(nAnz) As String
            Dim nAttributeMAKRO(nAnz) As String
            Dim nAttributePV(nAnz) As String
            Dim nWerte(nAnz) As String

            For i As Integer = 1 To nAnz
                ' Entry i is read from keys such as "1.MakroName", "1.AttributeMakro" and
                ' "1.AttributePV", all trimmed.
                nMakroName(i) = Trim(iniTMP.WertLesen("allcom", i & ".MakroName", "", 1024))
                nAttributeMAKRO(i) = Trim(iniTMP.WertLesen("allcom", i & ".AttributeMakro", "", 1024))
                nAttributePV(i) = Trim(iniTMP.WertLesen("allcom", i & ".AttributePV", "", 1024))
                nWerte(i) = ""
            Next

            Dim nID As String = ""
            Dim nAllplanApplication As AllplApplication
            Dim nAllplanDocument As AllplDocument
            Dim nCadElementFilter As CadElementFilter
            Dim nCadElements As CadElements
            Dim nSmartSymbolInstance As SmartSymbolInstance
            Dim nFrmAttributes As Object

            nAllplanApplication = New AllplApplication
            nAllplanDocument = nAllplanApplication.ActiveDocument

            nCadElementFilter = New CadElementFilter
            ' Every smart symbol instance in the active document is selected. The collection is
            ' walked 1-based with Item.
            nCadElementFilter.SetFilterAllSmartSymbolInstances()
            nCadElements = nAllplanDocument.Select(nCadElementFilter)
            If nCadElements.Count > 0 Then
                For i As Integer = 1 To nCadElements.Count
                    nSmartSymbolInstance = nCadElements.Item(i)
                    nID = nSmartSymbolInstance.SmartSymbol.Name
                    For j As Integer = 1 To UBound(nMakroName)
                        ' Names are compared trimmed and in lowercase. When the same name is
                        ' listed twice, both entries collect the instance's ID.
                        If nID.Trim.ToLower = nMakroName(j).Trim.ToLower Then
                            For Each nFrmAttributes In nSmartSymbolInstance.Attributes
                                Select Case LCase(nFrmAttributes.Name)
                                    ' Only the first attribute named AllplanRoomID is taken from
                                    ' each instance. The IDs are joined with commas for that
                                    ' entry.
                                    Case LCase(nAllplanRoomID)
                                        If nWerte(j) = "" Then
                                            nWerte(j) = nFrmAttributes.Value
                                        Else
                                            nWerte(j) = nWerte(j) & "," & nFrmAttributes.Value
                                        End If
                                        Exit For
                                End Select
                            Next
                        End If
                    Next
                Next
            End If

            nSmartSymbolInstance = Nothing
            nCadElements = Nothing
            nCadElementFilter = Nothing

            ' Each entry with IDs gets its own file and import. The file is deleted first so that
            ' it holds only that entry's rows.
            For i As Integer = 1 To UBound(nWerte)
                If nWerte(i) <> "" Then
                    If File.Exists(avaDat) Then
                        File.Delete(avaDat)
                    End If
                    ' The header names the ID attribute and the AttributeMakro attribute. Each row
                    ' pairs one ID with the AttributePV text, so every matched instance receives
                    ' the same value.
                    SQLWrite(avaDat, nAllplanRoomID & vbTab & nAttributeMAKRO(i) & vbTab)
                    Dim tmpArray() As String = Split(nWerte(i), ",")
                    For X As Integer = 0 To tmpArray.Length - 1
                        SQLWrite(avaDat, tmpArray(X) & vbTab & nAttributePV(i) & vbTab)
                    Next
                    nAllplanDocument.CadUtility.AVAImport(avaDat)
                End If
            Next

            ' True is returned even when no symbol matched, and also when Max is 0.
            Return True
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Returns 1 when it switched to the given layout, 0 when that layout was already active, and
    ''' -1 on any error.
    ''' </summary>
    Public Function AllplanChangeLayout(ByVal nLayoutNumber As Integer) As Integer
        AllplanChangeLayout = -1

        Dim nAP As AllplApplication
        Dim nPRJ As AllplProject
        Try
            nAP = New AllplApplication
            nPRJ = nAP.ActiveProject

            If nPRJ.ActiveLayout.Number <> nLayoutNumber Then
                nPRJ.ChangeActiveLayout(nLayoutNumber)
                nAP.ApplyProject()
                nAP.ActiveDocument.ShowAll()
                AllplanChangeLayout = 1
            Else
                AllplanChangeLayout = 0
            End If

        Catch ex As Exception
            AllplanChangeLayout = -1
        Finally
            ' The references are dropped on every path, whether the call succeeded or failed.
            nPRJ = Nothing
            nAP = Nothing
        End Try

    End Function
#End Region

End Module

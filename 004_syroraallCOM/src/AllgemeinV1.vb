Partial Module Allgemein

    ''' <summary>
    ''' Same flow as AllplanPlanLesenV0, but Wert01 to Wert20, Size and Scale come from the
    ''' layout's own items and not from rooms.
    ''' </summary>
    Public Function AllplanPlanLesenV1() As Boolean
        ' bOK becomes True only at the end of the full run. Any exception is swallowed by the
        ' outer Catch, so the caller sees only False. Index rows already written by then are not
        ' undone.
        Dim bOK As Boolean = False

        Try
            ' Language File
            Dim iniLang As New INIansi(PVpfad & "\AddOn\" & iniTMP.WertLesen("allcom", "Language", "", 1024) & iniTMP.WertLesen("allcom", "Version", "", 1024) & ".ini") ' Allgemeine ini-Klasse mit INI-Pfad 
            ' The project folder comes from [allcom] PRJpfad in the temp ini. Nothing is read from
            ' the CAD program unless that folder exists and holds plan.mdb; otherwise the function
            ' returns False.
            Dim nPrjPath As String = iniTMP.WertLesen("allcom", "PRJpfad", "", 1024)
            If System.IO.Directory.Exists(nPrjPath) Then
                Dim iniPRJ As New INIansi(nPrjPath & "\PlanVerw.ini")
                If System.IO.File.Exists(nPrjPath & "\plan.mdb") Then
                    ' Compared in lower case, so "TRUE" or "True" in [Index] prj of PlanVerw.ini
                    ' also counts. The choice decides which ini supplies the index descriptions
                    ' further down.
                    Dim mIndex As Boolean = LCase(iniPRJ.WertLesen("Index", "prj", "", 1024)) = LCase("true")
                    ' mIndexBegr defaults to 100, and a numeric IndexZeichen replaces it. It caps
                    ' the memo length of each alteration and is also one of the two conditions
                    ' that select the rewrite branch below.
                    Dim mIndexBegr As Long = 100
                    If IsNumeric(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024)) = True Then
                        mIndexBegr = CLng(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024))
                    End If
                    Dim nPlanFreigabeName As String = ""
                    Dim nPlanFreigabeDatum As Date

                    ' These receive the parallel arrays from GetAlteration. Only the index, memo,
                    ' date and originator arrays are read afterwards.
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

                    ' [Allplan] Size in the program ini names which of the 20 layout items
                    ' holds the sheet size; -1 means none does.
                    Dim AllplanMerkmalAnzahl As Integer = -1
                    ' A missing or non-numeric Size keeps -1, so every one of the 20 items goes to
                    ' a Wert column and [Size] is not written.
                    If IsNumeric(iniPRG.WertLesen("Allplan", "Size", "", 1024)) = True Then
                        AllplanMerkmalAnzahl = CInt(iniPRG.WertLesen("Allplan", "Size", "", 1024))
                    End If


                    ' allplan begin

                    Dim Allpl = New NALLCOMSERVERLib.AllplApplication

                    ' Every attribute, alteration and paper size below comes from this one active
                    ' layout of the active project.
                    Dim Pla = Allpl.ActiveProject.ActiveLayout
                    ' einlesen infos aus allplan


                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Plan)...")

                    iniTMP.WertSchreiben("ToDo", "PNr", CStr(Pla.Number))
                    ' einlesen pflicht infos
                    Dim str_sql_plan As String = ""
                    ' Each piece starts with a comma. The whole list is joined into one UPDATE at
                    ' the end, after the first comma is cut off.
                    str_sql_plan = str_sql_plan & ",[Name]='" & SonderZeichenErsetzen(Pla.Name) & "'"
                    str_sql_plan = str_sql_plan & ",[Bezeichnung]='" & SonderZeichenErsetzen(Pla.Label) & "'"
                    str_sql_plan = str_sql_plan & ",[Gliederung]='" & SonderZeichenErsetzen(Pla.HierarchyCode) & "'"
                    str_sql_plan = str_sql_plan & ",[Index]='" & SonderZeichenErsetzen(Pla.RevIndex) & "'"


                    ' The raw display mode is used as a key into [PlanDisplaymodeRead] of the
                    ' language ini. A missing entry becomes a single space, so the column gets ' '
                    ' instead of an empty string; Type follows the same rule.
                    Dim nCadDisplayMode As String = iniLang.WertLesen("PlanDisplaymodeRead", Pla.DisplayMode, "", 1024)
                    If Trim(nCadDisplayMode) = "" Then
                        nCadDisplayMode = " "
                    End If
                    Dim nCadType As String = iniLang.WertLesen("PlanTypeRead", Pla.Type, "", 1024)
                    If Trim(nCadType) = "" Then
                        nCadType = " "
                    End If
                    str_sql_plan = str_sql_plan & ",[Darstellung]='" & SonderZeichenErsetzen(nCadDisplayMode) & "'"
                    str_sql_plan = str_sql_plan & ",[Typ]='" & SonderZeichenErsetzen(nCadType) & "'"


                    ' einlese der flexiblen merkmale (20 wert/size/scale)

                    For i As Integer = 1 To 20
                        ' Item is zero-based, so Wert01 reads Item(0). The item chosen as Size
                        ' is left out of the Wert columns. Example: Size=5 skips Wert05 and
                        ' writes Item(4) to [Size].
                        If Not (i = AllplanMerkmalAnzahl) Then
                            str_sql_plan = str_sql_plan & ",[Wert" & Format(i, "00") & "]='" & SonderZeichenErsetzen(Pla.Item(CUInt(i - 1))) & "'"
                        End If
                    Next

                    ' Scale is always taken from Pla.Scales, independent of the Size setting.
                    str_sql_plan = str_sql_plan & ",[Scale]='" & SonderZeichenErsetzen(Pla.Scales) & "'"
                    ' Size outside 1 to 20 writes no [Size] column. Example: Size=25 skips no Wert
                    ' column in the loop, and [Size] stays as it was in the database.
                    If AllplanMerkmalAnzahl >= 1 And AllplanMerkmalAnzahl <= 20 Then
                        str_sql_plan = str_sql_plan & ",[Size]='" & SonderZeichenErsetzen(Pla.Item(CUInt(AllplanMerkmalAnzahl - 1))) & "'"
                    End If

                    ' acceptDate holds a ready SQL literal, either the bare word Null or a
                    ' #month-day-year# date. It is therefore appended without quotes.
                    Dim acceptDate As String = "Null"
                    Dim acceptName As String = " "
                    ' If GetChecked fails, the defaults stay, so Freigabe_Datum becomes Null and
                    ' Freigabe_Name a single space.
                    Try
                        Pla.GetChecked(nPlanFreigabeDatum, nPlanFreigabeName)
                        If IsDate(nPlanFreigabeDatum) = True Then
                            ' The string "00:00:00" converts to the empty Date value (midnight of
                            ' year 1), so a layout that was never checked stores Null instead of a
                            ' year-1 date.
                            If nPlanFreigabeDatum = "00:00:00" Then
                                acceptDate = "Null"
                            Else
                                acceptDate = "#" & Format(nPlanFreigabeDatum, "MM-dd-yyyy") & "#"
                            End If
                        End If
                        acceptName = nPlanFreigabeName
                        If acceptName = "" Then
                            acceptName = " "
                        End If
                    Catch ex As Exception
                    End Try
                    str_sql_plan = str_sql_plan & ",[Freigabe_Datum]=" & acceptDate
                    str_sql_plan = str_sql_plan & ",[Freigabe_Name]='" & SonderZeichenErsetzen(acceptName) & "'"

                    ' update memo einlesen
                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Index)...")

                    ' The index date defaults to today, month first. It is replaced by the
                    ' layout's creation date unless that is the empty Date value.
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
                    ' A blank originator or a bare "?" is stored as " ?", both in the Index rows
                    ' and in the plan's IBearbeiter.
                    Dim nBearbeiter As String = Pla.Originator
                    If Trim(nBearbeiter) = "" Or nBearbeiter = "?" Then
                        nBearbeiter = " ?"
                    End If

                    ' IndexAnzahl ermitteln
                    Dim nIndexanzahl As String = Trim(iniPRJ.WertLesen("Index", "Begrenzung", "", 1024))
                    ' The lookup order is project ini [Index] Begrenzung, then program ini, then
                    ' "100". With the default mIndexBegr of 100, the rewrite branch runs whatever
                    ' Begrenzung says. Example: IndexZeichen=0 and Begrenzung=50 lead to the Else
                    ' branch.
                    If IsNumeric(nIndexanzahl) = False Then
                        nIndexanzahl = iniPRG.WertLesen("Index", "Begrenzung", "", 1024)
                    End If
                    If IsNumeric(nIndexanzahl) = False Then
                        nIndexanzahl = "100"
                    End If

                    ' Same rewrite rule as in AllplanPlanLesenV0.
                    If nIndexanzahl = "100" Or mIndexBegr > 0 Then
                        ' All Index rows of the plan are deleted first. Row 0 is then inserted
                        ' with the creation date and originator, followed by one row per
                        ' alteration, so the table mirrors the layout's current alteration list.
                        SQLWrite(sqlDat, "DELETE FROM [Index] where [Nr] = " & Pla.Number)
                        Dim Message As String = "INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & Pla.Number & ",0,#" & nowTimeIndex & "#,'" & SonderZeichenErsetzen(nBearbeiter) & "')"
                        SQLWrite(sqlDat, Message)

                        ' ermitteln Index Alteration
                        Pla.GetAlteration(nCadIndex, nCadIndexText, nCadIndexMemo, nCadIndexDate, nCadIndexOriginator, nCadIndexOriginName, _
                            nCadIndexVerify, nCadIndexVerifyName, nCadIndexVerifyDate, nCadIndexApproval, nCadIndexApprovalDate)

                        ' An empty alteration list gives UBound -1. The plan then gets index 0
                        ' with the same date and originator as row 0.
                        If UBound(nCadIndex) < 0 Then
                            str_sql_plan = str_sql_plan & ",[Iindex_Nr]=0"
                            str_sql_plan = str_sql_plan & ",[Iindex]=''"
                            str_sql_plan = str_sql_plan & ",[Idatum]=#" & nowTimeIndex & "#"
                            str_sql_plan = str_sql_plan & ",[IBearbeiter]='" & SonderZeichenErsetzen(nBearbeiter) & "'"
                            str_sql_plan = str_sql_plan & ",[IBemerkung]=''"
                        Else

                            ' Ix is zero-based while Index_Nr starts at 1. Example: the third
                            ' alteration is stored as Index_Nr 3, and its description comes from
                            ' key "3".
                            For Ix As Integer = 0 To UBound(nCadIndex)
                                Dim nIndexTxt As String = nCadIndexMemo(Ix)

                                ' Truncation happens before the apostrophes are removed. Example:
                                ' with a limit of 100, a 130-character memo keeps its first 100
                                ' characters, and each removed apostrophe shortens it further.
                                If mIndexBegr > 0 AndAlso nIndexTxt.Length > mIndexBegr Then
                                    nIndexTxt = Left(nIndexTxt, CInt(mIndexBegr))
                                End If
                                If InStr(1, nIndexTxt, "'", CompareMethod.Text) > 0 Then
                                    nIndexTxt = Replace(nIndexTxt, "'", "", 1, -1, CompareMethod.Text)
                                End If

                                Dim nIndexBesch As String = ""
                                ' mIndex picks PlanVerw.ini of the project, otherwise the program
                                ' ini. Either way, the description depends only on the
                                ' alteration's position, not on its content.
                                If mIndex = True Then
                                    nIndexBesch = iniPRJ.WertLesen("index", CStr(Ix + 1), "", 1024)
                                Else
                                    nIndexBesch = iniPRG.WertLesen("index", CStr(Ix + 1), "", 1024)
                                End If

                                ' The alteration date text goes through CDate, so its meaning
                                ' follows the current culture. It is then written month first
                                ' between # signs.
                                Dim Message2 As String = "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(" & Pla.Number & "," & Ix + 1 & ",'" & SonderZeichenErsetzen(nIndexBesch) & "',#" & Format(CDate(nCadIndexDate(Ix)), "MM-dd-yyyy") & "#,'" & SonderZeichenErsetzen(nCadIndexOriginator(Ix)) & "','" & SonderZeichenErsetzen(nIndexTxt) & "')"
                                SQLWrite(sqlDat, Message2)

                                'eintrag in plan mit höchsten index_nr
                                If Ix = UBound(nCadIndex) Then
                                    ' Only the last entry, which has the highest Index_Nr, fills
                                    ' the plan's Iindex columns, with the same values as that
                                    ' entry's Index row.
                                    str_sql_plan = str_sql_plan & ",[Iindex_Nr]=" & Ix + 1
                                    str_sql_plan = str_sql_plan & ",[Iindex]='" & SonderZeichenErsetzen(nIndexBesch) & "'"
                                    str_sql_plan = str_sql_plan & ",[Idatum]=#" & Format(CDate(nCadIndexDate(Ix)), "MM-dd-yyyy") & "#"
                                    str_sql_plan = str_sql_plan & ",[IBearbeiter]='" & SonderZeichenErsetzen(nCadIndexOriginator(Ix)) & "'"
                                    str_sql_plan = str_sql_plan & ",[IBemerkung]='" & SonderZeichenErsetzen(nIndexTxt) & "'"
                                End If

                            Next
                        End If

                    Else
                        ' All three statements are passed to SQLWrite in one string, headed by
                        ' "|1|" and divided by "|". This branch neither deletes Index rows nor
                        ' reads the alteration list. It only sets row 0 and the plan to index 0
                        ' with today's or the creation date.
                        Dim Message3 As String = "|1|INSERT INTO Index ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & Pla.Number & ",0,#" & nowTimeIndex & "#,'" & SonderZeichenErsetzen(nBearbeiter) & "')"
                        Message3 = Message3 & "|UPDATE [Plan] set [Iindex_Nr]=0,[Iindex]='',[Idatum]=#" & nowTimeIndex & "#,[IBearbeiter]='" & SonderZeichenErsetzen(nBearbeiter) & "',[IBemerkung]='' where Nr =" & Pla.Number
                        Message3 = Message3 & "|Update Index set Datum=#" & nowTimeIndex & "#,Bearbeiter='" & SonderZeichenErsetzen(nBearbeiter) & "' where Nr = " & Pla.Number & " and Index_Nr=0"
                        SQLWrite(sqlDat, Message3)
                    End If

                    ' Planeigene Attribute
                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Eigen)...")

                    ' A failure while reading the paper size only drops Merkmal03. The plan UPDATE
                    ' still runs.
                    Try
                        ' PlanArea is consulted only when RaumArea is empty. Example:
                        ' RaumArea=false disables the area even if PlanArea=true.
                        Dim nRead As String = iniPRG.WertLesen("Version", "RaumArea", "", 1024)
                        If nRead = "" Then
                            nRead = iniPRG.WertLesen("Version", "PlanArea", "", 1024)
                        End If
                        If LCase(nRead) = LCase("true") Then
                            Dim nFormat As String = iniPRG.WertLesen("Version", "RaumAreaFormat", "", 1024)
                            If nFormat = "" Then
                                nFormat = "##,##0.000"
                            End If
                            Dim nFak As String = iniPRG.WertLesen("Version", "RaumAreaFaktor", "", 1024)
                            If IsNumeric(nFak) = False Then
                                nFak = "1"
                            End If
                            ' Width and height are each divided by 1000 before multiplying.
                            ' Example: 841 by 594 with factor 1 and the default format gives
                            ' 0.500, with separators as the current culture sets them.
                            Dim PaperWidth As Double = 0
                            Dim PaperHeight As Double = 0
                            'Annahme Allplan liefert metrisch genaue Masse!
                            Pla.PaperSize(PaperWidth, PaperHeight)
                            ' Same area calculation as in AllplanPlanLesenV0.
                            str_sql_plan = str_sql_plan & ",[Merkmal03]='" & Format(((PaperWidth / 1000) * (PaperHeight / 1000)) * CDbl(nFak), nFormat) & "'"
                        End If
                    Catch ex As Exception
                    End Try

                    If Not str_sql_plan = "" Then
                        ' This drops the leading comma of the first piece, so the statement reads
                        ' "set [Name]=...,[Bezeichnung]=...".
                        str_sql_plan = Right(str_sql_plan, Len(str_sql_plan) - 1)
                        ' This one UPDATE writes every plan column collected above. It comes after
                        ' the Index table writes, so a failure here still leaves those rows
                        ' changed.
                        SQLWrite(sqlDat, "UPDATE [Plan] set " & str_sql_plan & " where Nr =" & Pla.Number)
                    End If

                    Pla = Nothing
                    Allpl = Nothing

                    bOK = True
                End If
            End If
        Catch ex As Exception
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' The counterpart of AllplanPlanLesenV1: saves what AllplanPlanSpeichernV0 saves, and with
    ''' [SaveEigen] SaveEigen=true first writes [SaveEigen] Wert01 to Wert20 onto the layout's own
    ''' items (Wert n is Item(n-1)) and Size onto the item that [Allplan] Size names, each value
    ''' without its first character, then applies the layout. Scale is only read. True only when
    ''' every step succeeded.
    ''' </summary>
    Public Function AllplanPlanSpeichernV1() As Boolean
        ' An error while writing to the layout returns False right away, so AllplanPlanSpeichernV0
        ' is not run in that case.
        Try
            ' The check is case-insensitive. Any other value, or a missing key, skips the layout
            ' writes, but the V0 save still runs.
            If LCase(iniTMP.WertLesen("SaveEigen", "SaveEigen", "", 1024)) = LCase("true") Then
                Dim AllplanMerkmalAnzahl As Integer = -1
                ' This uses the same Size lookup as the reading function, so a value written here
                ' lands in the item that reading maps to [Size]. A non-numeric value keeps -1, and
                ' all 20 items use Wert keys.
                If IsNumeric(iniPRG.WertLesen("Allplan", "Size", "", 1024)) = True Then
                    AllplanMerkmalAnzahl = CInt(iniPRG.WertLesen("Allplan", "Size", "", 1024))
                End If

                Dim Allpl = New NALLCOMSERVERLib.AllplApplication
                Dim Pla = Allpl.ActiveProject.ActiveLayout
                For i As Integer = 1 To 20
                    ' The key is chosen per item. Example: with Size=5, Item(4) takes [SaveEigen]
                    ' Size, and Wert05 is never read.
                    Dim nTemp As String = iniTMP.WertLesen("SaveEigen", If(i = AllplanMerkmalAnzahl, "Size", "Wert" & Format(i, "00")), "", 1024)
                    ' An empty or missing value leaves the item unchanged. A one-character value
                    ' clears the item, because nothing is left after cutting the first character.
                    If Len(nTemp) >= 1 Then
                        Pla.Item(CUInt(i - 1)) = Right(nTemp, Len(nTemp) - 1)
                    End If
                Next
                ' ApplyAttributes runs once, after all 20 items are set, and only in the SaveEigen
                ' branch.
                Pla.ApplyAttributes()
                Pla = Nothing
                Allpl = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        ' The overall result is V0's result whenever the layout step did not throw, including when
        ' SaveEigen is off.
        Return AllplanPlanSpeichernV0()
    End Function

End Module

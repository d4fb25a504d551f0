' Starts a desktop program whose version comes from this launcher's own file name. It finds the
' program's install location in the registry and checks that the program file and its COM server
' DLL exist. It then points the COM type library registration at that DLL under ten registry paths
' and reads them all back. The program is launched only if every path matches; otherwise a message
' asks for administrator rights and the launcher ends.
Imports syrora.syroRa
Imports System.IO

Module Allgemein

    ''' <summary>
    ''' Entry point that runs all the steps in order. Each failure path shows a message and calls
    ''' End, so nothing later runs.
    ''' </summary>
    Sub Main()
        ' Any runtime error is skipped and the next statement runs. A refused registry write
        ' therefore does not stop the launcher; it only shows up in the readback check below.
        On Error Resume Next

        ' Version checken
        Dim AllVersion As String = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName
        ' Drops the four-character extension and keeps the last four characters as the version.
        ' For example, "C:\Tools\start2023.exe" gives "C:\Tools\start2023" and then "2023". For
        ' "C:\Tools\start.exe" the result is "tart", which is not numeric, so "2022" is used.
        AllVersion = Left(AllVersion, AllVersion.Length - 4)
        AllVersion = Right(AllVersion, 4)
        If IsNumeric(AllVersion) = False Then AllVersion = "2022"

        ' Programmverzeichnis über Registry ermitteln
        Dim REG As New INIRegistry

        Dim InstallDrive As String = REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & AllVersion & ".0\InstallRoot", "ProgramDrive", "")
        Dim InstallPath As String = REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & AllVersion & ".0\InstallRoot", "ProgramPath", "")
#If DEBUG Then
        ' The full path is drive, then path, then a backslash, then the program name stored in the
        ' same key. The COM DLL is expected in that same folder.
        Dim ProgramFile As String = InstallDrive & InstallPath & "\" & REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & AllVersion & ".0\InstallRoot", "ProgramName", "")
        Dim ProgramComDll = InstallDrive & InstallPath & "\" & "NemAll_AllplanComServer10.dll"
#Else

        Dim ProgramFile As String = InstallDrive & InstallPath & "\" & REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & AllVersion & ".0\InstallRoot", "ProgramName", "")
        Dim ProgramComDll = InstallDrive & InstallPath & "\" & "NemAll_AllplanComServer10.dll"
#End If


        ' Both drive and path are needed, because all later file paths are built from them.
        If (InstallDrive.Trim = "" OrElse InstallPath.Trim = "") Then
            MsgBox("No Registry Infos available for '" & AllVersion & "'", MsgBoxStyle.MsgBoxSetForeground, "Info")
            End
        End If

        ' If the stored program name is empty, the path ends in a backslash and this check fails.
        If (IO.File.Exists(ProgramFile) = False) Then
            MsgBox("Program not available:" & vbCrLf & ProgramFile, MsgBoxStyle.MsgBoxSetForeground, "Info")
            End
        End If

        If (IO.File.Exists(ProgramComDll) = False) Then
            MsgBox("Allcom not available:" & vbCrLf & ProgramComDll, MsgBoxStyle.MsgBoxSetForeground, "Info")
            End
        End If

        ' Registry checken
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", ProgramComDll))
        ' Writes the DLL path as the default value of each type library key. Both the win32 and
        ' win64 keys are written, under the plain key and the Wow6432Node key, so 32-bit and
        ' 64-bit lookups resolve to the same DLL.
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", ProgramComDll))
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", ProgramComDll))
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", ProgramComDll))

        ' The same keys are written again through HKEY_LOCAL_MACHINE\SOFTWARE\Classes, which
        ' normally requires administrator rights.
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", ProgramComDll))
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", ProgramComDll))
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", ProgramComDll))
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", ProgramComDll))

        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", ProgramComDll))
        Debug.Print(REG.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", ProgramComDll))

        ' Reads back all ten values and requires each one to equal the DLL path exactly.
        If ((REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") = ProgramComDll) AndAlso
            (REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") = ProgramComDll)) AndAlso
            ((REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") = ProgramComDll) AndAlso
            (REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") = ProgramComDll)) AndAlso
            ((REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") = ProgramComDll) AndAlso
            (REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") = ProgramComDll)) AndAlso
            ((REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") = ProgramComDll) AndAlso
            (REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") = ProgramComDll)) AndAlso
            ((REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") = ProgramComDll) AndAlso
             (REG.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") = ProgramComDll)) Then
        Else
            ' Reached when any readback differs, which usually means the writes above were
            ' refused. On success the empty Then branch falls through to Shell. Shell starts the
            ' quoted program path, so spaces in the path work, and does not wait for it to finish.
            MsgBox("Allcom can not be registered:" & vbCrLf & ProgramComDll & vbCrLf & vbCrLf & "Run Program as Administrator", MsgBoxStyle.MsgBoxSetForeground, "Info")
            End
        End If


        ' Programm starten
        Shell("""" & ProgramFile & """", AppWinStyle.NormalFocus, False)

        End
    End Sub

End Module

' Applies a patch to the NAS admin web pages, but only when the registry reports version "6.3.0".
' It deletes leftover ".old" files, renames the live pages to ".old", writes replacement pages
' from resources embedded in this assembly, and then records the new version. Main fills the two
' module-level collections that drive the delete and rename loops. Each path through Main's Try
' block ends in CleanUp, which re-enables the services, removes the EDUpdater service and then
' either reboots or restarts the services. A failed step calls CleanUp(False) and stops there, and
' nothing done by earlier steps is undone.
Imports System.IO
Imports Microsoft.Win32

Module Module1

    ''' <summary>
    ''' Read once in Main and tested again in Update before the version is rewritten; if the
    ''' registry read fails this stays Nothing, which never equals "6.3.0", so the patch is
    ''' declined.
    ''' </summary>
    Dim SoftwareVersion As String

    ''' <summary>
    ''' Each path ends in a backslash so that file names can be appended directly, e.g.
    ''' WEBROOT_ADMIN_PATH &amp; "users.asp".
    ''' </summary>
    Const WEBROOT_PUBLIC_PATH As String = "C:\GarvoFen\NAS\webroot.public\"
    Const WEBROOT_ADMIN_PATH As String = "C:\GarvoFen\NAS\webroot.admin\"
    Const WEBROOT_ADMIN_LIB_PATH As String = "C:\GarvoFen\NAS\webroot.admin\lib\"
    Const WEBROOT_SHARE_PATH As String = "C:\GarvoFen\NAS\webroot.share\"
    Const EDSETUP_PATH As String = "C:\Windows\EDSetup\"
    Const EZIP_PATH As String = "C:\Program Files\Group Logic\ExtremeZ-IP\"

    ''' <summary>
    ''' Full paths of the eight pages that step 3 renames; they are the same eight targets that step
    ''' 4 rewrites.
    ''' </summary>
    Dim SystemFiles As New Collection
    ''' <summary>
    ''' Folders scanned in step 2; the lib folder is listed on its own because GetFiles does not
    ''' recurse.
    ''' </summary>
    Dim OldFiles As New Collection

    Sub Main()
        SoftwareVersion = GetSoftwareVersion()

        SystemFiles.Add(WEBROOT_ADMIN_LIB_PATH & "shares_lib.asp")
        SystemFiles.Add(WEBROOT_ADMIN_LIB_PATH & "users_lib.asp")
        SystemFiles.Add(WEBROOT_ADMIN_LIB_PATH & "groups_lib.asp")
        SystemFiles.Add(WEBROOT_ADMIN_PATH & "users.asp")
        SystemFiles.Add(WEBROOT_ADMIN_PATH & "shares.asp")
        SystemFiles.Add(WEBROOT_ADMIN_PATH & "groups.asp")
        SystemFiles.Add(WEBROOT_ADMIN_PATH & "translate.asp")
        SystemFiles.Add(WEBROOT_ADMIN_LIB_PATH & "utils_lib.asp")

        OldFiles.Add(WEBROOT_ADMIN_PATH)
        OldFiles.Add(WEBROOT_ADMIN_LIB_PATH)

        Try
            Console.WriteLine("")
            Console.WriteLine("")
            Console.WriteLine("***********************************************************")
            Console.WriteLine("patch fixing domain problems")
            Console.WriteLine("Update process started: " + Now.ToString())
            Console.WriteLine("***********************************************************")
            Console.WriteLine("")

            ' An exact string match; any other version, including a missing value, skips every
            ' file change but still runs CleanUp.
            If SoftwareVersion = "6.3.0" Then
                Update()
            Else
                Console.WriteLine("This update does not apply to this system version!")
                Console.WriteLine("")
                CleanUp(False)
            End If

        Catch ex As Exception
            Console.WriteLine(ex.StackTrace)
            CleanUp(False)
        End Try
    End Sub

    Private Sub Update()
        Dim fi As FileInfo
        Dim fis() As FileInfo

        Console.WriteLine("*** Step 2 - Deleting old files ***")
        ' Removing the ".old" files from an earlier run comes first because FileInfo.MoveTo throws
        ' when the destination already exists, which would abort step 3.
        For Each x As String In OldFiles
            Console.Write("Deleting old files in " & x & "...")
            Try
                Dim diFolder As New DirectoryInfo(x)
                fis = diFolder.GetFiles()
                For Each fi In fis
                    ' EndsWith here is case-sensitive, so a file ending in ".OLD" is kept.
                    If fi.Name.EndsWith(".old") Then
                        fi.Delete()
                    End If
                Next
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Console.WriteLine("")
                ' Aborting here leaves the pages untouched, but CleanUp(False) still removes the
                ' updater service.
                CleanUp(False)
                Exit Sub
            End Try
            Console.Write("OK!" & vbNewLine)
        Next

        Console.WriteLine("")
        Console.WriteLine("*** Step 3 - Renaming in-use files ***")
        For Each x As String In SystemFiles
            Console.Write("Renaming " & x & " to " & x & ".old...")
            Try
                ' A missing page is skipped and still reported "OK!"; any other error aborts, and
                ' pages already renamed stay as ".old" with no live copy.
                fi = New FileInfo(x)
                fi.MoveTo(x & ".old")
            Catch ex As FileNotFoundException
                ' skip file
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Console.WriteLine("")
                CleanUp(False)
                Exit Sub
            End Try
            Console.Write("OK!" & vbNewLine)
        Next

        Console.WriteLine("")
        Console.WriteLine("*** Step 4 - Adding new files ***")
        ' A single Try covers all eight copies, so the first failure leaves earlier pages replaced
        ' and later ones present only as ".old".
        Try
            CopyFile("shares_lib.asp", WEBROOT_ADMIN_LIB_PATH & "shares_lib.asp")
            CopyFile("users_lib.asp", WEBROOT_ADMIN_LIB_PATH & "users_lib.asp")
            CopyFile("groups_lib.asp", WEBROOT_ADMIN_LIB_PATH & "groups_lib.asp")
            CopyFile("utils_lib.asp", WEBROOT_ADMIN_LIB_PATH & "utils_lib.asp")
            CopyFile("translate.asp", WEBROOT_ADMIN_PATH & "translate.asp")
            CopyFile("users.asp", WEBROOT_ADMIN_PATH & "users.asp")
            CopyFile("groups.asp", WEBROOT_ADMIN_PATH & "groups.asp")
            CopyFile("shares.asp", WEBROOT_ADMIN_PATH & "shares.asp")
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Console.WriteLine("")
            CleanUp(False)
            Exit Sub
        End Try
        Console.WriteLine("")

        ' The version and the "modified" string are written verbatim, and only after every copy
        ' has succeeded.
        If SoftwareVersion = "6.3.0" Then
            SetSoftwareVersion("6.3.1", "16:44:55 PM 18/12/2008")
        End If

        ' Only a fully successful update reaches the reboot path.
        CleanUp(True)
    End Sub

    ''' <summary>
    ''' Runs a hidden process and waits up to 2 seconds; standard output is read and printed only if
    ''' the process has exited by then, otherwise nothing is printed and the process keeps running.
    ''' </summary>
    Private Sub RunCommand(ByVal filePath As String, ByVal arguments As String, Optional ByVal redirectOutput As Boolean = True)
        Dim procStartInfo As New ProcessStartInfo(filePath)
        Dim p As Process
        Dim strReader As StreamReader
        Dim results As String

        procStartInfo.Arguments = arguments
        procStartInfo.RedirectStandardOutput = redirectOutput
        procStartInfo.WindowStyle = ProcessWindowStyle.Hidden
        procStartInfo.UseShellExecute = False

        p = Process.Start(procStartInfo)
        strReader = p.StandardOutput

        p.WaitForExit(2000)

        If p.HasExited Then
            results = strReader.ReadToEnd()
            Console.WriteLine(results)
        End If
    End Sub

    ''' <summary>
    ''' Builds the resource name the same way as CopyFile and turns any failure, including a missing
    ''' resource, into a False return instead of an exception.
    ''' </summary>
    Private Function ExtractFile(ByVal sourceFile As String, ByVal destinationFile As String) As Boolean
        Try
            Dim sAssymblyName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
            ' Manifest resource names are the assembly name, a dot and the file name, e.g.
            ' assembly "Patch" and "users.asp" give "Patch.users.asp".
            Dim resStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(sAssymblyName & "." & sourceFile)

            Dim fs As New FileStream(destinationFile, FileMode.Create, FileAccess.ReadWrite)
            Dim s(resStream.Length - 1) As Byte

            resStream.Read(s, 0, s.Length)
            fs.Write(s, 0, s.Length)
            fs.Close()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike ExtractFile, this lets exceptions propagate, so they reach the single Catch in
    ''' Update's step 4.
    ''' </summary>
    Private Sub CopyFile(ByVal embeddedFileName As String, ByVal destinationFilePath As String)
        Dim fs As FileStream
        Dim sAssymblyName As String
        Dim resStream As Stream
        Dim s() As Byte

        Console.Write("Copying " & embeddedFileName & " to " & destinationFilePath & "...")

        sAssymblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        resStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(sAssymblyName & "." & embeddedFileName)

        ' FileMode.Create truncates an existing file, although step 3 has normally already moved
        ' the old page aside.
        fs = New FileStream(destinationFilePath, FileMode.Create, FileAccess.ReadWrite)
        ' The buffer is sized to the whole resource (Length - 1 is the upper bound), and the bytes
        ' are written out in one call.
        ReDim s(resStream.Length - 1)
        resStream.Read(s, 0, s.Length)
        fs.Write(s, 0, s.Length)
        resStream.Close()
        fs.Flush()
        fs.Close()

        Console.Write("OK!" & vbNewLine)
    End Sub

    Private Function GetSoftwareVersion() As String
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GarvoFen\NAS", False) 'Open Key
            ' If the key or value is missing, the exception is caught and the function returns
            ' Nothing, because its result was never assigned.
            GetSoftwareVersion = regKey.GetValue("Version") 'Read current version
            regKey.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Failures are only printed; Update still proceeds to CleanUp(True) and reboots.
    ''' </summary>
    Private Function SetSoftwareVersion(ByVal version As String, ByVal datetime As String)
        Try
            Dim regKey As Microsoft.Win32.RegistryKey
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GarvoFen\NAS", True)
            regKey.SetValue("Version", version)
            regKey.SetValue("modified", datetime)
            regKey.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When reboot is True it reboots the machine; when False it starts the web, FTP and NASLoader
    ''' services instead. The same choice is repeated in the Catch, so the machine is rebooted or
    ''' the services are restarted even when an earlier step throws.
    ''' </summary>
    Private Sub CleanUp(ByVal reboot As Boolean)
        Dim err As String
        Try
            Dim proc As New Process
            Dim strReader As StreamReader
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim results As String

            Console.WriteLine("*** Clean up ***")

            ' Modify registry
            regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\W3SVC", True) 'Open Key
            ' A service Start value of 2 is Windows' automatic start type, so these services come
            ' up again after a reboot.
            regKey.SetValue("Start", 2) ' Set WWW service to AUTO
            regKey.Close()

            regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\MSFtpsvc", True) 'Open Key
            regKey.SetValue("Start", 2) ' Set FTP service to AUTO
            regKey.Close()

            regKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\NASLoader", True) 'Open Key
            regKey.SetValue("Start", 2) ' Set NASLoader service to AUTO
            regKey.Close()

            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GarvoFen\NAS", True) 'Open Key
            regKey.SetValue("exec", "") 'Set as disabled
            regKey.Close()

            ' Uninstall service
            proc.StartInfo.FileName = "c:\GarvoFen\NAS.service\EDUpdater.exe"
            proc.StartInfo.Arguments = "-u"
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.RedirectStandardOutput = True
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            proc.Start()
            ' If the process has not exited within 10 seconds, reading ExitCode throws, which
            ' sends control to the Catch below.
            proc.WaitForExit(10000)
            strReader = proc.StandardOutput
            results = strReader.ReadToEnd()
            ' The uninstall run is treated as successful only when it exits with code 1; any other
            ' code is raised as an error.
            If Not proc.ExitCode = 1 Then
                err = "Failed to uninstall the EDUpdater service!" & vbNewLine
                err = err & "Exit code: " & proc.ExitCode.ToString() & vbNewLine
                err = err & "Output: " & results & vbNewLine
                Throw New Exception(err)
            End If

            ' Stop service
            proc = New Process
            proc.StartInfo.FileName = "net.exe"
            proc.StartInfo.Arguments = "stop EDUpdater"
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.RedirectStandardOutput = True
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            proc.Start()
            proc.WaitForExit(10000)
            ' "net stop" is expected to return 0; any other code throws and falls through to the
            ' Catch.
            If Not proc.ExitCode = 0 Then
                err = "Failed to stop the EDUpdater service!" & vbNewLine
                err = err & "Exit code: " & proc.ExitCode.ToString() & vbNewLine
                err = err & "Output: " & results & vbNewLine
                Throw New Exception(err)
            End If

            strReader.Close()
            proc.Close()

            If reboot Then
                Process.Start("EDShutdown", "-r")
            Else
                Process.Start("net.exe", "start w3svc")
                Process.Start("net.exe", "start MSFtpsvc")
                Process.Start("net.exe", "start NASLoader")
            End If

            Console.WriteLine("OK!")
        Catch ex As Exception
            ' Repeats the reboot-or-restart choice so that the web, FTP and NASLoader services are
            ' not left stopped after a failed clean-up.
            If reboot Then
                Process.Start("EDShutdown", "-r")
            Else
                Process.Start("net.exe", "start w3svc")
                Process.Start("net.exe", "start MSFtpsvc")
                Process.Start("net.exe", "start NASLoader")
            End If

            ' RalvaRia.cmd is removed only on this failure path. A successful run leaves it in
            ' place.
            If File.Exists("C:\GarvoFen\NAS.update\RalvaRia.cmd") Then
                File.Delete("C:\GarvoFen\NAS.update\RalvaRia.cmd")
            End If

            ' The error is printed last, after the services have been restarted or the reboot has
            ' been started.
            Console.WriteLine("Error: " & ex.Message)
        End Try

    End Sub

End Module

Module Module1

    ''' <summary>
    ''' These names go unchanged to net.exe, AddUserToGroup, the key container and dcomperm.
    ''' SetInitialDirectoryPermissions reads its group names from LanviTra instead, which must
    ''' return the same ones.
    ''' </summary>
    Private CLIUSERSGRP As String = "CTSIPC_CliUsers"
    ''' <summary>
    ''' None of the three group fields is assigned anywhere except in its declaration, so every step
    ''' in CustomInstall that names a group sees the same text. The descriptions net.exe stores with
    ''' each group are written at the CreateLocalGroup calls, not here.
    ''' </summary>
    Private ACTORSGRP As String = "CTSIPC_Actors"
    ''' <summary>
    ''' DeleteOrigCTGroups spells these same three names as literals instead of reading the fields,
    ''' so renaming a field does not change which groups that function removes.
    ''' </summary>
    Private ADMINSGRP As String = "CTSIPC_Admins"

    Sub Main()

        ' Names the step being attempted so the Catch can prefix the exception message with it; it
        ' is set once, before the arguments are read.
        Dim sThisSub As String = String.Empty
        Dim sArgs As String()
        Dim sFirstArg As String
        Dim sInputXML As String
        Dim sOutputXML As String

        Try

            sInputXML = String.Empty
            sOutputXML = String.Empty

            sThisSub = "Obtaining command line arguments"
            ' Element 0 holds the program path, so the first switch the user typed is at index 1,
            ' and a run with no switches gives a one-element array.
            sArgs = System.Environment.GetCommandLineArgs()
            ' Both the Nothing case and the empty case become a one-element array holding an empty
            ' string, so the length test below sends them to the usage text instead of indexing
            ' past the end.
            If sArgs Is Nothing Then
                sArgs = New String() {""}
            ElseIf sArgs.Length = 0 Then
                sArgs = New String() {""}
            End If

            ' Fewer than two elements means nothing followed the program path.
            If sArgs.Length < 2 Then
                Call WriteUsage()
                Return
            End If

            'Get first switch
            sFirstArg = sArgs(1).ToUpper().Trim()

            ' The switch was upper-cased and trimmed, so -i, /i, \i and i all match, with or
            ' without surrounding spaces, and any arguments after the first are ignored. For
            ' example, "-? " trims to "-?", matches none of the four forms and falls through to
            ' the usage text.
            If sFirstArg = "-I" Or sFirstArg = "/I" Or sFirstArg = "\I" Or sFirstArg = "I" Then
                Call CustomInstall()
                Return
            Else
                Call WriteUsage()
                Return
            End If

        Catch ex As Exception
            ' CustomInstall handles its own exceptions inside its Try, so what reaches here comes
            ' from the argument handling or from anything thrown outside that Try.
            Console.WriteLine(sThisSub & "; " & ex.Message)
            Return
        End Try

    End Sub

    Private Sub WriteUsage()

        Console.WriteLine("Usage: CTUtils [Option]")
        Console.WriteLine("Options:")
        Console.WriteLine("-i     Perform custom installation actions")
        Console.WriteLine("-?       Print this help message")
        Return

    End Sub

    ''' <summary>
    ''' Performs every installation step in a fixed sequence and logs progress to both the console
    ''' and custominstallactions.log. Failures from GetRootDir, GetRootDataDir and
    ''' UpdateGlobalConfigFile, and any exception raised directly here (from File.Copy, for
    ''' example), jump to the Catch and skip all remaining steps. Failures reported by the other
    ''' helpers are logged and the run carries on. The order matters: folders must exist before
    ''' files are written into them, the COM executables before they are registered, and the groups
    ''' before anything grants them rights.
    ''' </summary>
    Private Sub CustomInstall()

        Dim bStarted As Boolean
        Dim oLogWriter As System.IO.StreamWriter
        Dim sThisSub As String = String.Empty
        Dim bTemp As Boolean
        Dim dtTime As Date
        Dim oGroupList As System.Collections.Generic.List(Of String)
        Dim oUserList As ArrayList
        Dim oIdentity As System.Security.Principal.WindowsIdentity
        Dim sTemp1 As String
        Dim sTemp2 As String
        Dim sTemp3 As String
        Dim sTemp4 As String
        Dim sOutput As String
        Dim sBuiltInUser As String
        Dim sGroupDomain As String
        Dim sAdminsGroup As String
        Dim sRootDir As String
        Dim sRootDataDir As String
        Dim sResourceName As String
        Dim sUser As String
        Dim asTempArray1 As String()
        Dim asTempArray2 As String()

        Try

            sTemp3 = String.Empty
            sOutput = String.Empty
            sTemp2 = String.Empty
            ' Fallback domain and name for the local administrators group. GetAdminsGrpName may
            ' replace them with localized names, and these defaults are put back if that call
            ' fails or reports an error.
            sGroupDomain = "BUILTIN"
            sAdminsGroup = "Administrators"
            ' Collects every account that is added to the three groups and given key container
            ' rights. That means the members of the administrators group, the current user and up
            ' to three built-in service accounts.
            oUserList = New ArrayList()
            sUser = String.Empty
            sTemp4 = String.Empty
            sRootDir = String.Empty
            sRootDataDir = String.Empty
            sResourceName = String.Empty
            ' Reused throughout as the list of destination folders for
            ' ExtractAndCopyEmbeddedResource. It is cleared and refilled before each batch of
            ' resources. Every entry ends with a separator because the extractor appends the
            ' resource name straight onto it.
            oGroupList = New System.Collections.Generic.List(Of String)
            sBuiltInUser = String.Empty
            ' The relative path puts the log in the process's current working directory, and the
            ' writer replaces any earlier log of that name. Output is flushed at many points so
            ' the file shows progress up to the step where a run stopped.
            oLogWriter = New System.IO.StreamWriter("custominstallactions.log")
            ' Marks the writer as open. It is set back to False after each Close so the guard
            ' after the Try does not close the writer a second time.
            bStarted = True

            'We will track any application errors that occur and roll them up in the log file.
            '  This prevents any installer errors when the custom install actions are running.
            '  Errors usually mess up the install experience.

            sThisSub = "Identifying application home directory"
            ' GetRootDir reports failure through its Boolean and error text. That text becomes the
            ' exception message, and the Catch logs it with this step name and skips everything
            ' that follows.
            If Not GetRootDir(sRootDir, sTemp3) Then
                Throw New Exception(sTemp3)
            End If

            'Create custom environmental variable

            sThisSub = "Attempting to set custom environmental variable"
            ' Writes CTSIPC_HOME at machine scope with the root folder, for example C:\A\B when
            ' the executable runs from C:\A\B\Bin. Changing machine-scope variables needs
            ' administrative rights, and if the call throws, the Catch ends the run before any
            ' data folder is made.
            System.Environment.SetEnvironmentVariable("CTSIPC_HOME", sRootDir, EnvironmentVariableTarget.Machine)

            'Create %programdata%\Obvezo directory, and sub-directories

            sThisSub = "Identifying application data directory and creating sub-directories"
            ' Builds the data root path and creates its whole sub-tree. Every later copy,
            ' extraction and permission step expects these folders to exist, so a failure here is
            ' fatal.
            If Not GetRootDataDir(sRootDir, sRootDataDir, sTemp3) Then
                Throw New Exception(sTemp3)
            End If

            'Create a log right here at least showing messages indicating where the root and data directories are

            sOutput = "Root directory is " & sRootDir
            ' Both paths are logged before any file work, so the log records where the run was
            ' pointed even if a later step aborts.
            Console.WriteLine(sOutput)
            oLogWriter.WriteLine(sOutput)

            sOutput = "Data directory is " & sRootDataDir
            Console.WriteLine(sOutput)
            oLogWriter.WriteLine(sOutput)
            ' Flushing here puts the two path lines on disk before the long run of file operations
            ' begins.
            oLogWriter.Flush()

            'Copy CTUninst.exe to \bin

            oGroupList.Clear()
            ' The single destination is the root Bin folder with a trailing separator, for example
            ' C:\A\B\Bin\, because the extractor appends the resource name with no separator of
            ' its own.
            oGroupList.Add(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar)

            sResourceName = "CTUninst.exe"
            ' Writes the uninstaller into Bin and replaces any copy already there, because the
            ' extractor opens each target with FileMode.Create.
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            'Copy CTGlobal.config to \bin

            sResourceName = "CTGlobal.config"
            ' CTGlobal.config has to be in Bin before UpdateGlobalConfigFile runs, because that
            ' function loads it from there. If this extraction failed, the load throws and the run
            ' stops at the next step.
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            'Change the root data directory in the global config file

            sThisSub = "Updating global configuration files"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)

            ' Stores the data root path, without a trailing separator, in CTGlobal.config. A
            ' failure here is fatal because the thrown exception reaches the Catch.
            If Not UpdateGlobalConfigFile(sRootDataDir, sTemp3) Then
                Throw New Exception(sTemp3)
            End If

            'Copy DLLs to the \Development\bin directory, so that the test-related functionality operates

            sThisSub = "Copying assemblies to data directory"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)

            ' Each copy overwrites an existing target. The sources must already be in the root Bin
            ' folder, and the target folders must already exist from GetRootDataDir. A missing
            ' source throws, and the Catch ends the run with "Copying assemblies to data
            ' directory" in the log. LanviTra.dll, CyleRia.dll and CTSHost.dll go to all three
            ' data locations.
            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "LanviTra.dll", _
                    sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "LanviTra.dll", True)

            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CyleRia.dll", _
                    sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CyleRia.dll", True)

            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTSHost.dll", _
                    sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTSHost.dll", True)

            ' TickerOnNewReq.dll is copied only into Development\Bin and not into either Routines
            ' folder.
            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "TickerOnNewReq.dll", _
                    sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "TickerOnNewReq.dll", True)

            'Copy DLLs to the \inst1\Routines directory, so that the tests can be run

            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "LanviTra.dll", _
                   sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar & "LanviTra.dll", True)

            ' Inst1\Routines receives the same assemblies as Development\Bin except
            ' TickerOnNewReq.dll, and Inst2\Routines below receives the identical set.
            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CyleRia.dll", _
                   sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar & "CyleRia.dll", True)

            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTSHost.dll", _
                   sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar & "CTSHost.dll", True)

            'Copy DLLs to the \inst2\Routines directory, so that the tests can be run

            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "LanviTra.dll", _
                   sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar & "LanviTra.dll", True)

            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CyleRia.dll", _
                   sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar & "CyleRia.dll", True)

            System.IO.File.Copy(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTSHost.dll", _
                   sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar & "CTSHost.dll", True)

            'Copy remaining stuff

            sThisSub = "Extracting embedded resources"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)

            'Does this machine use the .NET Framework 64-bit? If so, copy the 64-bit bridge libraries and application files.

            If System.Environment.Is64BitOperatingSystem And Not System.IO.File.Exists(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTMgdBrdg.dll") Then

                ' This block runs only on a 64-bit operating system, and only when CTMgdBrdg.dll
                ' is not yet in Bin, so a later run after a successful extraction skips all four
                ' files. The two COM server executables are written into Bin only here, and
                ' RegisterCOMObj later needs to find them there.
                oGroupList.Clear()
                oGroupList.Add(sRootDir & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar)

                ' All four resources in this block go to the single Bin destination set just
                ' above.
                sResourceName = "CTJBrdg.dll"
                ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

                sResourceName = "CTMgdBrdg.dll"
                ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

                sResourceName = "CTOutProcCOMInst1.exe"
                ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

                sResourceName = "CTOutProcCOMInst2.exe"
                ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            End If

            'Copy the config files
            oGroupList.Clear()
            ' Ten config files go into the data Config folder. UpdateConfigFiles later loads
            ' AuthorRoutines.config and TestRoutines.config from here, so those two must be
            ' extracted for that step to succeed.
            oGroupList.Add(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Config" & System.IO.Path.DirectorySeparatorChar)

            sResourceName = "AuthorRoutines.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "LogicSettings.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ManageEvents.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ManageRoutines.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "MsgPeerSecureSettings.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "MsgPeerSettings.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "PublishRoutines.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ServerSettings.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "SystemSettings.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "TestRoutines.config"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            '  Copy DLL files:

            oGroupList.Clear()
            ' Three destinations, so each DLL resource below is written three times: once into
            ' Development\Bin and once into each instance's Routines folder. If one write fails,
            ' the destinations already written keep their copy and the later ones are skipped for
            ' that resource only.
            oGroupList.Add(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar)
            oGroupList.Add(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar)
            oGroupList.Add(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" & System.IO.Path.DirectorySeparatorChar & "Routines" & System.IO.Path.DirectorySeparatorChar)

            sResourceName = "EmailFile.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "EmailFileAsPDF.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ExportPDF.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "FTPUpload.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "GetDirectoryTreeXML.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ListProcesses.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "LogInputs.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "RenderFile.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "SearchFileContents.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "SearchFileNames.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "TailFile.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ZipAndEmailFile.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ZipAndFTPUpload.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ZipAndRenderFile.dll"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            '  Copy routine source files:

            oGroupList.Clear()
            ' Routine sources go only to Development\Source, so the list now holds a single
            ' folder.
            oGroupList.Add(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "Source" & System.IO.Path.DirectorySeparatorChar)

            sResourceName = "EmailFile.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "EmailFileAsPDF.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ExportPDF.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "FTPUpload.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "GetDirectoryTreeXML.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ListProcesses.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "LogInputs.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "RenderFile.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "SearchFileContents.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "SearchFileNames.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "TailFile.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            ' TickerOnNewReq.txt has a source file here, while its DLL came from the Bin copy
            ' above rather than from a resource.
            sResourceName = "TickerOnNewReq.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ZipAndEmailFile.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ZipAndFTPUpload.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "ZipAndRenderFile.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            '  Copy templates:

            oGroupList.Clear()
            ' Templates, and the default test case after them, each go to one folder that
            ' GetRootDataDir created.
            oGroupList.Add(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "Templates" & System.IO.Path.DirectorySeparatorChar)

            sResourceName = "BasicRoutineRun1.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "BasicServerOp1.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sResourceName = "BasicSessionOp1.txt"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            '  Copy test cases:

            oGroupList.Clear()
            oGroupList.Add(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" & System.IO.Path.DirectorySeparatorChar & "TestCases" & System.IO.Path.DirectorySeparatorChar)

            sResourceName = "Default.xml"
            ExtractAndCopyEmbeddedResource(sResourceName, oGroupList, sTemp3)

            sThisSub = "Registering COM objects"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            'Register COM object

            sTemp3 = String.Empty
            ' Instance 1 means running CTOutProcCOMInst1.exe /regserver from the home Bin folder.
            ' A False result or any error text counts as failure, and either way the run goes on
            ' to the next registration.
            bTemp = RegisterCOMObj(1, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error registering COM object CTOutProcCOMInst1.exe: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            ' Later steps treat a non-empty sTemp3 as a failure, so sTemp2 and sTemp3 must be
            ' emptied after every call. A leftover message would make the next step look failed
            ' even when it succeeded. The line before the first call discards the messages left
            ' by the extraction calls above, which are never logged.
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            ' Instance 2 is registered the same way; RegisterCOMObj treats any number other than 1
            ' as this instance.
            bTemp = RegisterCOMObj(2, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error registering COM object CTOutProcCOMInst2.exe: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Generate environ.bin

            sThisSub = "Creating environ.bin file"

            ' Builds a ten-digit string: the fixed two-digit prefix, then the year, month and day
            ' of the moment 31 days after now, with each part zero-padded.
            dtTime = DateAdd(DateInterval.Day, 31, Now())
            sTemp1 = "09"
            sTemp1 = sTemp1 & dtTime.Year
            ' Month and day values below 10 get a leading zero so each part always has two digits.
            ' For example, a month of 3 is written as 03, while a month of 11 stays 11.
            If dtTime.Month < 10 Then
                sTemp1 = sTemp1 & "0"
            End If
            sTemp1 = sTemp1 & dtTime.Month
            If dtTime.Day < 10 Then
                sTemp1 = sTemp1 & "0"
            End If
            ' With a four-digit year the string has exactly ten characters, which SetEnviron turns
            ' into ten bytes.
            sTemp1 = sTemp1 & dtTime.Day

            ' Failing to write the file is logged but does not stop the run.
            If Not SetEnviron(sTemp1, sTemp3) Then
                sTemp4 = "Error creating environ.bin file; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            ' Only sTemp3 is cleared here, because SetEnviron has no output string.
            sTemp3 = String.Empty

            'Try to create new groups
            sThisSub = "Creating default access groups"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            sThisSub = "Creating default " & CLIUSERSGRP & " group"
            ' The groups are created before any step that names them, since AddUserToGroup, the
            ' key container grants, the folder rules and dcomperm all refer to them. The comment
            ' text is what net.exe stores as the group's description.
            bTemp = CreateLocalGroup(CLIUSERSGRP, "Members may access SIPC COM objects and remoting channels", sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error creating group; " & sTemp3 & "; " & sTemp2
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            sThisSub = "Creating default " & ACTORSGRP & " group"
            ' Same log-and-continue handling for the second group. If it already exists from an
            ' earlier install, net.exe is still run and the result depends only on whether the
            ' process ran.
            bTemp = CreateLocalGroup(ACTORSGRP, "Members may launch SIPC remoting servers, which may act under such accounts", sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error creating group; " & sTemp3 & "; " & sTemp2
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            sThisSub = "Creating default " & ADMINSGRP & " group"
            ' The third group gets the same handling as the first two.
            bTemp = CreateLocalGroup(ADMINSGRP, "Members may configure and administer SIPC remoting servers", sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error creating group; " & sTemp3 & "; " & sTemp2
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'add the existing users to the groups as well
            sThisSub = "Adding existing users to access groups"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            'Need to localize the name of the BUILTIN\Administrators group, since in other languages
            '  the name will be different
            sThisSub = "Getting the localized name of the BUILTIN\Administrators group"
            ' Fills sGroupDomain and sAdminsGroup by reference with the local names. On a False
            ' result or any error text, both are reset to BUILTIN and Administrators, so later
            ' steps always have a name. sAdminsGroup, without its domain, is what later receives
            ' key container, COM access and COM launch rights.
            bTemp = CTCSUtils.AcctHelper.GetAdminsGrpName(sGroupDomain, sAdminsGroup, sTemp3)
            ' Both checks are combined, so an error message with a True result still triggers the
            ' fallback.
            If Not bTemp Or sTemp3.Length > 0 Then
                sGroupDomain = "BUILTIN"
                sAdminsGroup = "Administrators"
            End If
            sTemp3 = String.Empty

            'Get the members of the Administrators group and add them to the new groups
            sThisSub = "Getting the members of the Administrators group"
            ' Adds the members of the administrators group to oUserList. The result and error text
            ' are both discarded, so if the lookup fails the list keeps whatever the call managed
            ' to add, possibly nothing, and the accounts added below are still processed.
            bTemp = LanviTra.Common.GetLocalGroupMembers(sAdminsGroup, oUserList, sTemp3)

            sTemp3 = String.Empty

            'Since no evaluation of users is required, we can just add these users to the groups, and be happy

            'Add the install-time user to the groups

            'We will always add the current user to the group, to ensure proper permissions
            '  (even though in most installations they should already be added because of the 
            '  current user's admin status)

            sThisSub = "Getting the user name of the current user"
            oIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()

            ' ArrayList.Contains compares strings exactly, including case, so the same account
            ' spelled with different case would be added twice. The only effect is repeated grant
            ' calls in the loops below.
            If Not oUserList.Contains(oIdentity.Name) Then
                oUserList.Add(oIdentity.Name)
            End If

            'Get the localized names of the BUITLIN\NETWORK_SERVICE account, the BUILTIN\LOCAL_SERVICE account,
            '  and the BUILTIN\SYSTEM account. Have to do it this way, because the naming of these accounts
            '  is client-based depending on language.
            sThisSub = "Getting the localized names of the built-in users"
            sBuiltInUser = String.Empty

            ' Looks up the localized name of the network service account. An empty result means
            ' the lookup gave nothing and the account is skipped, and a name already in the list
            ' is not added again.
            CTCSUtils.AcctHelper.GetBuiltInUserName("network service", sBuiltInUser, sTemp3)
            If sBuiltInUser.Length > 0 AndAlso Not oUserList.Contains(sBuiltInUser) Then
                oUserList.Add(sBuiltInUser)
            End If
            sBuiltInUser = String.Empty

            ' Same handling for the local service account. sBuiltInUser was emptied first, so a
            ' name left over from the previous lookup cannot be added a second time.
            CTCSUtils.AcctHelper.GetBuiltInUserName("local service", sBuiltInUser, sTemp3)
            If sBuiltInUser.Length > 0 AndAlso Not oUserList.Contains(sBuiltInUser) Then
                oUserList.Add(sBuiltInUser)
            End If
            sBuiltInUser = String.Empty

            ' The local system account is handled like the other two.
            CTCSUtils.AcctHelper.GetBuiltInUserName("local system", sBuiltInUser, sTemp3)
            If sBuiltInUser.Length > 0 AndAlso Not oUserList.Contains(sBuiltInUser) Then
                oUserList.Add(sBuiltInUser)
            End If

            ' Each collected account is added to all three groups. A failure for one account or
            ' group is logged and the loop moves on, so one unresolvable name does not block the
            ' others.
            For Each sUser In oUserList

                'Must hard-code in the localized group name, since we want to add users to the groups, even if the local BUILTIN\Administrators group is
                '  not the Administrators group

                'Add to CTSIPC_CliUsers group

                sThisSub = "Adding " & sUser & " to " & CLIUSERSGRP & " group"
                ' The first argument is passed as an empty string in every AddUserToGroup call
                ' here.
                bTemp = LanviTra.Common.AddUserToGroup(String.Empty, sUser, CLIUSERSGRP, sTemp2, sTemp3)
                If Not bTemp Or sTemp3.Length > 0 Then
                    sTemp4 = "Error adding user to group; " & sTemp3 & "; " & sTemp2
                    Console.WriteLine(sTemp4)
                    oLogWriter.WriteLine(sTemp4)
                    oLogWriter.Flush()
                End If
                sTemp2 = String.Empty
                sTemp3 = String.Empty

                'Add to CTSIPC_Actors group

                sThisSub = "Adding " & sUser & " to " & ACTORSGRP & " group"
                ' ACTORSGRP membership goes to exactly the same accounts as CLIUSERSGRP.
                bTemp = LanviTra.Common.AddUserToGroup(String.Empty, sUser, ACTORSGRP, sTemp2, sTemp3)
                If Not bTemp Or sTemp3.Length > 0 Then
                    sTemp4 = "Error adding user to group; " & sTemp3 & "; " & sTemp2
                    Console.WriteLine(sTemp4)
                    oLogWriter.WriteLine(sTemp4)
                    oLogWriter.Flush()
                End If
                sTemp2 = String.Empty
                sTemp3 = String.Empty

                'Add to CTSIPC_Admins group

                sThisSub = "Adding " & sUser & " to " & ADMINSGRP & " group"
                ' ADMINSGRP comes last, so when every call succeeds each collected account ends up
                ' in all three groups.
                bTemp = LanviTra.Common.AddUserToGroup(String.Empty, sUser, ADMINSGRP, sTemp2, sTemp3)
                If Not bTemp Or sTemp3.Length > 0 Then
                    sTemp4 = "Error adding user to group; " & sTemp3 & "; " & sTemp2
                    Console.WriteLine(sTemp4)
                    oLogWriter.WriteLine(sTemp4)
                    oLogWriter.Flush()
                End If
                sTemp2 = String.Empty
                sTemp3 = String.Empty

            Next

            sThisSub = "Creating the encryption key container"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            ' The key container is created before any rights are granted on it, since the grants
            ' below target it.
            bTemp = LanviTra.Common.CreateKeyContainer(sTemp2, sTemp3)
            ' The output text is printed and logged even when it is empty, which produces a blank
            ' console and log line.
            Console.WriteLine(sTemp2)
            oLogWriter.WriteLine(sTemp2)
            oLogWriter.Flush()
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error creating key container; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give users access permissions on the container. 
            'Must permissions to all members of CTSIPC_Admins, CTSIPC_Actors, and BUILTIN\Administrators groups
            '  (if not same group as CTSIPC_Admins), permissions for the user account executing this code
            sThisSub = "Adding permissions on the encryption key container"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            ' Grants key container rights first to each collected account, then to the localized
            ' administrators group, then to ADMINSGRP and ACTORSGRP as groups. CLIUSERSGRP is not
            ' among the grantees.
            For Each sUser In oUserList
                ' The second argument is passed empty for every grantee, so each name goes over
                ' exactly as it was collected.
                bTemp = LanviTra.Common.AddKeyContainerPermissions(sUser, String.Empty, sTemp2, sTemp3)
                If Not bTemp Or sTemp3.Length > 0 Then
                    sTemp4 = "Error giving permissions on the key container to " & sUser & "; " & sTemp3
                    Console.WriteLine(sTemp4)
                    oLogWriter.WriteLine(sTemp4)
                    oLogWriter.Flush()
                End If
                sTemp2 = String.Empty
                sTemp3 = String.Empty
            Next

            ' The administrators group is granted under the localized name found earlier, or as
            ' Administrators if that lookup failed.
            bTemp = LanviTra.Common.AddKeyContainerPermissions(sAdminsGroup, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error giving permissions on the key container to " & sAdminsGroup & " group; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            ' ADMINSGRP is granted under the same literal name given to net.exe, which ties this
            ' grant to the group created above.
            bTemp = LanviTra.Common.AddKeyContainerPermissions(ADMINSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error giving permissions on the key container to " & ADMINSGRP & " group; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            ' ACTORSGRP is the last group granted, and its failure is logged like the others
            ' without stopping the run.
            bTemp = LanviTra.Common.AddKeyContainerPermissions(ACTORSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error giving permissions on the key container to " & ACTORSGRP & " group; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Register the type libraries for these COM object installers

            sThisSub = "Registering type libraries for COM objects"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            ' Registers CTOutProcCOMInst1.tlb through regtlibv12.exe. This follows the COM server
            ' registration, and failures are logged without stopping the run.
            bTemp = RegisterTypeLib(1, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error registering type library CTOutProcCOMInst1.tlb: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            ' The second type library is registered the same way; RegisterTypeLib treats any value
            ' other than 1 as this library.
            bTemp = RegisterTypeLib(2, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error registering type library CTOutProcCOMInst2.tlb: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Assign local security permissions to main install directory, and sub-directories

            sThisSub = "Setting initial directory permissions"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            ' Adds folder rules for the three groups. The method reads the group names and folders
            ' through LanviTra instead of using the fields and local variables here. If it fails
            ' part-way, the rules already saved on earlier folders stay in place.
            bTemp = SetInitialDirectoryPermissions(sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = "Error setting directory permissions: " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp3 = String.Empty

            'Assign access permissions to the COM objects

            sThisSub = "Setting initial access and launch permissions on the COM objects"
            Console.WriteLine(sThisSub)
            oLogWriter.WriteLine(sThisSub)
            oLogWriter.Flush()

            'Must permissions to all members of CTSIPC_Admins, CTSIPC_Actors, and BUILTIN\Administrators groups
            '  (if not same group as CTSIPC_Admins)

            'Give access to BUILTIN\Administrators (or equivalent group, i.e., Builtin\Administrateurs, depending on locale)
            sThisSub = "Giving access permissions on Instance1 COM object to " & sAdminsGroup & " group"
            ' Sixteen dcomperm calls follow: access rights on instance 1, then on instance 2, then
            ' launch rights on instance 1 and on instance 2. Each set goes to the localized
            ' administrators group and the three CTSIPC groups. The domain argument is empty
            ' throughout, so each name is passed alone in quotes. Failures are logged and the
            ' sequence continues.
            bTemp = SetOutProcAccessPermissions(1, sAdminsGroup, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give access to CTSIPC_Admins
            sThisSub = "Giving access permissions on Instance1 COM object to " & ADMINSGRP & " group"
            ' ADMINSGRP is granted under the same literal name used for net.exe and
            ' AddUserToGroup.
            bTemp = SetOutProcAccessPermissions(1, ADMINSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give access to CTSIPC_Actors
            sThisSub = "Giving access permissions on Instance1 COM object to " & ACTORSGRP & " group"
            ' sThisSub is set before each call, so both the failure line and any exception that
            ' escapes name this exact grant.
            bTemp = SetOutProcAccessPermissions(1, ACTORSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give access to CTSIPC_CliUsers
            sThisSub = "Giving access permissions on Instance1 COM object to " & CLIUSERSGRP & " group"
            ' CLIUSERSGRP completes the four access grants on instance 1. This group gets COM
            ' rights even though it got no key container rights.
            bTemp = SetOutProcAccessPermissions(1, CLIUSERSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give access to BUILTIN\Administrators (or equivalent group, i.e., Builtin\Administrateurs, depending on locale)
            sThisSub = "Giving access permissions on Instance2 COM object to " & sAdminsGroup & " group"
            ' Instance 2 uses its own fixed class identifier inside SetOutProcAccessPermissions,
            ' and the four grants repeat the instance 1 set.
            bTemp = SetOutProcAccessPermissions(2, sAdminsGroup, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give access to CTSIPC_Admins
            sThisSub = "Giving access permissions on Instance2 COM object to " & ADMINSGRP & " group"
            ' As on instance 1, ADMINSGRP is the second of the four access grants.
            bTemp = SetOutProcAccessPermissions(2, ADMINSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give access to CTSIPC_Actors
            sThisSub = "Giving access permissions on Instance2 COM object to " & ACTORSGRP & " group"
            ' ACTORSGRP gets access on instance 2, matching its grant on instance 1.
            bTemp = SetOutProcAccessPermissions(2, ACTORSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give access to CTSIPC_CliUsers
            sThisSub = "Giving access permissions on Instance2 COM object to " & CLIUSERSGRP & " group"
            ' CLIUSERSGRP ends the access grants, and the launch grants start after it.
            bTemp = SetOutProcAccessPermissions(2, CLIUSERSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to BUILTIN\Administrators (or equivalent group, i.e., Builtin\Administrateurs, depending on locale)
            sThisSub = "Giving launch permissions on Instance1 COM object to " & sAdminsGroup & " group"
            ' Launch grants go through SetOutProcLaunchPermissions, which passes dcomperm the -al
            ' switch instead of -aa. The same four names are granted on each server.
            bTemp = SetOutProcLaunchPermissions(1, sAdminsGroup, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to CTSIPC_Admins
            sThisSub = "Giving launch permissions on Instance1 COM object to " & ADMINSGRP & " group"
            ' ADMINSGRP gets launch on instance 1, in the same position as in the access grants.
            bTemp = SetOutProcLaunchPermissions(1, ADMINSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to CTSIPC_Actors
            sThisSub = "Giving launch permissions on Instance1 COM object to " & ACTORSGRP & " group"
            ' ACTORSGRP gets launch on instance 1.
            bTemp = SetOutProcLaunchPermissions(1, ACTORSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to CTSIPC_CliUsers
            sThisSub = "Giving launch permissions on Instance1 COM object to " & CLIUSERSGRP & " group"
            ' CLIUSERSGRP gets launch on instance 1, so every group that can access this server
            ' can also launch it.
            bTemp = SetOutProcLaunchPermissions(1, CLIUSERSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to BUILTIN\Administrators (or equivalent group, i.e., Builtin\Administrateurs, depending on locale)
            sThisSub = "Giving launch permissions on Instance2 COM object to " & sAdminsGroup & " group"
            ' The launch grants on instance 2 mirror those on instance 1, starting with the
            ' localized administrators group.
            bTemp = SetOutProcLaunchPermissions(2, sAdminsGroup, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to CTSIPC_Admins
            sThisSub = "Giving launch permissions on Instance2 COM object to " & ADMINSGRP & " group"
            ' ADMINSGRP gets launch on instance 2.
            bTemp = SetOutProcLaunchPermissions(2, ADMINSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to CTSIPC_Actors
            sThisSub = "Giving launch permissions on Instance2 COM object to " & ACTORSGRP & " group"
            ' ACTORSGRP gets launch on instance 2.
            bTemp = SetOutProcLaunchPermissions(2, ACTORSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Give launch to CTSIPC_CliUsers
            sThisSub = "Giving launch permissions on Instance2 COM object to " & CLIUSERSGRP & " group"
            ' CLIUSERSGRP is the last grant; after it, each of the four names holds both access
            ' and launch on both servers, provided every call succeeded.
            bTemp = SetOutProcLaunchPermissions(2, CLIUSERSGRP, String.Empty, sTemp2, sTemp3)
            If Not bTemp Or sTemp3.Length > 0 Then
                sTemp4 = sThisSub & "; Error setting directory permissions: " & sTemp2 & "; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If
            sTemp2 = String.Empty
            sTemp3 = String.Empty

            'Configure security settings on new configuration files
            '  We do it this way so that the security is maintained across upgrade scenarios

            '  **NOTE: The localized group names must be hard-coded here, since the configurations
            '    are common for all platforms for this application. So the localized names of these
            '    groups must be coded into the config file, so that the .NET code doesn't have to 
            '    check for multiple language scenarios.

            sThisSub = "Updating local config files"
            ' Rewrites the assembly references in AuthorRoutines.config and the Java settings in
            ' TestRoutines.config under the data Config folder. A failure is only logged, and the
            ' install is still reported as complete.
            If Not UpdateConfigFiles(sRootDataDir, sTemp3) Then
                sTemp4 = "Error updating local config files; " & sTemp3
                Console.WriteLine(sTemp4)
                oLogWriter.WriteLine(sTemp4)
                oLogWriter.Flush()
            End If

            ' Reached only when no exception escaped the steps above. Logged failures of
            ' individual steps do not prevent this message.
            Console.WriteLine("Custom Installation Actions Complete")
            oLogWriter.WriteLine("Custom Installation Actions Complete")
            oLogWriter.Close()
            ' Cleared between Close and Dispose so the check after the Try sees the writer as
            ' already closed.
            bStarted = False
            oLogWriter.Dispose()

        Catch ex As Exception
            ' The writer is Nothing only if its constructor failed, for example when the working
            ' directory cannot be written. In that case the error goes to the console only.
            If Not oLogWriter Is Nothing Then
                oLogWriter.WriteLine("ERROR: " & sThisSub & "; " & ex.Message)
                oLogWriter.Close()
                bStarted = False
                oLogWriter.Dispose()
            End If
            ' The console gets the error whether or not the log could be written.
            Console.WriteLine("ERROR: " & sThisSub & "; " & ex.Message)
        End Try

        ' Closes the writer only if it is still marked open after the Try. Both the normal path
        ' and the Catch clear the flag after closing.
        If bStarted Then
            oLogWriter.Close()
            oLogWriter.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Creates a local group by running net.exe hidden, for example: localgroup "CTSIPC_Admins"
    ''' /ADD /COMMENT:"Members may configure ...". It returns True once the process has exited,
    ''' without reading the exit code, and passes back whatever net.exe wrote to standard output. An
    ''' empty or Nothing name, an unknown net.exe path or a failure to start returns False with the
    ''' step name and message in sErrors. sErrors is written only on failure.
    ''' </summary>
    Private Function CreateLocalGroup(ByVal sGroup As String, ByVal sComment As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty
        Dim sNetExeFilePath As String
        Dim sTemp1 As String
        Dim poStart As System.Diagnostics.ProcessStartInfo
        Dim poMyProc As System.Diagnostics.Process

        Try

            sOutput = String.Empty
            sTemp1 = String.Empty

            ' Nothing is turned into an empty string so a single length test rejects both.
            If sGroup Is Nothing Then sGroup = String.Empty
            If sGroup.Length = 0 Then
                Throw New Exception("Please provide a group name")
            End If

            'Need full path to net.exe

            sThisSub = "Getting location of net.exe"
            ' GetNetEXEPath returns the full path and puts any explanation into sTemp1. An empty
            ' or Nothing path becomes an exception whose message includes that explanation.
            sNetExeFilePath = LanviTra.Common.GetNetEXEPath(sTemp1)
            If sNetExeFilePath Is Nothing Then sNetExeFilePath = String.Empty
            If sNetExeFilePath.Length = 0 Then
                Throw New Exception("Unable to determine location of net.exe: " & sTemp1)
            End If

            ' The group name and the comment are each wrapped in double quotes (Chr(34)) so that
            ' names or descriptions containing spaces reach net.exe as single arguments.
            sThisSub = "Starting new process to create local group via net.exe"
            'Create the process info object
            poStart = New System.Diagnostics.ProcessStartInfo()
            'Hide the pop-up window
            poStart.CreateNoWindow = True
            'No shell is used to start this process
            poStart.UseShellExecute = False
            'Set the executable
            poStart.FileName = sNetExeFilePath
            'Set the parameters
            poStart.Arguments = "localgroup " & Chr(34) & sGroup & Chr(34) & " /ADD /COMMENT:" & Chr(34) & sComment & Chr(34)
            'We want to redirect output to our process
            poStart.RedirectStandardOutput = True
            'Start the process
            poMyProc = System.Diagnostics.Process.Start(poStart)
            'All is well if we get this far.
            poMyProc.WaitForExit()
            ' Standard output is read after the process has exited. Standard error is not
            ' redirected, so anything net.exe writes there is not captured.
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the three CTSIPC groups by running net localgroup with /delete once per group. Each
    ''' run's output replaces the previous one in sOutput, so on return it holds only the last
    ''' command's output. An exception at any step skips the remaining deletions and returns False
    ''' with the step name in sErrors.
    ''' </summary>
    Private Function DeleteOrigCTGroups(ByRef sOutput As String, ByRef sErrors As String) As Boolean

        'This function is just for testing purposes
        Dim sThisSub As String = String.Empty

        Try

            sOutput = String.Empty
            Dim sNetExePath As String = String.Empty
            Dim sNetExeFilePath As String
            sThisSub = "Getting location of net.exe"
            ' sNetExePath receives the lookup's explanatory text, not a path, and is used only in
            ' the exception message.
            sNetExeFilePath = LanviTra.Common.GetNetEXEPath(sNetExePath)
            If sNetExeFilePath Is Nothing Then sNetExeFilePath = String.Empty
            If sNetExeFilePath.Length = 0 Then
                Throw New Exception("Unable to determine location of net.exe: " & sNetExePath)
            End If

            'Create the process info object
            Dim poStart As New System.Diagnostics.ProcessStartInfo()
            'Hide the pop-up window
            poStart.CreateNoWindow = True
            'No shell is used to start this process
            poStart.UseShellExecute = False
            'Set the executable
            poStart.FileName = sNetExeFilePath
            'We want to redirect output to our process
            poStart.RedirectStandardOutput = True

            ' The same start info is reused for all three deletions; only Arguments changes before
            ' each start.
            sThisSub = "Starting new process to delete CTSIPC_CliUsers group via net.exe"
            poStart.Arguments = "localgroup " & Chr(34) & "CTSIPC_CliUsers" & Chr(34) & " /delete"

            'Start the process
            Dim poMyProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(poStart)
            poMyProc.WaitForExit()
            ' The code waits for this deletion to finish before starting the next, so the three
            ' commands run one after another.
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            'Start the process
            sThisSub = "Starting new process to delete CTSIPC_Actors group via net.exe"
            ' The second group is deleted with the same quoting as the first.
            poStart.Arguments = "localgroup " & Chr(34) & "CTSIPC_Actors" & Chr(34) & " /delete"
            poMyProc = System.Diagnostics.Process.Start(poStart)
            poMyProc.WaitForExit()
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            'Start the process
            sThisSub = "Starting new process to delete CTSIPC_Admins group via net.exe"
            poStart.Arguments = "localgroup " & Chr(34) & "CTSIPC_Admins" & Chr(34) & " /delete"
            poMyProc = System.Diagnostics.Process.Start(poStart)
            poMyProc.WaitForExit()
            ' After this line sOutput holds only the CTSIPC_Admins deletion output.
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the full path to regtlibv12.exe in the folder returned by
    ''' LanviTra.Common.GetDotNetHome, adding a separator when the folder lacks one. For example,
    ''' C:\X becomes C:\X\regtlibv12.exe, and C:\X\ gives the same result. On failure it returns an
    ''' empty string and writes the step name and message to sErrors, and RegisterTypeLib turns that
    ''' empty result into an exception.
    ''' </summary>
    Private Function GetRegTlbEXEPath(ByRef sErrors As String) As String

        Dim sThisSub As String = String.Empty
        ' Assigning to the function name sets the value returned if the body exits without an
        ' explicit Return.
        GetRegTlbEXEPath = String.Empty

        Try

            Dim sTempPath As String = String.Empty
            Dim sDotNetPath As String
            sThisSub = "Getting home directory for .NET Framework"
            sDotNetPath = LanviTra.Common.GetDotNetHome(sTempPath)
            If sDotNetPath Is Nothing Then sDotNetPath = String.Empty
            If sDotNetPath.Length = 0 Then
                Throw New Exception("Unable to determine home directory for .NET Framework: " & sTempPath)
            End If
            If Not sDotNetPath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sDotNetPath = sDotNetPath & System.IO.Path.DirectorySeparatorChar
            End If
            GetRegTlbEXEPath = sDotNetPath & "regtlibv12.exe"

            Return GetRegTlbEXEPath

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Registers one of the two COM servers' type libraries by running regtlibv12.exe hidden with
    ''' the .tlb file name as its only argument. iInstance 1 selects CTOutProcCOMInst1.tlb, and any
    ''' other value selects the second library. It returns True once the tool has exited, with the
    ''' tool's standard output in sOutput, and False with the step name in sErrors if the tool
    ''' cannot be found or started.
    ''' </summary>
    Private Function RegisterTypeLib(ByVal iInstance As Int32, ByRef sOutput As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty

        Try

            sOutput = String.Empty
            Dim sTempPath As String = String.Empty
            Dim sRegTlbExePath As String

            'Get .NET Framework directory

            sThisSub = "Getting location of regtlibv12.exe"
            ' sTempPath carries the lookup's error text into the exception message when no path
            ' comes back.
            sRegTlbExePath = GetRegTlbEXEPath(sTempPath)
            If sRegTlbExePath Is Nothing Then sRegTlbExePath = String.Empty
            If sRegTlbExePath.Length = 0 Then
                Throw New Exception("Unable to determine location of regtlibv12.exe: " & sTempPath)
            End If

            'Create the process info object

            sThisSub = "Starting new process to register type library via regtlibv12.exe"
            Dim poStart As New System.Diagnostics.ProcessStartInfo()
            'Hide the pop-up window
            poStart.CreateNoWindow = True
            'No shell is used to start this process
            poStart.UseShellExecute = False
            'Set the executable
            poStart.FileName = sRegTlbExePath
            'Set the parameters
            If iInstance = 1 Then
                ' The file name has no folder, and WorkingDirectory is left empty, so the tool
                ' resolves it against this process's current directory, which the child inherits.
                poStart.Arguments = "CTOutProcCOMInst1.tlb"
            Else
                ' Any instance number other than 1, including 0 or 3, lands here.
                poStart.Arguments = "CTOutProcCOMInst2.tlb"
            End If
            'We want to redirect output to our process
            poStart.RedirectStandardOutput = True
            ' The process runs hidden and without the shell, which is what allows its standard
            ' output to be redirected.
            Dim poMyProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(poStart)
            poMyProc.WaitForExit()
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds allow rules for the three groups to the install root, its Bin folder and a set of
    ''' folders under the data root, saving each folder's rules before moving to the next. The
    ''' admins group gets full control on both roots. The actors group gets read and execute on Bin,
    ''' Config and both Routines folders, and Modify on the state, log and queue folders. The client
    ''' users group gets read on Bin and Config and Modify on those same state, log and queue
    ''' folders. Every rule is ObjectInherit with InheritOnly, so it grants nothing on the folder
    ''' itself and applies to the files beneath it.
    ''' </summary>
    Private Function SetInitialDirectoryPermissions(ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty
        Dim oDirInfo As System.IO.DirectoryInfo
        Dim oDirSecurity As System.Security.AccessControl.DirectorySecurity
        Dim sTempCliUsersGrp As String
        Dim sTempActorsGrp As String
        Dim sTempAdminsGrp As String
        Dim sTempPath As String = String.Empty
        Dim sTempSubDirPath As String = String.Empty
        Dim sTempRootDataDir As String = String.Empty
        Dim sRootDir As String

        Try

            ' Group names come from LanviTra, not from the CLIUSERSGRP, ACTORSGRP and ADMINSGRP
            ' fields, so they have to name the groups CustomInstall creates. An empty name stops
            ' the method before any ACL changes. A name that does not map to an account raises an
            ' exception while the rule is added or saved, ending the method at that directory.
            sThisSub = "Getting Client Users group name from registry"
            sTempCliUsersGrp = LanviTra.Common.GetCTSIPCCliUsersGroup(sTempPath)
            If sTempCliUsersGrp.Length = 0 Then
                Throw New Exception("Unable to obtain group name from registry")
            End If

            sThisSub = "Getting Actors group name from registry"
            sTempActorsGrp = LanviTra.Common.GetCTSIPCActorsGroup(sTempPath)
            If sTempActorsGrp.Length = 0 Then
                Throw New Exception("Unable to obtain group name from registry")
            End If

            sThisSub = "Getting Admins group name from registry"
            sTempAdminsGrp = LanviTra.Common.GetCTSIPCAdminsGroup(sTempPath)
            If sTempAdminsGrp.Length = 0 Then
                Throw New Exception("Unable to obtain group name from registry")
            End If

            sThisSub = "Getting application root directory name from registry"
            ' Unlike RegisterCOMObj, this method judges success by a non-empty return value, not
            ' by error text in sTempPath.
            sRootDir = LanviTra.Common.GetCTSIPCHome(sTempPath)
            If sRootDir.Length = 0 Then
                Throw New Exception("Unable to obtain directory name from registry")
            End If

            ' The data root path is not checked. An empty value makes the DirectoryInfo
            ' constructor throw after the root folder's rule has already been saved. It must name
            ' the folder CustomInstall created, or GetAccessControl fails on sub-folders that were
            ' never made.
            sTempRootDataDir = LanviTra.Common.GetRootDataDirectory(sTempPath)

            sThisSub = "Giving full permissions on application directory to " & sTempAdminsGrp
            ' GetAccessControl returns the folder's current rules, so the new rule is added on top
            ' and nothing already there is removed.
            oDirInfo = New System.IO.DirectoryInfo(sRootDir)
            oDirSecurity = oDirInfo.GetAccessControl()
            ' AddAccessRule merges a rule into any existing allow rule for the same identity with
            ' the same inheritance and propagation flags, so running the install again does not
            ' pile up duplicate entries.
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempAdminsGrp, System.Security.AccessControl.FileSystemRights.FullControl, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            ' Nothing changes on disk until this call saves the modified rules. Each folder is
            ' saved separately, so an exception later on leaves earlier folders already changed.
            oDirInfo.SetAccessControl(oDirSecurity)

            sThisSub = "Giving full permissions on application data directory to " & sTempAdminsGrp
            ' The data root gets the same inheritable full-control rule for the admins group as
            ' the install root.
            oDirInfo = New System.IO.DirectoryInfo(sTempRootDataDir)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempAdminsGrp, System.Security.AccessControl.FileSystemRights.FullControl, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            'Assign local security permissions to sub-directories

            If Not sRootDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                ' A trailing separator is added so sub-folder names can be appended directly; for
                ' example, C:\A\B becomes C:\A\B\ and then C:\A\B\Bin.
                sRootDir = sRootDir & System.IO.Path.DirectorySeparatorChar
            End If

            ' The same normalisation is applied to the data root, whichever form the lookup
            ' returned.
            If Not sTempRootDataDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sTempRootDataDir = sTempRootDataDir & System.IO.Path.DirectorySeparatorChar
            End If

            '\bin directory for \
            sTempSubDirPath = sRootDir & "Bin"
            ' The step text names both the folder and the group, so a failure reported from the
            ' Catch shows exactly which folder stopped the method.
            sThisSub = "Giving read and execute permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            ' The separate rules added here merge into one entry. ReadAndExecute already contains
            ' ReadData, Read and ExecuteFile, so the combined grant equals ReadAndExecute.
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadAndExecute, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\Config directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "Config"
            ' The data Config folder gets the same read and execute set for the actors group as
            ' Bin.
            sThisSub = "Giving read and execute permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadAndExecute, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inst1\Routines directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "Inst1" & System.IO.Path.DirectorySeparatorChar & "Routines"
            ' Both instance Routines folders get the same read and execute set, which covers the
            ' assemblies copied into them earlier.
            sThisSub = "Giving read and execute permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadAndExecute, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inst2\Routines directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "Inst2" & System.IO.Path.DirectorySeparatorChar & "Routines"
            sThisSub = "Giving read and execute permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadAndExecute, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ExecuteFile, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inst1\ServerState for root data directory
            sTempSubDirPath = sTempRootDataDir & "Inst1" & System.IO.Path.DirectorySeparatorChar & "ServerState"
            ' The ServerState folders get write access for the actors group. Modify already
            ' includes read, write and delete, so the merged entry is Modify plus
            ' DeleteSubdirectoriesAndFiles.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Delete, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inst2\ServerState for root data directory
            sTempSubDirPath = sTempRootDataDir & "Inst2" & System.IO.Path.DirectorySeparatorChar & "ServerState"
            ' Inst2\ServerState gets exactly the actors set given to Inst1\ServerState.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Delete, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\Bin directory for \
            sTempSubDirPath = sRootDir & "Bin"
            ' The client users group gets read only on Bin: ReadData and Read merge to Read, and
            ' no ExecuteFile is granted.
            sThisSub = "Giving read permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\Config directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "Config"
            ' Config is likewise read-only for client users.
            sThisSub = "Giving read permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inst1\ServerState for root data directory
            sTempSubDirPath = sTempRootDataDir & "Inst1" & System.IO.Path.DirectorySeparatorChar & "ServerState"
            ' Client users get Modify on the ServerState folders, without the
            ' DeleteSubdirectoriesAndFiles right the actors group receives there.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inst2\ServerState for root data directory
            sTempSubDirPath = sTempRootDataDir & "Inst2" & System.IO.Path.DirectorySeparatorChar & "ServerState"
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\Log directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "Log"
            ' Log, msgpeerlog, tickerlog, inq and outq each get Modify first for the actors group
            ' and then, in a second save, for the client users group. Neither group gets
            ' DeleteSubdirectoriesAndFiles on these folders.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\Log directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "Log"
            ' The second pass on Log re-reads the rules saved just above, so the actors entry
            ' stays and the client users entry is added next to it.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\msgpeerlog directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "msgpeerlog"
            ' msgpeerlog comes from GetRootDataDir. If it were missing, GetAccessControl would
            ' throw and every folder after it would be left unchanged.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\msgpeerlog directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "msgpeerlog"
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\tickerlog directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "tickerlog"
            ' tickerlog is handled exactly like msgpeerlog, one save per group.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\tickerlog directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "tickerlog"
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inq directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "inq"
            ' GetRootDataDir creates inq as the parent of inq\chat and the other queue folders.
            ' Because the rules are inheritable, files in those sub-folders receive them as well.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\inq directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "inq"
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\outq directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "outq"
            ' outq exists because GetRootDataDir builds outq\reqack and its sibling folders
            ' beneath it.
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempActorsGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempActorsGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            '\outq directory for root data directory
            sTempSubDirPath = sTempRootDataDir & "outq"
            sThisSub = "Giving read and write permissions on " & sTempSubDirPath & " sub-directory to " & sTempCliUsersGrp
            oDirInfo = New System.IO.DirectoryInfo(sTempSubDirPath)
            oDirSecurity = oDirInfo.GetAccessControl()
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Read, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.ReadData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Modify, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.Write, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.WriteData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule( _
                sTempCliUsersGrp, System.Security.AccessControl.FileSystemRights.AppendData, _
                System.Security.AccessControl.InheritanceFlags.ObjectInherit, _
                System.Security.AccessControl.PropagationFlags.InheritOnly, _
                System.Security.AccessControl.AccessControlType.Allow))
            oDirInfo.SetAccessControl(oDirSecurity)

            ' Reached only after every folder's rules have been saved.
            Return True

        Catch ex As Exception
            ' sThisSub names the folder and group being handled when the exception occurred.
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Grants COM access rights on one of the two out-of-process servers by running dcomperm.exe
    ''' hidden. The arguments are -aa, the server's fixed class identifier, set, the quoted account
    ''' name and permit. Only instance numbers 1 and 2 are accepted. It returns True once the tool
    ''' has exited, with the tool's standard output in sOutput. A missing name, an unknown tool
    ''' path, a bad instance number or a failure to start returns False with the step name in
    ''' sErrors.
    ''' </summary>
    Private Function SetOutProcAccessPermissions(ByVal iInstance As Int32, ByVal sUser As String, ByVal sDomain As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty
        ' sOutput is cleared before the Try, so the caller sees empty output even when an early
        ' check fails.
        sOutput = String.Empty
        Dim sTempPath As String = String.Empty
        Dim sDCOMPermPath As String
        Dim poStart As System.Diagnostics.ProcessStartInfo
        Dim sTemp As String

        Try

            If sUser Is Nothing Then sUser = String.Empty
            If sDomain Is Nothing Then sDomain = String.Empty
            If sUser.Length = 0 Then
                Throw New Exception("Please provide a user or group name")
            End If

            sThisSub = "Getting location of dcomperm.exe"
            ' sTempPath receives the lookup's explanation, which is used only in the exception
            ' message.
            sDCOMPermPath = LanviTra.Common.GetDCOMPermEXEPath(sTempPath)
            If sDCOMPermPath Is Nothing Then sDCOMPermPath = String.Empty
            If sDCOMPermPath.Length = 0 Then
                Throw New Exception("Unable to determine location of dcomperm.exe: " & sTempPath)
            End If

            'Get the CLSID of the COM object
            If iInstance = 1 Then
                sTemp = "{BD8E7C02-E2B3-430B-8AB8-88237BCBC731}"
            ElseIf iInstance = 2 Then
                sTemp = "{0D16E1BE-E141-47C0-9AFE-D4221BF76CE8}"
            Else
                ' Any value other than 1 or 2 is rejected before a process starts. RegisterCOMObj
                ' and RegisterTypeLib instead treat every value other than 1 as the second
                ' instance.
                Throw New Exception("Invalid instance number specified")
            End If

            sThisSub = "Starting new process to set access permission via dcomperm.exe"
            'Create the process info object
            poStart = New System.Diagnostics.ProcessStartInfo()
            'Hide the pop-up window
            poStart.CreateNoWindow = True
            'No shell is used to start this process
            poStart.UseShellExecute = False
            'Set the executable
            poStart.FileName = sDCOMPermPath
            'Set the parameters
            If sDomain.Length > 0 Then
                ' The domain is joined with the platform separator, a backslash on Windows, giving
                ' for example "DOMAIN\CTSIPC_Admins" in quotes.
                poStart.Arguments = "-aa " & sTemp & " set " & Chr(34) & sDomain & System.IO.Path.DirectorySeparatorChar & sUser & Chr(34) & " permit"
            Else
                ' Without a domain only the quoted name is passed, which is how every
                ' CustomInstall call arrives here.
                poStart.Arguments = "-aa " & sTemp & " set " & Chr(34) & sUser & Chr(34) & " permit"
            End If
            'We want to redirect output to our process
            poStart.RedirectStandardOutput = True
            'Start the process
            Dim poMyProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(poStart)

            'All is well if we get this far.
            poMyProc.WaitForExit()
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            ' Reached whenever the tool started and exited, whatever it printed.
            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works the same way as SetOutProcAccessPermissions, except that dcomperm.exe receives -al, so
    ''' the grant targets the server's launch permissions. Inputs, accepted instance numbers and the
    ''' rules for True and False are the same.
    ''' </summary>
    Private Function SetOutProcLaunchPermissions(ByVal iInstance As Int32, ByVal sUser As String, ByVal sDomain As String, ByRef sOutput As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty
        sOutput = String.Empty
        Dim sTempPath As String = String.Empty
        Dim sDCOMPermPath As String
        Dim poStart As System.Diagnostics.ProcessStartInfo
        Dim sTemp As String

        Try

            If sUser Is Nothing Then sUser = String.Empty
            If sDomain Is Nothing Then sDomain = String.Empty
            If sUser.Length = 0 Then
                Throw New Exception("Please provide a user or group name")
            End If

            sThisSub = "Getting location of dcomperm.exe"
            sDCOMPermPath = LanviTra.Common.GetDCOMPermEXEPath(sTempPath)
            If sDCOMPermPath Is Nothing Then sDCOMPermPath = String.Empty
            If sDCOMPermPath.Length = 0 Then
                Throw New Exception("Unable to determine location of dcomperm.exe: " & sTempPath)
            End If

            'Get the CLSID of the COM object
            If iInstance = 1 Then
                sTemp = "{BD8E7C02-E2B3-430B-8AB8-88237BCBC731}"
            ElseIf iInstance = 2 Then
                sTemp = "{0D16E1BE-E141-47C0-9AFE-D4221BF76CE8}"
            Else
                Throw New Exception("Invalid instance number specified")
            End If

            sThisSub = "Starting new process to set access permission via dcomperm.exe"
            'Create the process info object
            poStart = New System.Diagnostics.ProcessStartInfo()
            'Hide the pop-up window
            poStart.CreateNoWindow = True
            'No shell is used to start this process
            poStart.UseShellExecute = False
            'Set the executable
            poStart.FileName = sDCOMPermPath
            'Set the parameters
            If sDomain.Length > 0 Then
                ' The argument differs from the access version only in its leading switch.
                poStart.Arguments = "-al " & sTemp & " set " & Chr(34) & sDomain & System.IO.Path.DirectorySeparatorChar & sUser & Chr(34) & " permit"
            Else
                poStart.Arguments = "-al " & sTemp & " set " & Chr(34) & sUser & Chr(34) & " permit"
            End If
            'We want to redirect output to our process
            poStart.RedirectStandardOutput = True
            'Start the process
            Dim poMyProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(poStart)

            'All is well if we get this far.
            poMyProc.WaitForExit()
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Registers one COM server by running its own executable from the home Bin folder with
    ''' /regserver, hidden, and waiting for it to exit. iInstance 1 selects CTOutProcCOMInst1.exe
    ''' and any other value selects CTOutProcCOMInst2.exe. The home folder comes from
    ''' LanviTra.Common.GetCTSIPCHome. True means the executable ran to exit, and its standard
    ''' output comes back in sOutput.
    ''' </summary>
    Private Function RegisterCOMObj(ByVal iInstance As Int32, ByRef sOutput As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty

        Try

            sOutput = String.Empty
            Dim sTempHome As String
            Dim sTempPath As String = String.Empty
            Dim sTemp As String = String.Empty

            'Get the CTSIPC_Home registry value

            sThisSub = "Getting CTSIPC_HOME registry value"
            ' Failure is signalled by non-empty error text, not by an empty path. If the lookup
            ' returns an empty path with no error, the path below becomes \Bin\..., which is
            ' rooted on the current drive.
            sTempHome = LanviTra.Common.GetCTSIPCHome(sTempPath)
            If sTempPath.Length > 0 Then
                Throw New Exception(sTempPath)
            End If
            ' For example, a home of C:\A\B becomes C:\A\B\, giving
            ' C:\A\B\Bin\CTOutProcCOMInst1.exe for instance 1.
            If Not sTempHome.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sTempHome = sTempHome & System.IO.Path.DirectorySeparatorChar
            End If

            'The full path to the instance COM object
            sTemp = sTempHome & "Bin" & System.IO.Path.DirectorySeparatorChar
            If iInstance = 1 Then
                sTemp = sTemp & "CTOutProcCOMInst1.exe"
            Else
                sTemp = sTemp & "CTOutProcCOMInst2.exe"
            End If

            sThisSub = "Starting new process to register COM object"
            'Create the process info object
            Dim poStart As New System.Diagnostics.ProcessStartInfo()
            'Hide the pop-up window
            poStart.CreateNoWindow = True
            'No shell is used to start this process
            poStart.UseShellExecute = False
            'Set the executable
            poStart.FileName = sTemp
            'Set the parameters
            poStart.Arguments = "/regserver"
            'We want to redirect output to our process
            poStart.RedirectStandardOutput = True
            'Start the process
            Dim poMyProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(poStart)

            'All is well if we get this far.
            poMyProc.WaitForExit()
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            ' Reached once the server executable has exited; its exit code is not read.
            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The counterpart of RegisterCOMObj. It builds the same executable path from the same home
    ''' lookup and instance rule but passes /unregserver. Its result, output and error handling
    ''' match RegisterCOMObj.
    ''' </summary>
    Private Function UnRegisterCOMObj(ByVal iInstance As Int32, ByRef sOutput As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty

        Try

            sOutput = String.Empty
            Dim sTempHome As String
            Dim sTempPath As String = String.Empty
            Dim sTemp As String = String.Empty

            'Get the CTSIPC_Home registry value

            sThisSub = "Getting CTSIPC_HOME registry value"
            ' As in RegisterCOMObj, only the error text decides whether the home lookup failed.
            sTempHome = LanviTra.Common.GetCTSIPCHome(sTempPath)
            If sTempPath.Length > 0 Then
                Throw New Exception(sTempPath)
            End If
            If Not sTempHome.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sTempHome = sTempHome & System.IO.Path.DirectorySeparatorChar
            End If

            'The full path to the instance COM object
            sTemp = sTempHome & "Bin" & System.IO.Path.DirectorySeparatorChar
            If iInstance = 1 Then
                sTemp = sTemp & "CTOutProcCOMInst1.exe"
            Else
                sTemp = sTemp & "CTOutProcCOMInst2.exe"
            End If

            sThisSub = "Starting new process to unregister COM object"
            'Create the process info object
            Dim poStart As New System.Diagnostics.ProcessStartInfo()
            'Hide the pop-up window
            poStart.CreateNoWindow = True
            'No shell is used to start this process
            poStart.UseShellExecute = False
            'Set the executable
            poStart.FileName = sTemp
            'Set the parameters
            poStart.Arguments = "/unregserver"
            'We want to redirect output to our process
            poStart.RedirectStandardOutput = True
            'Start the process
            Dim poMyProc As System.Diagnostics.Process = System.Diagnostics.Process.Start(poStart)

            'All is well if we get this far.
            poMyProc.WaitForExit()
            sOutput = poMyProc.StandardOutput.ReadToEnd()

            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes environ.bin into the home Bin folder with one byte per character of sVal. Each byte
    ''' is that character's digit value plus ten times its position. With the ten-digit string from
    ''' CustomInstall, the bytes range from 0 up to at most 99. Every character must parse as an
    ''' integer, and anything else throws; the open file is then closed and the method returns False
    ''' with the step name in sErrors. An existing file is replaced.
    ''' </summary>
    Private Function SetEnviron(ByVal sVal As String, ByRef sErrors As String) As Boolean

        Dim bEnvironFileCreationStarted As Boolean
        Dim oXmlFile As System.IO.FileStream
        Dim sThisSub As String = String.Empty

        'Produces a binary file with some content, as an environment file

        Try

            Dim sTempHome As String
            Dim sTempPath As String = String.Empty
            'Get the CTSIPC_Home registry value
            sThisSub = "Getting CTSIPC_HOME registry value"
            ' As in RegisterCOMObj, the home lookup counts as failed only when it returns error
            ' text.
            sTempHome = LanviTra.Common.GetCTSIPCHome(sTempPath)
            If sTempPath.Length > 0 Then
                Throw New Exception(sTempPath)
            End If
            If Not sTempHome.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sTempHome = sTempHome & System.IO.Path.DirectorySeparatorChar
            End If

            Dim abCurrContent As Byte()
            sThisSub = "Getting bytes from string"
            abCurrContent = System.Text.Encoding.Unicode.GetBytes(sVal)

            sThisSub = "Opening file for writing"
            ' FileMode.Create truncates an existing environ.bin, so a rerun leaves only the new
            ' content.
            oXmlFile = New System.IO.FileStream( _
                (sTempHome & "Bin" & System.IO.Path.DirectorySeparatorChar & "environ.bin"), _
                System.IO.FileMode.Create)
            ' Set right after the stream opens so the Catch knows there is a stream to close.
            ' Before this point oXmlFile has not been assigned.
            bEnvironFileCreationStarted = True
            Dim iLoopCnt As Int32 = 0

            sThisSub = "Writing to file"
            While iLoopCnt < sVal.Length
                ' Worked example: positions 0 and 1 hold 0 and 9, giving bytes 0 and 19. A month
                ' of 03 at positions 6 and 7 gives 60 and 73, and a day of 07 at positions 8 and 9
                ' gives 80 and 87.
                oXmlFile.WriteByte(System.Convert.ToInt32(sVal.Substring(iLoopCnt, 1)) + (iLoopCnt * 10))
                iLoopCnt = iLoopCnt + 1
            End While
            oXmlFile.Close()
            ' Cleared before Dispose so the Catch does not close the stream again if Dispose
            ' throws.
            bEnvironFileCreationStarted = False
            oXmlFile.Dispose()

            Return True

        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            ' Close and Dispose have their own Try so an error while closing cannot replace the
            ' message already stored in sErrors.
            If bEnvironFileCreationStarted Then
                Try
                    oXmlFile.Close()
                    oXmlFile.Dispose()
                Catch ex2 As Exception
                End Try
            End If
            ' A partly written file can remain after a failure, since nothing here deletes it.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Derives the install root as the parent of the folder that holds this executable. For
    ''' example, an executable in C:\A\B\Bin gives C:\A\B with no trailing separator, and the other
    ''' steps then use C:\A\B\Bin. Any exception returns False with only its message in sErrors.
    ''' </summary>
    Private Function GetRootDir(ByRef sRootDir As String, ByRef sErrors As String) As Boolean

        Try

            ' Cleared first so a failure never hands back a path from an earlier call.
            sRootDir = String.Empty

            Dim sDataDir As String
            Dim iCnt1 As Int32

            'Identify data and root directories
            sDataDir = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
            ' Location is a plain path, so this strip of a "file:" prefix finds nothing to do.
            If sDataDir.ToLower().StartsWith("file:") Then
                'Strip off "file:///" portion
                iCnt1 = 5
                While iCnt1 < sDataDir.Length
                    If LanviTra.Common.StringIsAlphaChars(sDataDir.Substring(iCnt1, 1)) Then
                        sDataDir = sDataDir.Substring(iCnt1, sDataDir.Length - iCnt1)
                        Exit While
                    End If
                    iCnt1 = iCnt1 + 1
                End While
            End If

            ' GetDirectoryName returns a trailing separator only for a drive root such as C:\.
            ' Stripping it leaves C:, which contains no separator, so the Substring below gets -1
            ' and throws, and the method returns False.
            If sDataDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sDataDir = sDataDir.Substring(0, sDataDir.Length - 1)
            End If

            'Root directory will be parent of data directory
            iCnt1 = sDataDir.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            ' An executable one level below a drive root, such as in C:\Bin, yields C: as the
            ' root, with no separator.
            sRootDir = sDataDir.Substring(0, iCnt1)

            Return True

        Catch ex As Exception
            ' The message carries no step name; CustomInstall adds its own when it rethrows.
            sErrors = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Computes the data root as the machine-wide application data folder plus a fixed folder name,
    ''' then creates the folder tree that the rest of the install writes into. If the special-folder
    ''' lookup throws or returns an empty string, it falls back to a ProgramData folder at the root
    ''' of sRootDir's drive. Each folder is created only if it is missing, so reruns leave existing
    ''' folders and their contents alone. The returned path has no trailing separator.
    ''' </summary>
    Private Function GetRootDataDir(ByVal sRootDir As String, ByRef sRootDataDir As String, ByRef sErrors As String) As Boolean

        Try

            sRootDataDir = String.Empty
            Dim sDataDir As String = String.Empty
            Dim sTemp2 As String = String.Empty

            Try
                ' Any exception from the lookup is swallowed, which leaves sDataDir empty so the
                ' fallback below is used.
                sDataDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Catch ex As Exception
                'Ignore - older OS probably
            End Try

            'In the case of older Windows OS, just set directory based on root dir path of the platform
            If sDataDir.Length = 0 Then
                ' For example, a root of C:\A\B has the path root C:\, so the fallback data folder
                ' is C:\ProgramData.
                sTemp2 = System.IO.Path.GetPathRoot(sRootDir)
                If Not sTemp2.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                    sTemp2 = sTemp2 & System.IO.Path.DirectorySeparatorChar
                End If
                sDataDir = sTemp2 & "ProgramData"
            End If

            ' Adding the separator here means the fixed folder name can be appended directly.
            If Not sDataDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sDataDir = sDataDir & System.IO.Path.DirectorySeparatorChar
            End If

            ' No separator is added after this name, so the checks below and every caller insert
            ' one themselves.
            sRootDataDir = sDataDir & "Obvezo"

            'Do we need to create the directory?
            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Config") Then
                ' CreateDirectory also creates any missing parent folders, so this first call
                ' creates the data root as well.
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Config")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "Bin") Then
                ' Development\Bin receives the copied and extracted assemblies; Source, Templates,
                ' TestCases and TestResults below sit next to it.
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "Bin")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "Source") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "Source")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "Templates") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "Templates")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "TestCases") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "TestCases")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "TestResults") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Development" _
                    & System.IO.Path.DirectorySeparatorChar & "TestResults")
            End If

            ' All the queue folders under inq are made here, and inq itself is created along with
            ' the first of them.
            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "chat") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "chat")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "chat_chunk") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "chat_chunk")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "req") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "req")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "req_chunk") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "req_chunk")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqarch") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqarch")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqdup") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqdup")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqerr") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqerr")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqtimeout") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "inq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqtimeout")
            End If

            ' Each instance gets Routines, ServerState and five App1 sub-folders, and Inst2
            ' repeats the Inst1 set exactly.
            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "Routines") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "Routines")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "ac") Then
                ' If they are missing, this one call creates ServerState\App1 along with ac.
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "ac")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "cleanup") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "cleanup")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "dtr") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "dtr")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "Log") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "Log")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "nac") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "nac")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "sessionq") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst1" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "sessionq")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "Routines") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "Routines")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "ac") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "ac")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "cleanup") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "cleanup")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "dtr") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "dtr")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "Log") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "Log")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "nac") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "nac")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "sessionq") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Inst2" _
                    & System.IO.Path.DirectorySeparatorChar & "ServerState" _
                    & System.IO.Path.DirectorySeparatorChar & "App1" _
                    & System.IO.Path.DirectorySeparatorChar & "sessionq")
            End If

            ' Log, msgpeerlog and tickerlog at the data root, together with the outq folders, must
            ' exist because SetInitialDirectoryPermissions reads their rules and fails on a
            ' missing folder.
            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Log") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "Log")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "msgpeerlog") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "msgpeerlog")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqack") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "reqack")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resp") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resp")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resp_chunk") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resp_chunk")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resparch") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resparch")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resptimeout") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "outq" _
                    & System.IO.Path.DirectorySeparatorChar & "resptimeout")
            End If

            If Not System.IO.Directory.Exists(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "tickerlog") Then
                System.IO.Directory.CreateDirectory(sRootDataDir & System.IO.Path.DirectorySeparatorChar & "tickerlog")
            End If

            ' Reached only when every folder exists. Any creation failure returns False with its
            ' message, and CustomInstall then stops.
            Return True

        Catch ex As Exception
            sErrors = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads one resource embedded in this assembly, named CTUtils. followed by the file name, into
    ''' memory once, then writes it into each folder in oDestList. Each target path is the folder
    ''' text followed directly by the file name, and targets are created or overwritten. A missing
    ''' resource or any failed write returns False with the resource name and message in sErrors.
    ''' Destinations written before the failure keep their new copy.
    ''' </summary>
    Private Function ExtractAndCopyEmbeddedResource(ByVal sResourceName As String, ByVal oDestList As System.Collections.Generic.List(Of String), ByRef sErrors As String) As Boolean

        Dim sDest As String

        Try

            sDest = String.Empty

            Dim oAssembly As System.Reflection.Assembly
            oAssembly = System.Reflection.Assembly.GetExecutingAssembly()

            ' If no resource has that name the stream is Nothing, and the first member access on
            ' it throws, so the Catch reports the missing resource. Both streams are typed Object
            ' and are used through late binding.
            Using oResourceStream As Object = oAssembly.GetManifestResourceStream("CTUtils." & sResourceName)
                ' VB array bounds are upper indexes, so this buffer has Length + 1 elements, and
                ' only the first Length bytes are written out.
                Dim abCurrContent As Byte() = New Byte(oResourceStream.Length) {}
                oResourceStream.Read(abCurrContent, 0, Convert.ToInt32(oResourceStream.Length))
                For Each sDest In oDestList
                    ' For example, a folder of C:\A\B\Bin\ and the name CTUninst.exe give
                    ' C:\A\B\Bin\CTUninst.exe. Without the trailing separator the result would be
                    ' C:\A\B\BinCTUninst.exe, a file in the parent folder.
                    Using oXmlFile As Object = New System.IO.FileStream(sDest & sResourceName, System.IO.FileMode.Create)
                        oXmlFile.Write(abCurrContent, 0, Convert.ToInt32(oResourceStream.Length))
                    End Using
                Next
            End Using

            Return True

        Catch ex As Exception
            ' The resource name leads the message because callers do not pass the name along with
            ' the error text.
            sErrors = "Error extracting and copying " & sResourceName & "; " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads CTGlobal.config from the home Bin folder, sets the text of the CogDataHome element
    ''' under Configuration to the data root path, and saves it back in place. The home folder comes
    ''' from LanviTra.Common.GetCTSIPCHome rather than from CustomInstall's own root path, so both
    ''' must name the same folder. A missing file, a missing element or a failed save returns False
    ''' with the message.
    ''' </summary>
    Private Function UpdateGlobalConfigFile(ByVal sRootDataDir As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty

        Try

            Dim oXmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            ' Setting XmlResolver to Nothing stops the document from fetching external DTDs or
            ' entities while it loads.
            oXmlDoc.XmlResolver = Nothing
            Dim sTempPath As String = String.Empty
            Dim sTempHome As String

            'Load the XML file

            'Get CTSIPC_Home value

            sThisSub = "Getting CTSIPC_HOME registry value"
            ' Only the error text decides failure, the same convention RegisterCOMObj uses.
            sTempHome = LanviTra.Common.GetCTSIPCHome(sTempPath)
            If sTempPath.Length > 0 Then
                Throw New Exception(sTempPath)
            End If
            If Not sTempHome.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sTempHome = sTempHome & System.IO.Path.DirectorySeparatorChar
            End If

            oXmlDoc.Load(sTempHome & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTGlobal.config")

            ' The XPath // prefix finds a Configuration element at any depth. If none has a
            ' CogDataHome child, SelectSingleNode returns Nothing and setting InnerText throws.
            oXmlDoc.SelectSingleNode("//Configuration/CogDataHome").InnerText = sRootDataDir

            'Save the XML file
            oXmlDoc.Save(sTempHome & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTGlobal.config")

            Return True

        Catch ex As Exception
            sErrors = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites two config files in the data Config folder. In AuthorRoutines.config, each
    ''' Reference element whose text is exactly one of three assembly names is replaced with that
    ''' assembly's full path in Development\Bin. In TestRoutines.config, JavaCmdLine is rebuilt from
    ''' the home folder, and JavaHomeDir is also set when a Java home is found, with a save after
    ''' each change. Any exception returns False with its message, and changes already saved stay.
    ''' </summary>
    Private Function UpdateConfigFiles(ByVal sRootDataDir As String, ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty
        Dim oNode As System.Xml.XmlNode
        Dim oNodeList As System.Xml.XmlNodeList
        Dim oXmlDoc As System.Xml.XmlDocument
        Dim sTempPath As String
        Dim sJavaPath As String
        Dim sActualJavaPath As String

        Try

            oXmlDoc = New System.Xml.XmlDocument()
            oXmlDoc.XmlResolver = Nothing
            sTempPath = String.Empty
            sJavaPath = String.Empty

            'Get CTSIPC_Home value

            sThisSub = "Getting CTSIPC_HOME registry value"
            ' sActualJavaPath receives the home folder from GetCTSIPCHome, and only the error text
            ' decides whether that lookup failed.
            sActualJavaPath = LanviTra.Common.GetCTSIPCHome(sTempPath)
            If sTempPath.Length > 0 Then
                Throw New Exception(sTempPath)
            End If
            If Not sActualJavaPath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                sActualJavaPath = sActualJavaPath & System.IO.Path.DirectorySeparatorChar
            End If

            'Load the XML file

            If Not sRootDataDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                ' sRootDataDir is passed ByVal, so adding the separator here does not change
                ' CustomInstall's copy.
                sRootDataDir = sRootDataDir & System.IO.Path.DirectorySeparatorChar
            End If

            oXmlDoc.Load(sRootDataDir & "Config" & System.IO.Path.DirectorySeparatorChar & "AuthorRoutines.config")

            ' GetElementsByTagName matches Reference elements at any depth in the document.
            oNodeList = oXmlDoc.GetElementsByTagName("Reference")
            For Each oNode In oNodeList
                ' The match is exact and case-sensitive on the whole element text, and only these
                ' three names are rewritten. For example, LanviTra.dll becomes
                ' C:\ProgramData\<folder>\Development\Bin\LanviTra.dll. "Bin" and the "bin" used
                ' when copying are the same folder on the case-insensitive Windows file system.
                If oNode.InnerText = "LanviTra.dll" Then
                    oNode.InnerText = sRootDataDir & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "LanviTra.dll"
                ElseIf oNode.InnerText = "CTSHost.dll" Then
                    oNode.InnerText = sRootDataDir & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CTSHost.dll"
                ElseIf oNode.InnerText = "CyleRia.dll" Then
                    oNode.InnerText = sRootDataDir & "Development" & System.IO.Path.DirectorySeparatorChar & "Bin" & System.IO.Path.DirectorySeparatorChar & "CyleRia.dll"
                End If
            Next

            ' Saved before the next file is loaded, because loading into the same XmlDocument
            ' replaces its contents.
            oXmlDoc.Save(sRootDataDir & "Config" & System.IO.Path.DirectorySeparatorChar & "AuthorRoutines.config")

            oXmlDoc.Load(sRootDataDir & "Config" & System.IO.Path.DirectorySeparatorChar & "TestRoutines.config")

            'Update the Java command in the config file.
            oXmlDoc.SelectSingleNode("//Java/JavaCmdLine").InnerText = "-Djava.library.path=" & Chr(34) & sActualJavaPath & "Bin" _
                & Chr(34) & " -cp " & Chr(34) & ".;%CLASSPATH%;" & sActualJavaPath & "Bin" & System.IO.Path.DirectorySeparatorChar _
                & "CTJObjects.jar" & Chr(34)
            ' Example with a home of C:\A\: the text becomes -Djava.library.path="C:\A\Bin" -cp
            ' ".;%CLASSPATH%;C:\A\Bin\CTJObjects.jar". %CLASSPATH% is written literally and not
            ' expanded here. This save happens whether or not a Java home is found.
            oXmlDoc.Save(sRootDataDir & "Config" & System.IO.Path.DirectorySeparatorChar & "TestRoutines.config")

            'Update the java home directory if it is present in the registry
            sJavaPath = LanviTra.Common.GetJavaHome(sTempPath)
            ' JavaHomeDir changes only when GetJavaHome returns a non-empty path; otherwise the
            ' element keeps the value from the embedded file.
            If sJavaPath.Length > 0 Then
                ' A TestRoutines.config with no JavaHomeDir element makes this line throw, after
                ' the command line has already been saved.
                oXmlDoc.SelectSingleNode("//Java/JavaHomeDir").InnerText = sJavaPath
            End If

            ' This is the second save of the same file; when no Java home was found it rewrites
            ' the content saved just above.
            oXmlDoc.Save(sRootDataDir & "Config" & System.IO.Path.DirectorySeparatorChar & "TestRoutines.config")

            Return True

        Catch ex As Exception
            sErrors = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks for a service by a fixed name, compared case-insensitively against the ServiceName of
    ''' every installed service, and asks the service manager to start it if it is found and not
    ''' running. Start returns without waiting for the service to reach the running state. A missing
    ''' service counts as success, and any exception returns False with the step name. The
    ''' controller held in oService at the end is disposed in Finally.
    ''' </summary>
    Private Function StartServiceIfStopped(ByRef sErrors As String) As Boolean

        Dim sThisSub As String = String.Empty
        Dim oService As ServiceProcess.ServiceController = Nothing
        Dim bFound As Boolean
        Dim aoServices() As ServiceProcess.ServiceController

        Try

            sThisSub = "Ensuring that HomeWeb service exists"
            'Does the service exist?
            aoServices = ServiceProcess.ServiceController.GetServices()
            For Each oService In aoServices
                ' ToUpper on both sides makes the comparison case-insensitive, and a match ends
                ' the loop early.
                If oService.ServiceName.ToUpper = "Obvezo HomeWeb Service".ToUpper Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                'Start the service if necessary
                sThisSub = "Creating ServiceController instance for HomeWeb Service"
                oService = New ServiceProcess.ServiceController("Obvezo HomeWeb Service")
                sThisSub = "Checking status of HomeWeb Service"
                ' Any status other than Running, including a pending start or a pause, leads to a
                ' Start call.
                If oService.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    sThisSub = "Starting HomeWeb Service"
                    oService.Start()
                End If
            End If
            ' True covers both the not-found case and the case where a start was requested.
            Return True
        Catch ex As Exception
            sErrors = sThisSub & "; " & ex.Message
            Return False
        Finally
            ' Errors from Dispose are ignored so they cannot replace the method's result.
            Try
                If Not oService Is Nothing Then
                    oService.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try

    End Function

End Module

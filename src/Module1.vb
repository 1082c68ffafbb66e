' Walks a directory tree on a mapped drive and writes its folders, files, explicit access rules
' and parent links as semicolon-separated quoted key:value lines into five text files. Main reads
' sixteen positional command-line arguments, opens the five writers in append mode, starts the
' recursive getFolders at the start directory, then closes the writers and prints timings and
' counters. getFolders identifies each folder and file by server name, volume serial number and
' file index read through kernel32. It records owner and rules as SIDs, scans the folder's files
' and then recurses into subfolders in parallel. All recursion levels share the same writers, each
' guarded by SyncLock, and the module-level counters, which are updated with Interlocked.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.IO.Path
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Collections
Imports System.Collections.Generic


Module Module1
    Private Const MOVEFILE_REPLACE_EXISTING = &H1
    Private Const FILE_ATTRIBUTE_TEMPORARY = &H100
    Private Const FILE_ATTRIBUTE_NORMAL = &H80
    Private Const FILE_BEGIN = 0
    Private Const FILE_SHARE_READ = &H1
    Private Const FILE_SHARE_WRITE = &H2
    Private Const CREATE_NEW = 1
    Private Const OPEN_EXISTING = 3
    Private Const OPEN_ALWAYS = 4
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE = &H40000000
    Private Const FILE_FLAG_NO_BUFFERING = &H20000000
    ''' <summary>
    ''' Required for CreateFile to open a directory rather than a file; every directory handle
    ''' opened in getFolders passes this flag.
    ''' </summary>
    Private Const FILE_FLAG_BACKUP_SEMANTICS = &H2000000
    ''' <summary>
    ''' CreateFile reports failure by returning a handle of -1; the callers keep the handle in a
    ''' Long and compare it against this value before using it.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE = -1


    Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure


    ''' <summary>
    ''' Filled by GetFileInformationByHandle; the volume serial number together with the high and
    ''' low file index identify a file or directory on its volume, and getFolders builds every
    ''' uniqueid from exactly these three fields.
    ''' </summary>
    Structure BY_HANDLE_FILE_INFORMATION
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim dwVolumeSerialNumber As Integer
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim nNumberOfLinks As Integer
        Dim nFileIndexHigh As Integer
        Dim nFileIndexLow As Integer
    End Structure

    ''' <summary>
    ''' Fills lpFileInformation for a handle that must come from CreateFile and be closed with
    ''' CloseHandle afterwards, which each caller does right after reading.
    ''' </summary>
    Declare Auto Function GetFileInformationByHandle Lib "kernel32" (ByVal FileHandle As IntPtr, ByRef lpFileInformation As BY_HANDLE_FILE_INFORMATION) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    ''' <summary>
    ''' The Unicode alias calls CreateFileW, which accepts the \\?\ long-path prefix that Main puts
    ''' in front of the start directory and drive.
    ''' </summary>
    Private Declare Unicode Function CreateFile Lib "kernel32" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr

    ''' <summary>
    ''' These four counters are shared by all parallel getFolders calls and are only changed through
    ''' Interlocked.Increment, so concurrent updates from different threads are not lost.
    ''' </summary>
    Private filecount As Integer = 0 'this variable carries the count of the scanned files
    Private dircount As Integer = 0 'this variable carries the count of the scanned directories'
    Private direrr As Integer = 0 'this variable carries the count of directory errors
    Private fileerr As Integer = 0 'this variable carries the count of file errors'
    Private testcountfolder As Integer = 0
    Private testcountfile As Integer = 0

    ''' <summary>
    ''' Only the getfolders function is handled; any other first argument prints the banner and the
    ''' start line and then ends without scanning.
    ''' </summary>
    Sub Main()
        'this function starts the scanner.

        Dim starttime As Date = DateTime.Now()

        Console.WriteLine("-------------------")
        console.writeline("rightsscanner.exe ")
        console.writeline("(Version 1.1) Copyright by Sample Vendor Ltd")
        console.writeline("All rights reserved. Author: Jane Doe")
        console.writeline("This programm is NOT free. It is a component of the Examplesuite NTFS Connector.")
        console.writeline("Please have a look at the EULA of the Examplesuite Product.")
        Console.WriteLine("-------------------")

        ' Raises the thread pool ceiling because getFolders nests Parallel.ForEach loops, up to
        ' ten subfolders at each level, and each level holds its thread until all of its children
        ' have finished.
        Threading.ThreadPool.SetMaxThreads(1000, 1000)

        Dim functionname, servername, outputfilefolder, outputfileacl, outputfilefiles, outputfilefolderrelations, outputfiledisktofolder, startdirectory, drive, serverstring, serverstringreplace, scanfolder, scanfiles, loglevel As String 'These strings carry the parameters given to the sub main

        ' My.Application.CommandLineArgs excludes the program name, so index 0 is the function
        ' name; with no arguments functionname is empty and nothing is scanned.
        functionname = If(My.Application.CommandLineArgs.Count > 0, My.Application.CommandLineArgs(0), "") '(0) carries the functionname'
        console.writeline("(Rightsscanner) Starting Rightsscanner with function: " + functionname)
        ' The comparison is case-sensitive, so only the exact lowercase word getfolders starts a
        ' scan.
        If functionname.Equals("getfolders") Then

            ' Fewer than sixteen arguments prints the usage text and exits; arguments beyond index
            ' 15 are ignored.
            If My.Application.CommandLineArgs.Count < 16 Then

                Console.WriteLine("(Rightsscanner) usage: rightsscanner.exe getfolders servername startdirectory drive serverstring outputfilefolder outputfilefolderrelations outputfilefiles outputfileacl outputdisktofolder scanfolder scanfiles loglevel excludepath excludesids directorydepth")
                Console.WriteLine("(Rightsscanner) -------------------")
                Console.WriteLine("(Rightsscanner) Parameter function                   : functionname (getfolders/getacls)")
                Console.WriteLine("(Rightsscanner) Parameter servername                 : servername")
                Console.WriteLine("(Rightsscanner) Parameter startdirectory              : directorypath to start scanning from p.E. c:\Windows")
                Console.WriteLine("(Rightsscanner) Parameter drive                      : mapped Drive p.E. E:\")
                Console.WriteLine("(Rightsscanner) Parameter serverstring               : serverstring replaces the drive string in the path of folders or files e.g. c:\ --> \\SERVER\c$")
                Console.WriteLine("(Rightsscanner) Parameter outputfilefolder           : Path and Filename of the outputfile for folder structure. p.E. c:\Output.xml")
                Console.WriteLine("(Rightsscanner) Parameter outputfilefolderrelations  : Path and Filename of the outputfile for folder relation structure. p.E. c:\Output.xml")
                Console.WriteLine("(Rightsscanner) Parameter outputfilefiles            : Path and Filename of the outputfile for file structure. p.E. c:\Output.xml")
                Console.WriteLine("(Rightsscanner) Parameter outputfileacl              : Path and Filename of the outputfile for acl structure. p.E. c:\Output.xml")
                Console.WriteLine("(Rightsscanner) Parameter outputdisktofolder         : Path and Filename of the outputfile for disk to folder structure. p.E. c:\Output.xml")
                Console.WriteLine("(Rightsscanner) Parameter scanfolder                 : default = only folder without inherited ACLs, all=every folder, false=no folder will be scanned")
                Console.WriteLine("(Rightsscanner) Parameter scanfiles                  : default = only files without inherited ACLs, all=every file, false=no file will be scanned")
                Console.WriteLine("(Rightsscanner) Parameter loglevel                   : Level of output on the console (info/trace/debug)")
                Console.WriteLine("(Rightsscanner) Parameter excludepath                : semicolon separated list of folders (c:\test1;c:\test2)")
                Console.WriteLine("(Rightsscanner) Parameter excludesids                : semicolon separated list of sids (S-1-23-345;S-1-23-567)")
                Console.WriteLine("(Rightsscanner) Parameter directorydepth             : Integer Value - how deep should be scanned")

            Else

                servername = My.Application.CommandLineArgs(1) '(1) carries the servername'

                startdirectory = My.Application.CommandLineArgs(2) '(2) carries the start directory'
                startdirectory = "\\?\" + startdirectory ' Here, \\?\ is added to the start directory in order to scan longer path names without interruption.
                drive = My.Application.CommandLineArgs(3) '(3) carries the drive'
                drive = "\\?\" + drive ' Here, \\?\ is added to the drive in order to scan longer path names without interruption.
                serverstring = My.Application.CommandLineArgs(4) '(4) carries the servername for the windows filesystem'
                ' The added backslash lets getFolders swap the drive prefix for the share path:
                ' drive E:\ becomes \\?\E:\, and with serverstring \\SRV\share the path
                ' \\?\E:\Data turns into \\SRV\share\Data.
                serverstringreplace = serverstring + "\" '(4.1) carries the servername for the operating system filesystem replace'

                outputfilefolder = My.Application.CommandLineArgs(5) '(5) carries the outputfile for folder structure'
                outputfilefolderrelations = My.Application.CommandLineArgs(6) '(6) carries the outputfile for folder relations'
                outputfilefiles = My.Application.CommandLineArgs(7) '(7) carries the outputfile for file structure'
                outputfileacl = My.Application.CommandLineArgs(8) '(8) carries the outputfile for acl structure'
                outputfiledisktofolder = My.Application.CommandLineArgs(9) '(9) carries the outputfile for disk to folder structure'

                scanfolder = My.Application.CommandLineArgs(10) '(10) carries the setting whether folders should be scanned'
                scanfiles = My.Application.CommandLineArgs(11) ' carries the setting whether files should be scanned'

                loglevel = My.Application.CommandLineArgs(12) ' carries the loglevel for the console output'

                Dim excludepath As String = My.Application.CommandLineArgs(13) ' carries the excludepaths as semicolon separated list'
                Dim excludesids As String = My.Application.CommandLineArgs(14) ' carries the exludesids as semicolon separated list'
                Dim directorydepth As String = My.Application.CommandLineArgs(15) ' carries the maximum directory depth to be scannned

                Console.WriteLine("(Rightsscanner) Running scan with following parameters:")
                Console.WriteLine("(Rightsscanner) servername                       : " + servername)
                Console.WriteLine("(Rightsscanner) startdirectory                   : " + startdirectory)
                Console.WriteLine("(Rightsscanner) drive                            : " + drive)
                Console.WriteLine("(Rightsscanner) serverstring                     : " + serverstring)
                Console.WriteLine("(Rightsscanner) scanfolder                       : " + scanfolder)
                Console.WriteLine("(Rightsscanner) scanfiles                        : " + scanfiles)
                Console.WriteLine("(Rightsscanner) outputfilefolder                 : " + outputfilefolder)
                Console.WriteLine("(Rightsscanner) outputfilefolderrelations        : " + outputfilefolderrelations)
                Console.WriteLine("(Rightsscanner) outputfilefiles                  : " + outputfilefiles)
                Console.WriteLine("(Rightsscanner) outputfileacl                    : " + outputfileacl)
                Console.WriteLine("(Rightsscanner) outputfiledisktofolder           : " + outputfiledisktofolder)
                Console.WriteLine("(Rightsscanner) loglevel                         : " + loglevel)
                Console.WriteLine("(Rightsscanner) function                         : " + functionname)
                Console.WriteLine("(Rightsscanner) excludepath                      : " + excludepath)
                Console.WriteLine("(Rightsscanner) excludesids                      : " + excludesids)
                Console.WriteLine("(Rightsscanner) directorydepth                   : " + directorydepth)

                ' Each writer is opened with append set to True, so running again against the same
                ' output paths adds lines after the earlier run's lines instead of replacing them;
                ' all five are shared by every recursive call and closed only after the whole tree
                ' is done.
                Dim outputfilestreamfolder As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(outputfilefolder, True)
                Dim outputfilestreamfolderrelations As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(outputfilefolderrelations, True)
                Dim outputfilestreamfiles As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(outputfilefiles, True)
                Dim outputfilestreamacl As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(outputfileacl, True)
                Dim outputfilestreamdisktofolder As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(outputfiledisktofolder, True)
                Dim filehashset As New System.Collections.Hashtable

                console.writeline("(Rightsscanner) Starting function getFolders...")

                ' Empty entries, such as from a trailing semicolon or an empty argument, produce
                ' empty strings that getFolders skips.
                Dim excludeparray() As String = excludepath.Split(";"c) ' Here we split the list of excludepaths into an array
                ' rootdirectory True marks the start folder, so it takes its name from
                ' serverstring and gets a disk-to-folder line instead of a parent relation; the
                ' depth starts at 0, and CType turns the depth text into an Integer where 0 means
                ' no limit.
                getFolders(True, servername, startdirectory, drive, serverstring, serverstringreplace, outputfilestreamfolder, outputfilestreamfolderrelations, outputfilestreamfiles, outputfilestreamacl, outputfilestreamdisktofolder, scanfolder, scanfiles, loglevel, excludeparray, CType(directorydepth, Integer), 0) 'here, the getFolders Function is called
                outputfilestreamfolder.Close()
                outputfilestreamfolderrelations.Close()
                outputfilestreamacl.Close()
                outputfilestreamfiles.Close()
                outputfilestreamdisktofolder.Close()
                Dim endtime As Date = DateTime.Now()
                Dim durationtime As Integer
                durationtime = DateDiff(DateInterval.Second, starttime, endtime) ' This calculates the time in seconds the scan took'
                Console.WriteLine("(Rightsscanner) Scanning successfully finished in " + durationtime.ToString() + " seconds.")
                Console.WriteLine("(Rightsscanner) " & filecount & " Files scanned.")
                Console.WriteLine("(Rightsscanner) " & dircount & " Directories scanned.")
                Console.WriteLine("(Rightsscanner) " & direrr & " Directory Errors.")
                Console.WriteLine("(Rightsscanner) " & fileerr & " File Errors.")
                Console.WriteLine("(Rightsscanner) " & filehashset.Count)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles one folder per call: it checks exclusion, reads the folder id, owner and explicit
    ''' rules, writes the ACL, folder and relation lines, scans the folder's files and then calls
    ''' itself for each subfolder. A folder whose security cannot be read gets an error record keyed
    ''' from its parent instead and is not descended into. Nothing is returned; all output goes
    ''' through the shared writers.
    ''' </summary>
    Private Function getFolders(ByVal rootdirectory As Boolean, ByVal servername As String, ByVal startdirectory As String, ByVal drive As String, ByVal serverstring As String, ByVal serverstringreplace As String, ByVal outputfilestreamfolder As StreamWriter, ByVal outputfilestreamfolderrelations As StreamWriter, ByVal outputfilestreamfiles As IO.StreamWriter, ByVal outputfilestreamacl As StreamWriter, ByVal outputfilestreamdisktofolder As IO.StreamWriter, ByVal scanfolder As String, ByVal scanfiles As String, ByVal loglevel As String, ByVal excludepatharray As String(), directorydepth As Int32, ByVal currentdirectorydepth As Int32)
        ' In this function, a remote directory info with a given startdirectory is provided. All directories inside will be analysed and all
        ' acls will be written to acl files, all files inside will be analysed wriiten to the files logfile.

        'read in the current folder and write it to the output file
        Dim acl As DirectorySecurity
        Dim dir As DirectoryInfo
        ' Held as Object, so the For Each over it below is bound at run time to the rule
        ' collection returned by GetAccessRules.
        Dim directoryaccessrules As Object
        Dim currentDirectoryid As String
        ' hasacl turns False only in the Catch below, and that skips all further work for this
        ' folder, including its files and subfolders.
        Dim hasacl As Boolean = True
        Dim owner As SecurityIdentifier
        Dim isexcluded As Boolean = False
        Dim Path As String

        Dim l As Integer

        Try

            ' Exclusion is a substring test of the full path against drive plus entry, so entry
            ' Data with drive \\?\E:\ excludes \\?\E:\Data, everything below it and any other path
            ' containing that text.
            For l = 0 To excludepatharray.Length - 1
                If excludepatharray(l) = "" Then
                ElseIf startdirectory.Contains(drive + excludepatharray(l)) Then
                    ' An excluded folder writes no records and its subtree is never descended
                    ' into, because the recursion below sits inside the not-excluded branch.
                    isexcluded = True
                    Console.WriteLine("[(Rightsscanner) Path is excluded] : " + startdirectory)
                End If
            Next

            ' An excluded folder sets nothing else here; hasacl stays True, so the later block
            ' checks isexcluded again to skip it.
            If isexcluded = True Then

            Else

                dir = New DirectoryInfo(startdirectory)
                'Get the content of the directory
                Path = dir.FullName

                ' FILE_FLAG_BACKUP_SEMANTICS is what lets CreateFile open a directory handle.
                Dim handleDir As Long = CreateFile(Path, GENERIC_READ, FILE_SHARE_READ, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_BACKUP_SEMANTICS, Nothing)
                ' A directory that cannot be opened jumps to the Catch, which writes the folder as
                ' a scan error.
                If handleDir = INVALID_HANDLE_VALUE Then
                    Throw New Exception("An exception has occurred.")
                End If

                Dim infoFile As BY_HANDLE_FILE_INFORMATION
                GetFileInformationByHandle(handleDir, infoFile)
                ' Example: server SRV, volume serial 12345, index low 678 and index high 0 give
                ' SRV-12345-678-0; the fields are signed Integers, so a large serial or index is
                ' written as a negative number.
                currentDirectoryid = servername + "-" + CType(infoFile.dwVolumeSerialNumber, String) + "-" + CType(infoFile.nFileIndexLow, String) + "-" + CType(infoFile.nFileIndexHigh, String)
                ' The handle is closed straight after the read, so no directory handle stays open
                ' during the rest of the scan.
                CloseHandle(handleDir)

                ' First get the acl object
                acl = dir.GetAccessControl()

                ' Then get the acls which are not inherited'
                directoryaccessrules = acl.GetAccessRules(True, False, GetType(SecurityIdentifier))

                ' Owner and rules are both requested as SecurityIdentifier, so the output holds
                ' SID strings rather than account names.
                owner = acl.GetOwner(GetType(SecurityIdentifier))
            End If

        Catch ex As Exception
            Interlocked.Increment(direrr) 'increase the dir count
            Console.WriteLine("[(Rightsscanner) Error reading Security Informations for Directory] : " + startdirectory)

            ' The error record cannot use this folder's own file index, so it is keyed by the
            ' parent's id plus the hex of the folder name; at a drive root Parent is Nothing and
            ' the parent id is empty.
            Dim parentdir As DirectoryInfo = dir.Parent
            Dim parentdirid As String

            If IsNothing(parentdir) Then ' no parent, so we are in root directory

                parentdirid = ""
            Else

                'Get the content of the directory
                Path = parentdir.FullName
                ' An exception here is not caught inside this function; for a subfolder call it
                ' reaches the parent's Parallel.ForEach and is counted there as a subdirectory
                ' error.
                Dim handleDir1 As Long = CreateFile(Path, GENERIC_READ, FILE_SHARE_READ, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_BACKUP_SEMANTICS, Nothing)
                If handleDir1 = INVALID_HANDLE_VALUE Then
                    Throw New Exception("An exception has occurred.")
                End If

                Dim infoFile1 As BY_HANDLE_FILE_INFORMATION
                GetFileInformationByHandle(handleDir1, infoFile1)
                parentdirid = servername + "-" + CType(infoFile1.dwVolumeSerialNumber, String) + "-" + CType(infoFile1.nFileIndexLow, String) + "-" + CType(infoFile1.nFileIndexHigh, String)
                CloseHandle(handleDir1)
            End If

            SyncLock outputfilestreamfolder

                ' length is the full path length minus three, e.g. a full name of \\?\E:\Data, 11
                ' characters, gives 8.
                Dim length = dir.FullName.Length - 3

                ' Example: parent id SRV-12345-678-0 and folder name Ab give uniqueid
                ' SRV-12345-678-0-4162; owner and isinherited are left empty and scanerror is
                ' true.
                Dim foldertext = """uniqueid:" + parentdirid + "-" & convertPathToHex(dir.Name) & """;""folderid:" & dir.FullName.Replace(drive, serverstringreplace) & """;"

                foldertext = foldertext & """name:" & dir.Name & """;"

                foldertext = foldertext & """length:" & length & """;"
                foldertext = foldertext & """isinherited:"";" & """owner:"";" & """scanerror:true"""
                Console.WriteLine("[(Rightsscanner) Error reading Security Informations for Directory] : " & foldertext)

                outputfilestreamfolder.WriteLine(foldertext)
            End SyncLock

            SyncLock outputfilestreamfolderrelations
                ' The relation points from the error key to the parent id, matching the direction
                ' of the normal parent relation written further down.
                Dim relation = """sourceuniqueid:" + parentdirid + "-" & convertPathToHex(dir.Name) & """;""targetuniqueid:" & parentdirid & """"
                outputfilestreamfolderrelations.WriteLine(relation)
            End SyncLock

            Console.WriteLine(ex.Message)' ignore all errounus directories'
            ' With hasacl False nothing below runs for this folder, so its files and subfolders
            ' are never scanned.
            hasacl = False
        End Try

        If hasacl = True Then

            If isexcluded = True Then ' if excluded

            Else ' if not inherited

                Dim currentDirectoryhex As String = convertPathToHex(dir.FullName)


                ' get the directory parent
                Dim parentdir As DirectoryInfo = dir.Parent
                ' The parent id is looked up for the root call as well, although only non-root
                ' calls write the relation line that uses it.
                Dim parentdirid As String

                If IsNothing(parentdir) Then ' no parent, so we are in root directory

                    parentdirid = ""
                Else

                    'Get the content of the directory
                    Path = parentdir.FullName
                    Dim handleDir1 As Long = CreateFile(Path, GENERIC_READ, FILE_SHARE_READ, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_BACKUP_SEMANTICS, Nothing)
                    If handleDir1 = INVALID_HANDLE_VALUE Then
                        Throw New Exception("An exception has occurred.")
                    End If

                    Dim infoFile1 As BY_HANDLE_FILE_INFORMATION
                    GetFileInformationByHandle(handleDir1, infoFile1)
                    parentdirid = servername + "-" + CType(infoFile1.dwVolumeSerialNumber, String) + "-" + CType(infoFile1.nFileIndexLow, String) + "-" + CType(infoFile1.nFileIndexHigh, String)
                    CloseHandle(handleDir1)
                End If

                ' Counts only folders whose security was read; excluded folders are not counted
                ' and failed ones go to direrr instead.
                Interlocked.Increment(dircount) 'increase the dir count'

                ' Progress is printed when the count ends in 000, i.e. at 1000, 2000 and so on.
                If dircount.ToString.EndsWith("000") Then
                    Console.WriteLine("[(Rightsscanner) Scanned " + (CType(dircount, String)) + " directories. Scanning directory] : " + dir.FullName.Replace(drive, serverstringreplace))
                End If

                Dim aclentryempty As Boolean = True

                Dim directoryinherited As Boolean = False
                ' directoryinherited is True when at least one inherited rule exists, whatever the
                ' explicit rules are, and becomes isinherited 1 in the folder line.
                If acl.GetAccessRules(False, True, GetType(SecurityIdentifier)).Count > 0 Then
                    directoryinherited = True
                End If

                ' directoryaccessrules holds only explicit rules, so a folder with nothing but
                ' inherited rules writes no ACL lines.
                For Each accessRule As FileSystemAccessRule In directoryaccessrules

                    '--- -------First Folder ACL Handling--------------------
                    If aclentryempty = True Then

                        If scanfolder = "all" Then

                            If rootdirectory = False Then


                            End If

                        End If
                    End If

                    'Now we tell the stream to write to a new line then start writing to the file
                    SyncLock outputfilestreamacl

                        ' One line per explicit rule, e.g. sourceuniqueid SRV-12345-678-0,
                        ' targetuniqueid a SID string, level a FileSystemRights name such as
                        ' FullControl and type Allow or Deny.
                        Dim aclentrytext = """sourceuniqueid:" + currentDirectoryid + """;""targetuniqueid:" + accessRule.IdentityReference.ToString + """;""level:" + accessRule.FileSystemRights.ToString + """;""type:" + accessRule.AccessControlType.ToString + """;"

                        If rootdirectory = False Then

                            ' inherited is written as 0 because only explicit rules were
                            ' collected; InheritanceFlags is joined with &, which writes its
                            ' numeric value, so ContainerInherit plus ObjectInherit appears as 3.
                            aclentrytext = aclentrytext & """inherited:0"";""inheritanceflags:" & accessRule.InheritanceFlags & """"
                        Else

                            aclentrytext = aclentrytext & """inherited:0"";""inheritanceflags:" & accessRule.InheritanceFlags & """"

                        End If

                        outputfilestreamacl.WriteLine(aclentrytext)
                    End SyncLock

                    aclentryempty = False

                Next ' end for

                ' Here we write the indentification of the directory to the folder file
                SyncLock outputfilestreamfolder

                    ' folderid is the full path with the drive prefix swapped for the share path
                    ' set up in Main, so it shows the server path rather than the mapped drive.
                    Dim foldertext = """uniqueid:" + currentDirectoryid + """;""folderid:" + dir.FullName.Replace(drive, serverstringreplace) + """;"

                    If rootdirectory = False Then
                        foldertext = foldertext + """name:" + dir.Name + """;"
                    End If

                    ' For the start folder the name is serverstring without the \\servername\
                    ' part, e.g. \\SRV\share with server SRV gives share.
                    If rootdirectory = True Then

                        foldertext = foldertext + """name:" + serverstring.Replace("\\" + servername + "\", "") + """;" ' if rootdir then we take the name from the serverstring

                    End If
                    Dim length = dir.FullName.Length - 3
                    foldertext = foldertext & """length:" & length & """;"

                    'writes whether directory is inherited or not to the foldertext


                    Dim inherited As String = "0"
                    If directoryinherited = True Then
                        inherited = "1"
                    End If
                    ' owner is the SID read in the Try above; this line is reached only when that
                    ' read succeeded, so it is never empty here.
                    foldertext = foldertext + """isinherited:" + inherited + """;""owner:" + owner.ToString + """;""scanerror:false"""

                    outputfilestreamfolder.WriteLine(foldertext)

                End SyncLock

                ' Each non-root folder links to its parent's id; the start folder gets no parent
                ' link and instead a disk-to-folder line below that targets the server name.
                If rootdirectory = False Then
                    SyncLock outputfilestreamfolderrelations
                        Dim relation = """sourceuniqueid:" + currentDirectoryid + """;""targetuniqueid:" + parentdirid + """"
                        outputfilestreamfolderrelations.WriteLine(relation)
                    End SyncLock
                End If

                SyncLock outputfilestreamdisktofolder

                    If rootdirectory = True Then
                        Dim relation = """sourceuniqueid:" + currentDirectoryid + """;""targetuniqueid:" + servername + """"
                        outputfilestreamdisktofolder.WriteLine(relation)
                    End If
                End SyncLock

                '--- Here the ACL analysis of the current directory is finished, now we handle all of the files ----
                ' It is important to do it here as we scan the drive recursive. Trying to scan second an 
                ' third level (maybe) is pointless

                If scanfiles = "false" Then
                Else

                    ' A fresh DirectoryInfo on the same path lists the files; a listing failure
                    ' such as access denied is caught below and counted once as a file error.
                    Dim dirfiles As DirectoryInfo = New DirectoryInfo(startdirectory)

                    Try

                        Dim fiEntries As IEnumerable(Of FileInfo) = dirfiles.EnumerateFiles()

                        ' MaxDegreeOfParallelism 1 handles the files of one folder one at a time,
                        ' while files of different folders still run concurrently through the
                        ' subfolder loop, which is why every write is locked.
                        Parallel.ForEach(fiEntries, New ParallelOptions With {.MaxDegreeOfParallelism = 1},
                             Sub(ByVal file As FileInfo)
                                 Dim thisfile As FileInfo = Nothing
                                 Try
                                     thisfile = New FileInfo(file.FullName)
                                     Dim fileaccesscontrol As FileSecurity = thisfile.GetAccessControl()
                                     Dim fileowner As IdentityReference = fileaccesscontrol.GetOwner(GetType(SecurityIdentifier))
                                     ' Only explicit rules are written for files too, so each file
                                     ' ACL line carries inherited 0.
                                     Dim fileaccessrule = fileaccesscontrol.GetAccessRules(True, False, GetType(SecurityIdentifier))

                                     Interlocked.Increment(filecount) 'increase the file count'

                                     ' A progress line is printed every 10000 files.
                                     If filecount.ToString.EndsWith("0000") Then
                                         Console.WriteLine("[(Rightsscanner) Scanned " + CType(filecount, String) + " files.Scanning file] : " + thisfile.FullName.Replace(drive, serverstringreplace))
                                     End If

                                     Dim fileinherited As Boolean = False

                                     If ((fileaccesscontrol.GetAccessRules(False, True, GetType(SecurityIdentifier))).Count > 0) Then
                                         fileinherited = True
                                     End If

                                     Dim fileinh As String = "0"

                                     If (fileinherited = True) Then
                                         fileinh = "1"

                                     End If

                                     ' And binds tighter than Or, so with scanfiles all every file
                                     ' is written, and with any other value only files that have
                                     ' no inherited rules; files skipped here write nothing and
                                     ' are not counted as errors.
                                     If (scanfiles = "all") Or (scanfiles <> "all") And (fileinh = "0") Then

                                         Dim currentFileid As String

                                         Dim f As BY_HANDLE_FILE_INFORMATION

                                         Dim filepath As String

                                         filepath = file.FullName
                                         ' Share mode 0 asks for exclusive access, so a file that
                                         ' is open elsewhere can fail to open; that, like any
                                         ' other failure in this block, lands in the Catch and
                                         ' writes an error record.
                                         Dim handleFile As Long = CreateFile(filepath, GENERIC_READ, 0, IntPtr.Zero, OPEN_EXISTING, FILE_FLAG_NO_BUFFERING, Nothing)
                                         If handleFile = INVALID_HANDLE_VALUE Then
                                             Throw New Exception("An exception has occurred.")
                                         End If

                                         GetFileInformationByHandle(handleFile, f)

                                         ' Files use the same id scheme as folders, so a file and
                                         ' a folder never share an id on one volume.
                                         currentFileid = servername + "-" + CType(f.dwVolumeSerialNumber, String) + "-" + CType(f.nFileIndexLow, String) + "-" + CType(f.nFileIndexHigh, String)
                                         CloseHandle(handleFile)
                                         aclentryempty = True

                                         For Each accessRule As FileSystemAccessRule In fileaccessrule

                                             SyncLock outputfilestreamacl
                                                 Dim text = """sourceuniqueid:" + currentFileid + """;""targetuniqueid:" + accessRule.IdentityReference.ToString + """;""level:" + accessRule.FileSystemRights.ToString + """;""type:" + accessRule.AccessControlType.ToString + """;""inherited:0"";""inheritanceflags:" & accessRule.InheritanceFlags & """"
                                                 outputfilestreamacl.WriteLine(text)
                                             End SyncLock

                                             aclentryempty = False
                                         Next

                                         SyncLock outputfilestreamfiles

                                             ' parentuniqueid ties the file to the folder id
                                             ' computed at the top of this call, which the folder
                                             ' file holds as uniqueid.
                                             Dim filetext = """uniqueid:" + currentFileid + """;""fileid:" + thisfile.FullName.Replace(drive, serverstringreplace) + """;""owner:" + fileowner.ToString + """;""name:" + thisfile.Name + """;""parentuniqueid:" + currentDirectoryid + """;""isinherited:" + fileinh + """;""scanerror:false"""
                                             Dim length = thisfile.FullName.Length - 3
                                             ' length is appended after scanerror and, as for
                                             ' folders, is the full path length minus three.
                                             filetext = filetext & ";""length:" & length & """"

                                             outputfilestreamfiles.WriteLine(filetext)

                                         End SyncLock

                                     Else

                                     End If


                                 Catch ex As Exception

                                     Console.WriteLine("[(Rightsscanner) Error reading Security Informations for File] : " + thisfile.FullName.Replace(drive, serverstringreplace))

                                     Console.WriteLine(ex.Message)

                                     SyncLock outputfilestreamfiles

                                         ' Without a file index, the error record's uniqueid is
                                         ' the hex of the mapped path; a file that fails after the
                                         ' count step is counted in both filecount and fileerr.
                                         Dim filetext = """uniqueid:" & convertPathToHex(thisfile.FullName.Replace(drive, serverstringreplace)) & """;""fileid:" & thisfile.FullName.Replace(drive, serverstringreplace) & """;""owner:"";""name:" & thisfile.Name & """;""parentuniqueid:" & currentDirectoryid & """;""isinherited:"";""scanerror:true"""
                                         Dim length = thisfile.FullName.Length - 3
                                         filetext = filetext & ";""length:" & length & """"

                                         outputfilestreamfiles.WriteLine(filetext)
                                     End SyncLock

                                     Interlocked.Increment(fileerr) 'increase the file error count
                                 End Try

                             End Sub)


                    Catch ex As Exception
                        Console.WriteLine("[Error Files]")
                        Interlocked.Increment(fileerr) 'increase the file error count
                        Console.WriteLine(ex.Message)

                    End Try

                End If

                Try

                    Dim dirsubdirs As DirectoryInfo = New DirectoryInfo(startdirectory)
                    ' Subfolders are listed even when the depth limit stops recursion, so a
                    ' listing error is still caught and counted at the last level.
                    Dim diEntriessub As IEnumerable(Of IO.DirectoryInfo) = dirsubdirs.EnumerateDirectories()

                    ' directorydepth 0 means unlimited; with depth 2 the start folder at level 0
                    ' recurses into level 1, level 1 into level 2, and level 2 stops, so two
                    ' levels below the start are scanned.
                    If ((directorydepth = 0) Or (currentdirectorydepth < directorydepth)) Then
                        ' Up to ten subfolders run at once, and each nested call opens its own
                        ' loop, so concurrency grows with depth; ForEach returns only when all
                        ' children are done, and an exception from any child arrives here wrapped
                        ' and is counted once below.
                        Parallel.ForEach(diEntriessub, New ParallelOptions With {.MaxDegreeOfParallelism = 10},
           Sub(ByVal Subdirectory As IO.DirectoryInfo)
               getFolders(False, servername, Subdirectory.FullName, drive, serverstring, serverstringreplace, outputfilestreamfolder, outputfilestreamfolderrelations, outputfilestreamfiles, outputfilestreamacl, outputfilestreamdisktofolder, scanfolder, scanfiles, loglevel, excludepatharray, directorydepth, currentdirectorydepth + 1) 'recursive call of getFolders
           End Sub)

                    End If


                Catch ex As Exception

                    Console.WriteLine("[ERROR - Subdir]")
                    Console.WriteLine(ex.Message)
                    Interlocked.Increment(direrr)

                End Try

            End If

        End If

    End Function

    ''' <summary>
    ''' Maps each UTF-16 character to its code in lowercase hex without padding and joins them, e.g.
    ''' Ab gives 4162 and a tab character gives 9.
    ''' </summary>
    Private Function convertPathToHex(ByVal text As String)

        ' Werte erstellen
        Dim strHex As StringBuilder = New StringBuilder()

        ' Hexadecimal erzeugen
        For Each c As Char In text
            strHex.Append(Convert.ToInt32(c).ToString("x"))
        Next

        Return strHex.ToString()
    End Function

    ''' <summary>
    ''' Escapes only the ampersand, e.g. a&amp;b becomes a&amp;amp;b; every other character passes
    ''' through unchanged.
    ''' </summary>
    Private Function convertChar(ByVal thisstring As String)

        ' Werte erstellen
        thisstring = thisstring.Replace("&", "&amp;")

        Return thisstring
    End Function

End Module

''' <summary>
''' These tests start the built rightsscanner.exe under Wine, one at a time, on folder trees made in
''' a temp folder, and read its console output and the five record files.
''' </summary>
Public Class ScannerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a fresh GUID in "N"
    ''' form (hex digits without dashes), so separate instances never share a tree or output files.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "rightsscanner-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly tree As String = Path.Combine(work, "tree")
    ''' <summary>
    ''' The order matters: Scan passes the output files to the scanner in this order, and
    ''' SecondRunAppendsItsRecords compares counts in this same order.
    ''' </summary>
    Private ReadOnly outputnames() As String = {"folders", "relations", "files", "acl", "disktofolder"}

    ' The server path of the tree's root: drive Z:\ is replaced by serverstring \\SRV\z$.
    Private ReadOnly server As String = "\\SRV\z$" & tree.Replace("/", "\")

    ''' <summary>
    ''' The out folder must exist before any scan because the scanner only gets file paths inside
    ''' it; creating it also creates work.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(work, "out"))
    End Sub

    ''' <summary>
    ''' The recursive delete removes the tree and every output after each test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

    ' Wine shows the Linux root as drive Z:.
    Private Shared Function WinePath(linuxpath As String) As String
        ' Example: /tmp/x becomes Z:\tmp\x; the path must be absolute so its leading slash becomes
        ' the backslash after Z:.
        Return "Z:" & linuxpath.Replace("/", "\")
    End Function

    ''' <summary>
    ''' Arguments go one by one through ArgumentList, so spaces and non-ASCII characters need no
    ''' quoting; only standard output is returned.
    ''' </summary>
    Private Shared Function Run(ParamArray args() As String) As String
        Dim start As New ProcessStartInfo("wine") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The exe is found four folders above the test binaries in the src Debug win-x64 build
        ' output, so the scanner must be built there first.
        start.ArgumentList.Add(Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net10.0-windows/win-x64/rightsscanner.exe")))
        For Each arg In args
            start.ArgumentList.Add(arg)
        Next
        ' Turning off Wine's debug channels keeps Wine's own messages out of the streams.
        start.Environment("WINEDEBUG") = "-all"
        Using scanner = Process.Start(start)
            ' Wine's server can hold standard error open after the scanner ends: it is read, not awaited.
            scanner.StandardError.ReadToEndAsync()
            ' Output is read to the end before WaitForExit, so a full pipe can't block the scanner
            ' while the test waits on it.
            Dim output = scanner.StandardOutput.ReadToEnd()
            scanner.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' All three parameters are strings so that tests can pass values the scanner must reject, such
    ''' as "deep".
    ''' </summary>
    Private Function Scan(scanfiles As String, excludepath As String, directorydepth As String) As String
        Dim outputs = outputnames.Select(Function(name) WinePath(Path.Combine(work, "out", name & ".txt")))
        ' Argument order: function, servername, startdirectory, drive, serverstring, the five
        ' output files, "default", scanfiles, "info", the exclude list, an empty argument, then
        ' directorydepth.
        Return Run({"getfolders", "SRV", WinePath(tree), "Z:\", "\\SRV\z$"}.Concat(outputs).Concat({"default", scanfiles, "info", excludepath, "", directorydepth}).ToArray())
    End Function

    Private Sub MakeFiles(ParamArray names() As String)
        For Each name In names
            ' Creating the parent first lets names hold subfolders such as "ж/f2.txt"; each file's
            ' content is its own relative name.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(tree, name)))
            File.WriteAllText(Path.Combine(tree, name), name)
        Next
    End Sub

    ' Each line holds quoted "key:value" fields separated by semicolons.
    Private Function Records(name As String) As List(Of Dictionary(Of String, String))
        ' Trim drops the outer quotes and splitting on the quoted semicolon separates the fields;
        ' the key is the text before the first colon and the value is everything after it. So
        ' "name:a";"path:Z:\x" gives name=a and path=Z:\x. A repeated key makes ToDictionary
        ' throw.
        Return File.ReadAllLines(Path.Combine(work, "out", name & ".txt")).Select(Function(line) line.Trim(""""c).Split(""";""").ToDictionary(Function(field) field.Split(":"c)(0), Function(field) field.Substring(field.IndexOf(":"c) + 1))).ToList()
    End Function

    Private Function Values(name As String, key As String) As IEnumerable(Of String)
        ' A record without the key throws, which fails the test.
        Return Records(name).Select(Function(record) record(key))
    End Function

    <Fact>
    Public Sub OtherFunctionPrintsTheBannerAndEnds()
        ' getacls is a function other than getfolders, so only the banner and start line are
        ' expected.
        Dim output = Run("getacls")
        Assert.Contains("(Version 1.1) Copyright", output)
        Assert.Contains("(Rightsscanner) Starting Rightsscanner with function: getacls", output)
        Assert.DoesNotContain("Running scan", output)
    End Sub

    <Fact>
    Public Sub GetfoldersWithTooFewArgumentsPrintsTheUsage()
        ' Two arguments are fewer than getfolders needs.
        Dim output = Run("getfolders", "SRV")
        Assert.Contains("(Rightsscanner) usage: rightsscanner.exe getfolders servername startdirectory drive serverstring", output)
        Assert.Contains("(Rightsscanner) Parameter directorydepth", output)
        Assert.DoesNotContain("Running scan", output)
    End Sub

    <Fact>
    Public Sub ScanWritesFoldersRelationsFilesAclsAndDiskToFolder()
        ' One subfolder per level scans one folder at a time, so records come in order and the
        ' closing counts can't race.
        ' A name outside the ANSI code page and a path past the classic 260 characters are
        ' recorded like any other.
        Dim deep = New String("d"c, 250)
        MakeFiles("f1.txt", "ж/f2.txt", "ж/" & deep & "/f3.txt")
        Dim output = Scan("all", "", "0")

        Dim folders = Records("folders")
        ' Folderids are the server path plus the relative path; the root's recorded name is z$,
        ' not the tree folder's name.
        Assert.Equal({server, server & "\ж", server & "\ж\" & deep}, folders.Select(Function(folder) folder("folderid")))
        Assert.Equal({"z$", "ж", deep}, folders.Select(Function(folder) folder("name")))
        ' Example: SRV-12-0--5 matches, meaning three integers after SRV, each of which may be
        ' negative.
        Assert.All(folders, Sub(folder) Assert.Matches("^SRV-(-?\d+-){2}-?\d+$", folder("uniqueid")))
        Assert.All(folders, Sub(folder) Assert.StartsWith("S-1-", folder("owner")))
        Dim ids = folders.Select(Function(folder) folder("uniqueid")).ToArray()
        ' Each relation runs from a child folder to its parent, and only the root links to the
        ' server in disktofolder.
        Assert.Equal({ids(1) & ">" & ids(0), ids(2) & ">" & ids(1)}, Records("relations").Select(Function(relation) relation("sourceuniqueid") & ">" & relation("targetuniqueid")))
        Assert.Equal({ids(0) & ">SRV"}, Records("disktofolder").Select(Function(relation) relation("sourceuniqueid") & ">" & relation("targetuniqueid")))

        Dim files = Records("files")
        Assert.Equal({server & "\f1.txt", server & "\ж\f2.txt", server & "\ж\" & deep & "\f3.txt"}, files.Select(Function(record) record("fileid")))
        ' Each folder holds exactly one file here, so the file's parent is the folder at the same
        ' index.
        Assert.Equal(ids, files.Select(Function(record) record("parentuniqueid")))
        Assert.All(files, Sub(record) Assert.Equal("false", record("scanerror")))

        Dim recorded = folders.Concat(files).Select(Function(record) record("uniqueid")).Order()
        ' Distinct is needed because one object can have several ACL entries; every folder and
        ' file must appear, and nothing else.
        Assert.Equal(recorded, Values("acl", "sourceuniqueid").Distinct().Order())

        Assert.Contains("(Rightsscanner) 3 Files scanned.", output)
        Assert.Contains("(Rightsscanner) 3 Directories scanned.", output)
        Assert.Contains("(Rightsscanner) 0 Directory Errors.", output)
        Assert.Contains("(Rightsscanner) 0 File Errors.", output)
    End Sub

    <Fact>
    Public Sub ExcludedFolderAndItsSubtreeAreNotRecorded()
        MakeFiles("a/aa/f.txt", "b/f.txt")
        ' The list's empty piece is passed over; the other is relative to drive Z:\.
        Dim excluded = WinePath(tree).Substring(3) & "\a"
        Dim output = Scan("all", ";" & excluded, "0")
        ' The excluded path is reported with the \\?\ long-path prefix before the drive.
        Assert.Contains("[(Rightsscanner) Path is excluded] : \\?\Z:\" & excluded, output)
        ' Neither a nor a\aa is recorded, so only b's file remains.
        Assert.Equal({"z$", "b"}, Values("folders", "name"))
        Assert.Equal({server & "\b\f.txt"}, Values("files", "fileid"))
    End Sub

    <Fact>
    Public Sub DepthOneRecordsChildrenWithTheirFilesAndNothingDeeper()
        MakeFiles("a/f2.txt", "a/aa/f3.txt")
        ' Depth 1 records the root, its children and the files in those children, but not a\aa or
        ' f3.txt.
        Scan("all", "", "1")
        Assert.Equal({"z$", "a"}, Values("folders", "name"))
        Assert.Equal({"f2.txt"}, Values("files", "name"))
    End Sub

    <Fact>
    Public Sub ScanfilesFalseRecordsFoldersButNoFiles()
        MakeFiles("f1.txt", "a/f2.txt")
        ' "false" still records folders.
        Scan("false", "", "0")
        Assert.Equal({"z$", "a"}, Values("folders", "name"))
        Assert.Empty(Records("files"))
    End Sub

    <Fact>
    Public Sub SecondRunAppendsItsRecords()
        MakeFiles("f1.txt")
        Scan("all", "", "0")
        ' The second scan of the same tree doubles every file's line count, which shows that the
        ' outputs are appended to and not rewritten.
        Dim first = outputnames.Select(Function(name) Records(name).Count).ToArray()
        Scan("all", "", "0")
        Assert.Equal(first.Select(Function(count) count * 2), outputnames.Select(Function(name) Records(name).Count))
    End Sub

    <Fact>
    Public Sub FileWhoseSecurityCantBeReadIsRecordedAsScanError()
        ' Wine can't read the security of a Unix socket file.
        Directory.CreateDirectory(tree)
        ' The socket stays bound during the scan inside Using, so the scanner sees it as a file in
        ' the tree.
        Using socket As New Net.Sockets.Socket(Net.Sockets.AddressFamily.Unix, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Unspecified)
            socket.Bind(New Net.Sockets.UnixDomainSocketEndPoint(Path.Combine(tree, "sock")))
            Dim output = Scan("all", "", "0")

            Dim record = Assert.Single(Records("files"))
            Assert.Equal(server & "\sock", record("fileid"))
            ' Without security data, uniqueid is the lowercase hex of each character code of the
            ' fileid, joined without padding; for example "\" gives 5c.
            Assert.Equal(String.Concat((server & "\sock").Select(Function(c) AscW(c).ToString("x"))), record("uniqueid"))
            Assert.Equal({"", "", "true"}, {record("owner"), record("isinherited"), record("scanerror")})
            Assert.Contains("[(Rightsscanner) Error reading Security Informations for File] : " & server & "\sock", output)
            Assert.Contains("(Rightsscanner) 1 File Errors.", output)
        End Using
    End Sub

    <Fact>
    Public Sub NonNumericDirectorydepthEndsTheRunBeforeAnyRecord()
        MakeFiles("f1.txt")
        ' "deep" isn't a number, so the five output files are read back empty.
        Dim output = Scan("all", "", "deep")
        Assert.DoesNotContain("Scanning successfully finished", output)
        Assert.All(outputnames, Sub(name) Assert.Empty(Records(name)))
    End Sub
End Class

''' <summary>
''' Exercises the shared NTFS permission helpers against a temporary folder that the field
''' initializer creates for each test instance and Dispose deletes recursively. Descriptor reads a
''' path's DACL through GetNamedSecurityInfo and turns the returned descriptor pointer into a
''' string, so each test can assert the exact entries. The tests cover how single-account calls
''' merge with existing entries, how replace leaves only the new entries marked protected, how the
''' list overload writes, and how failed calls leave the descriptor untouched.
''' </summary>
Public Class NTFSTests
    Implements IDisposable

    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("ntfs").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Shared Function Descriptor(path As String) As String
        Dim dacl, securityDescriptor As IntPtr
        ' A non-zero return fails the test before any returned pointer is read.
        Assert.Equal(0, NTFS.GetNamedSecurityInfo(path, 1, 4, Nothing, Nothing, dacl, Nothing, securityDescriptor))
        Descriptor = Marshal.PtrToStringAnsi(securityDescriptor)
        ' The string is copied out before the descriptor block is freed, so the result stays valid
        ' afterwards.
        NTFS.LocalFree(securityDescriptor)
    End Function

    Private Shared Function Access(userName As String, perm As NTFS.NTFSPerms) As NTFS.AccessList
        Access.userName = userName
        Access.perm = perm
    End Function

    Private Function NewFile() As String
        NewFile = Path.Combine(folder, "file.txt")
        File.WriteAllText(NewFile, "")
    End Function

    <Fact>
    Public Sub OneAccountMergesAndReplacesOnlyItsOwnEntry()
        NTFS.SetPermissions(folder, "daemon", NTFS.NTFSPerms.Modify, False)
        NTFS.SetPermissions(folder, "nobody", NTFS.NTFSPerms.ListFolderContents, False)
        NTFS.SetPermissions(folder, "daemon", NTFS.NTFSPerms.Write, False)
        ' The second daemon call replaced daemon's Modify entry with Write (0x116) instead of
        ' adding another one, kept nobody's entry, and moved daemon's entry after nobody's.
        Assert.Equal("D:(A;CI;0x1200a9;;;nobody)(A;OICI;0x116;;;daemon)", Descriptor(folder))
    End Sub

    <Fact>
    Public Sub ReplaceLeavesOnlyTheNewEntryProtected()
        NTFS.SetPermissions(folder, "daemon", NTFS.NTFSPerms.Modify, False)
        NTFS.SetPermissions(folder, "root", NTFS.NTFSPerms.FullControl, True)
        ' With replace set, daemon's earlier entry is dropped and the list is marked protected
        ' with "P".
        Assert.Equal("D:P(A;OICI;0x1f01ff;;;root)", Descriptor(folder))
    End Sub

    <Fact>
    Public Sub AccessListReplacesOrMergesInOneWrite()
        Dim file = NewFile()
        NTFS.SetPermissions(file, "root", NTFS.NTFSPerms.Read, False)
        NTFS.SetPermissions(file, {Access("daemon", NTFS.NTFSPerms.ReadWrite), Access("nobody", NTFS.NTFSPerms.ReadExecute)}, True)
        Assert.Equal("D:P(A;OICI;0xc0000000;;;daemon)(A;OICI;0xa0000000;;;nobody)", Descriptor(file))
        NTFS.SetPermissions(file, {Access("root", NTFS.NTFSPerms.Write), Access("daemon", NTFS.NTFSPerms.Read)}, False)
        ' An empty list with merge changes nothing, so the next assertion reflects the previous
        ' call: root is appended and daemon drops from ReadWrite to Read.
        NTFS.SetPermissions(file, New NTFS.AccessList() {}, False)
        Assert.Equal("D:(A;OICI;0xa0000000;;;nobody)(A;OICI;0x116;;;root)(A;OICI;0x80000000;;;daemon)", Descriptor(file))
    End Sub

    <Fact>
    Public Sub RefusalsLeaveTheDescriptorAsItWas()
        Dim missing = Path.Combine(folder, "missing")
        Assert.Equal("File or Directory not found", Assert.Throws(Of Exception)(Sub() NTFS.SetPermissions(missing, "root", NTFS.NTFSPerms.Read, False)).Message)
        Assert.Equal("File or Directory not found", Assert.Throws(Of Exception)(Sub() NTFS.SetPermissions(missing, New NTFS.AccessList() {}, False)).Message)

        Dim file = NewFile()
        NTFS.SetPermissions(file, "daemon", NTFS.NTFSPerms.Read, False)
        Assert.Equal("Permission argument not applicable to files", Assert.Throws(Of Exception)(Sub() NTFS.SetPermissions(file, "nobody", NTFS.NTFSPerms.ListFolderContents, False)).Message)
        ' An unknown account must throw even when replace is set.
        Assert.Throws(Of Exception)(Sub() NTFS.SetPermissions(file, "no-such-account", NTFS.NTFSPerms.Read, True))
        Assert.Equal("Error building explicit access for user:no-such-account", Assert.Throws(Of Exception)(Sub() NTFS.SetPermissions(file, {Access("root", NTFS.NTFSPerms.Read), Access("no-such-account", NTFS.NTFSPerms.Read)}, True)).Message)
        ' Neither replace with an unknown account nor the list that mixed root and the unknown
        ' account wiped or extended daemon's entry.
        Assert.Equal("D:(A;OICI;0x80000000;;;daemon)", Descriptor(file))
    End Sub

    <Fact>
    Public Sub DeclaresHandTheDaclInsideTheDescriptor()
        NTFS.SetPermissions(folder, "nobody", NTFS.NTFSPerms.ListFolderContents, True)
        Dim dacl, securityDescriptor As IntPtr
        Assert.Equal(0, NTFS.GetNamedSecurityInfo(folder, 1, 4, Nothing, Nothing, dacl, Nothing, securityDescriptor))
        ' The dacl pointer lies inside the descriptor block, so freeing securityDescriptor
        ' releases it as well, and dacl must not be used after the next line.
        Assert.Equal("(A;CI;0x1200a9;;;nobody)", Marshal.PtrToStringAnsi(dacl))
        Assert.Equal(0, NTFS.LocalFree(securityDescriptor))
    End Sub
End Class

' Grants NTFS permissions from the command line:
'   example PATH ACCOUNT=PERMISSION [ACCOUNT=PERMISSION ...] [/replace]
Module Program
    Function Main(args As String()) As Integer
        Try
            Dim replace = args.Contains("/replace")
            ' Every argument after the path except /replace must be ACCOUNT=PERMISSION, where
            ' PERMISSION names an NTFSPerms member; an unknown name or a missing "=" throws, which
            ' is caught below.
            Dim accessList = args.Skip(1).Where(Function(arg) arg <> "/replace").Select(Function(arg) arg.Split("="c)).Select(
                Function(pair) New NTFS.AccessList With {.userName = pair(0), .perm = [Enum].Parse(Of NTFS.NTFSPerms)(pair(1))}).ToArray()
            ' One pair goes to the single-account overload; any other count, including zero, goes
            ' to the array overload.
            If accessList.Length = 1 Then
                NTFS.SetPermissions(args(0), accessList(0).userName, accessList(0).perm, replace)
            Else
                NTFS.SetPermissions(args(0), accessList, replace)
            End If
            Return 0
        Catch ex As Exception
            ' Any failure prints only the message and gives exit code 1.
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module

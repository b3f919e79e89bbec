Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class NTFS
    Private Const SE_FILE_OBJECT As Long = &H1&
    Private Const DACL_SECURITY_INFORMATION As Long = &H4&
    Private Const SET_ACCESS As Long = &H2&

    ''' <summary>
    ''' Bit 31, so as an Integer this is negative. It is only ever OR'd with
    ''' DACL_SECURITY_INFORMATION, never passed alone.
    ''' </summary>
    Private Const PROTECTED_DACL_SECURITY_INFORMATION As Integer = &H80000000

    Private Const SYNCHRONIZE As Integer = &H100000
    Private Const READ_CONTROL As Integer = &H20000
    Private Const WRITE_DAC As Integer = &H40000
    Private Const WRITE_OWNER As Integer = &H80000

    Private Const STANDARD_RIGHTS_READ As Integer = READ_CONTROL
    Private Const STANDARD_RIGHTS_WRITE As Integer = READ_CONTROL
    Private Const DELETE As Integer = &H10000
    Private Const DELETE_CHILD As Integer = 64

    ''' <summary>
    ''' &amp;HF0000 Or &amp;H100000 Or &amp;H1FF = &amp;H1F01FF, all standard and file-specific
    ''' rights together.
    ''' </summary>
    Private Const ALL_ACCESS As Integer = ((&HF0000 Or SYNCHRONIZE _
    ) Or &H1FF)


    Private Const GENERIC_ALL As Integer = &H10000000
    Private Const GENERIC_EXECUTE As Integer = &H20000000

    ''' <summary>
    ''' Also bit 31 and negative as an Integer. The enum members that use it are still distinct
    ''' values.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000

    Private Const CONTAINER_INHERIT_ACE As Integer = 2
    Private Const OBJECT_INHERIT_ACE As Integer = 1
    Private Const FILE_GENERIC_EXECUTE As Integer = &H1200A9
    Private Const INHERITED_ACE As Integer = 16
    ''' <summary>
    ''' 3 = CONTAINER_INHERIT_ACE Or OBJECT_INHERIT_ACE, so both subfolders and files inherit the
    ''' entry.
    ''' </summary>
    Private Const ThisFolderSubfolderandFiles As Integer = CONTAINER_INHERIT_ACE Or OBJECT_INHERIT_ACE

    ' object specific access rights
    Private Const FILE_WRITE_DATA As Integer = 2
    Private Const FILE_WRITE_ATTRIBUTES As Integer = 256
    Private Const FILE_WRITE_EA As Integer = 16
    Private Const FILE_APPEND_DATA As Integer = 4

    Private Const FILE_ADD_FILE As Integer = 2
    Private Const FILE_ADD_SUBDIRECTORY As Integer = 4

    Public Enum NTFSPerms As Integer
        FullControl = ALL_ACCESS
        ''' <summary>
        ''' &amp;H1F01FF less &amp;H40000, &amp;H80000 and 64 gives &amp;H1301BF. Modify cannot
        ''' change the DACL or the owner, and cannot delete children.
        ''' </summary>
        Modify = ALL_ACCESS And Not (WRITE_DAC Or WRITE_OWNER Or DELETE_CHILD)
        ReadExecute = GENERIC_READ Or GENERIC_EXECUTE
        ListFolderContents = FILE_GENERIC_EXECUTE
        Read = GENERIC_READ
        ''' <summary>
        ''' 2 Or 4 Or 16 Or 256 = 278 (&amp;H116). The Select Case blocks compare on this numeric
        ''' value, so enum members must stay distinct.
        ''' </summary>
        Write = FILE_WRITE_DATA Or FILE_APPEND_DATA Or FILE_WRITE_EA Or FILE_WRITE_ATTRIBUTES
        ReadWrite = GENERIC_READ Or GENERIC_WRITE
    End Enum

    Public Structure AccessList
        Dim userName As String
        Dim perm As NTFSPerms
    End Structure

    ''' <summary>
    ''' Grants one permission to one account. With Replace the object ends up holding only this
    ''' entry and inheriting nothing from its parents.
    ''' </summary>
    Public Shared Sub SetPermissions(ByRef strPath As String, ByVal strUserName As String, ByVal Perm As NTFSPerms, ByVal Replace As Boolean)
        Dim intResult As Integer
        Dim lpwin32error As ComponentModel.Win32Exception
        Dim ExpAccess As NTFS.EXPLICIT_ACCESS
        Dim pAcl As IntPtr
        Dim ppSecurityDescriptor As IntPtr
        Dim pNewAcl As IntPtr

        'Check the directory or file exists.
        If Not Directory.Exists(strPath) Then 'see if the path refers to a file
            ' A directory skips this check, so ListFolderContents is rejected only for plain
            ' files.
            If System.IO.File.Exists(strPath) Then
                'path is pointing to a file, make sure list folder permission was not passed in, 
                If Perm = NTFSPerms.ListFolderContents Then Throw New Exception("Permission argument not applicable to files")
            Else
                Throw New Exception("File or Directory not found")
            End If
        End If

        'Get a pointer to the existing DACL.
        intResult = GetNamedSecurityInfo(strPath, SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, New IntPtr, New IntPtr, pAcl, New IntPtr, ppSecurityDescriptor)
        If intResult <> 0 Then
            lpwin32error = New ComponentModel.Win32Exception(intResult)
            Throw New Exception(lpwin32error.Message)
        End If

        'Initialize an EXPLICIT_ACCESS structure for the new ACE. 
        Select Case Perm
            Case NTFSPerms.ListFolderContents
                ' Container-only inheritance lets subfolders receive the entry while files below
                ' do not.
                BuildExplicitAccessWithName(ExpAccess, strUserName, Perm, SET_ACCESS, CONTAINER_INHERIT_ACE)
                'set for containers to inherit so the permission propigates to the sub files/folders
            Case NTFSPerms.Write
                BuildExplicitAccessWithName(ExpAccess, strUserName, Perm, SET_ACCESS, ThisFolderSubfolderandFiles)
            Case Else
                BuildExplicitAccessWithName(ExpAccess, strUserName, Perm, SET_ACCESS, ThisFolderSubfolderandFiles)
        End Select
        'Create a new ACL that merges the new ACE into the existing DACL.
        If Replace Then
            ' A null old ACL makes the new ACL hold just this one entry. Otherwise existing
            ' entries are kept, and SET_ACCESS replaces any existing entry for this account.
            intResult = SetEntriesInAcl(1, ExpAccess, New IntPtr, pNewAcl) 'intResult will be zero if the function succeeds
        Else
            intResult = SetEntriesInAcl(1, ExpAccess, pAcl, pNewAcl)
        End If
        If intResult <> 0 Then
            LocalFree(ppSecurityDescriptor)
            lpwin32error = New ComponentModel.Win32Exception(intResult)
            Throw New Exception(lpwin32error.Message)
        End If
        'Attach the new ACL as the object's DACL.
        'The PROTECTED clause is to keep permissions from flowing down from a parent folder higher in the tree.  If the parent has perm changes, the PROTECTED clause denies those perms from flowing down.
        'Leaving the PROTECTED clause off, and setting the INHERIT flo allows perms to flow down from the parent, 
        'and will give a file set to ReadWrite the permission of List Folder for the folder that contains it!
        If Replace Then
            ' The PROTECTED flag blocks inherited entries, so Replace leaves exactly the new entry
            ' in force.
            intResult = SetNamedSecurityInfo(strPath, SE_FILE_OBJECT, PROTECTED_DACL_SECURITY_INFORMATION Or DACL_SECURITY_INFORMATION, New IntPtr, New IntPtr, pNewAcl, New IntPtr)
        Else
            intResult = SetNamedSecurityInfo(strPath, SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, New IntPtr, New IntPtr, pNewAcl, New IntPtr)
        End If
        If intResult <> 0 Then
            LocalFree(pNewAcl)
            LocalFree(ppSecurityDescriptor)
            lpwin32error = New ComponentModel.Win32Exception(intResult)
            Throw New Exception(lpwin32error.Message)
        End If

        'Free memory. 
        LocalFree(pNewAcl)
        LocalFree(ppSecurityDescriptor)
    End Sub
    ''' <summary>
    ''' Applies every entry in accessList in a single write to the object.
    ''' </summary>
    Public Shared Sub SetPermissions(ByRef strPath As String, ByVal accessList() As NTFS.AccessList, ByVal Replace As Boolean)
        'check incoming parametres
        If Not Directory.Exists(strPath) Then 'make sure the file or folder exists
            If Not System.IO.File.Exists(strPath) Then
                Throw New Exception("File or Directory not found")
            End If
        End If

        'Get a pointer to the existing DACL.
        Dim ppSecurityDescriptor As IntPtr 'pointer to the security descriptor
        Dim pAcl As IntPtr 'used for tmp storage after a call
        Dim intResult As Integer 'holds the result of a WIN api
        Dim lpwin32error As ComponentModel.Win32Exception 'used to throw an error code given the api result code returned
        Dim access As NTFS.AccessList 'temporary access list holder
        Dim ExpAccess As NTFS.EXPLICIT_ACCESS 'explicit access structure being used to build ACL

        'Get a pointer to the existing DACL.
        intResult = GetNamedSecurityInfo(strPath, SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, New IntPtr, New IntPtr, pAcl, New IntPtr, ppSecurityDescriptor)
        If intResult <> 0 Then
            lpwin32error = New ComponentModel.Win32Exception(intResult)
            Throw New Exception(lpwin32error.Message)
        End If
        'set the pointer to the current ACL.
        Dim pCurrentAcl As IntPtr = pAcl
        Dim pDacl As IntPtr = pAcl 'lies inside the security descriptor and is freed with it

        'Then, the current ACL is cleared to start the permissions fresh.  If Replace is false, then the cleared ACL is discarded and the
        'original one re-established when Setacl is called.  This way, existing perms are merged with new perms, and the new ones added.
        If Replace Then
            intResult = SetEntriesInAcl(1, ExpAccess, New IntPtr, pAcl)
            ' With Replace the loop builds on this ACL instead of the object's existing DACL.
            pCurrentAcl = pAcl
        End If
        'set the new acls found in accessList

        For Each access In accessList

            'Initialize an EXPLICIT_ACCESS structure for the new ACE. 
            Select Case access.perm
                Case NTFSPerms.ListFolderContents
                    BuildExplicitAccessWithName(ExpAccess, access.userName, access.perm, SET_ACCESS, CONTAINER_INHERIT_ACE)
                    'set for containers to inherit so the permission propigates to the sub files/folders
                Case NTFSPerms.Write
                    BuildExplicitAccessWithName(ExpAccess, access.userName, access.perm, SET_ACCESS, ThisFolderSubfolderandFiles)
                Case Else
                    BuildExplicitAccessWithName(ExpAccess, access.userName, access.perm, SET_ACCESS, ThisFolderSubfolderandFiles)
            End Select

            'Create a new ACL that merges the new ACE into the existing DACL.
            intResult = SetEntriesInAcl(1, ExpAccess, pCurrentAcl, pAcl)
            If pCurrentAcl <> pDacl Then LocalFree(pCurrentAcl)
            pCurrentAcl = pAcl
            If intResult <> 0 Then
                LocalFree(ppSecurityDescriptor)
                Throw New Exception("Error building explicit access for user:" & access.userName)
            End If
        Next

        ' Failures inside the loop have already thrown. This only reports a failure left from the
        ' Replace call when accessList is empty.
        If intResult <> 0 Then
            LocalFree(ppSecurityDescriptor)
            lpwin32error = New ComponentModel.Win32Exception(intResult)
            Throw New Exception(lpwin32error.Message)
        End If
        'Attach the new ACL as the object's DACL.
        'The PROTECTED clause is to keep permissions from flowing down from a parent folder higher in the tree.  If the parent has perm changes, the PROTECTED clause denies those perms from flowing down.
        'Leaving the PROTECTED clause off, and setting the INHERIT flo allows perms to flow down from the parent, 
        'and will give a file set to ReadWrite the permission of List Folder for the folder that contains it!
        If Replace Then
            intResult = SetNamedSecurityInfo(strPath, SE_FILE_OBJECT, PROTECTED_DACL_SECURITY_INFORMATION Or DACL_SECURITY_INFORMATION, New IntPtr, New IntPtr, pCurrentAcl, New IntPtr)
        Else
            ' With an empty accessList and Replace False, the existing DACL is written back
            ' unchanged.
            intResult = SetNamedSecurityInfo(strPath, SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, New IntPtr, New IntPtr, pCurrentAcl, New IntPtr)
        End If

        If intResult <> 0 Then
            If pCurrentAcl <> pDacl Then LocalFree(pCurrentAcl)
            LocalFree(ppSecurityDescriptor)
            lpwin32error = New ComponentModel.Win32Exception(intResult)
            Throw New Exception(lpwin32error.Message)
        End If
        'Free memory. 
        If pCurrentAcl <> pDacl Then LocalFree(pCurrentAcl)
        LocalFree(ppSecurityDescriptor)
    End Sub
    'You could create access lists for all combinations of users and objects that you need to set permissions to, 
    'then loop through them with a single call.  

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto, Pack:=4)> Structure EXPLICIT_ACCESS
        Dim grfAccessPermissions As Integer
        Dim grfAccessMode As Integer
        Dim grfInheritance As Integer
        Dim Trustee As TRUSTEE
    End Structure

    ''' <summary>
    ''' CharSet.Auto marshals ptstrName as a wide string on NT, matching the W entry points that
    ''' Declare Auto selects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto, Pack:=4)> Structure TRUSTEE
        Dim pMultipleTrustee As Integer
        Dim MultipleTrusteeOperation As Integer
        Dim TrusteeForm As Integer
        Dim TrusteeType As Integer
        Dim ptstrName As String
    End Structure

    ''' <summary>
    ''' Declare Auto binds to the Unicode (W) or ANSI (A) export to suit the platform.
    ''' </summary>
    Public Declare Auto Sub BuildExplicitAccessWithName Lib "AdvAPI32.DLL" (ByRef pExplicitAccess As EXPLICIT_ACCESS, _
    ByRef pTrusteeName As String, ByVal AccessPermissions As Integer, ByVal AccessMode As Short, ByVal Inheritance As Integer)

    Public Declare Auto Function SetEntriesInAcl Lib "AdvAPI32.DLL" (ByVal cCountOfExplicitEntries As Integer, _
    ByRef pListOfExplicitEntries As EXPLICIT_ACCESS, ByVal OldAcl As IntPtr, _
    ByRef NewAcl As IntPtr) As Integer

    Public Declare Auto Function GetNamedSecurityInfo Lib "AdvAPI32.DLL" (ByRef pObjectName As String, _
    ByVal ObjectType As Integer, ByVal SecurityInfo As Integer, ByRef ppsidOwner As IntPtr, _
    ByRef ppsidGroup As IntPtr, ByRef ppDacl As IntPtr, ByRef ppSacl As IntPtr, _
    ByRef ppSecurityDescriptor As IntPtr) As Integer

    Public Declare Auto Function SetNamedSecurityInfo Lib "AdvAPI32.DLL" (ByRef pObjectName As String, _
    ByVal ObjectType As Integer, ByVal SecurityInfo As Integer, ByVal psidOwner As IntPtr, _
    ByVal psidGroup As IntPtr, ByVal pDacl As IntPtr, ByVal pSacl As IntPtr) As Integer

    ''' <summary>
    ''' Returns zero when the memory is freed.
    ''' </summary>
    Public Declare Function LocalFree Lib "kernel32" (ByVal hMem As IntPtr) As Integer

End Class

Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports Microsoft.Win32

''' <summary>
''' Wraps the Win32 security API (advapi32 and kernel32) and the .NET access-control classes. It
''' names well-known groups, reads and edits the DACL and owner of files, registry keys and
''' services, and switches token privileges. The Win32 paths return a Win32 error code where 0 means
''' success, while the ...Net paths return True or False and swallow exceptions. Most Win32 helpers
''' log each API step through AddLog using the strL_Authorization_* strings.
''' </summary>
Module m_Authorization
    ''' <summary>
    ''' Win32 codes compared with API results and Err().LastDllError. 87 is returned directly for an
    ''' empty object name. 122 is the expected failure of a size-probing first lookup call.
    ''' </summary>
    Private Const ERROR_SUCCESS As Long = 0
    Private Const ERROR_INVALID_PARAMETER As Integer = 87
    Private Const ERROR_INSUFFICIENT_BUFFER As Long = 122
    ''' <summary>
    ''' AdjustTokenPrivileges can report success while a privilege was not assigned, leaving this
    ''' code as the last error, so SetPrivilege tests it separately.
    ''' </summary>
    Private Const ERROR_NOT_ALL_ASSIGNED As Integer = 1300

    ''' <summary>
    ''' VB Declare statements marshal with SetLastError on, so after any of these calls
    ''' Err().LastDllError holds the Win32 error the function set.
    ''' </summary>
    Private Declare Function CloseHandle Lib "KERNEL32" (ByVal hObject As IntPtr) As Boolean
    ''' <summary>
    ''' Releases blocks the security API allocates for the caller, such as the descriptor from
    ''' GetNamedSecurityInfo and the ACL from SetEntriesInAcl.
    ''' </summary>
    Private Declare Function LocalFree Lib "KERNEL32" (ByVal hMem As IntPtr) As IntPtr

    Declare Function AddAccessAllowedAce Lib "advapi32.dll" (ByVal pAcl As IntPtr, ByVal dwAclRevision As Int32, _
        ByVal AccessMask As Int32, ByVal pSid As IntPtr) As Boolean
    Declare Function AddAccessDeniedAce Lib "advapi32.dll" (ByVal pAcl As IntPtr, ByVal dwAclRevision As Int32, _
        ByVal AccessMask As Int32, ByVal pSid As IntPtr) As Boolean
    Declare Function AddAce Lib "advapi32.dll" (ByVal pAcl As IntPtr, ByVal dwAclRevision As Int32, _
        ByVal dwStartingAceIndex As Int32, ByVal pAceList As IntPtr, ByVal nAceListLength As Int32) As Boolean
    ''' <summary>
    ''' NewState and PreviousState use the flattened one-entry TOKEN_PRIVILEGES below, so one call
    ''' adjusts exactly one privilege.
    ''' </summary>
    Declare Function AdjustTokenPrivileges Lib "advapi32" (ByVal TokenHandle As IntPtr, _
        ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Integer, _
        ByRef PreviousState As TOKEN_PRIVILEGES, ByRef ReturnLength As Integer) As Boolean
    ''' <summary>
    ''' The authority goes by reference as its 6-byte structure, and the eight subauthorities go by
    ''' value; only the first nSubAuthorityCount are used and the rest are passed as 0. The SID is
    ''' allocated by the system and is released with FreeSid.
    ''' </summary>
    Declare Function AllocateAndInitializeSid Lib "advapi32.dll" (ByRef pIdentifierAuthority As SID_IDENTIFIER_AUTHORITY, _
        ByVal nSubAuthorityCount As Byte, ByVal nSubAuthority0 As Int32, ByVal nSubAuthority1 As Int32, _
        ByVal nSubAuthority2 As Int32, ByVal nSubAuthority3 As Int32, ByVal nSubAuthority4 As Int32, _
        ByVal nSubAuthority5 As Int32, ByVal nSubAuthority6 As Int32, ByVal nSubAuthority7 As Int32, ByRef lpPSid As IntPtr) As Boolean
    Declare Unicode Sub BuildExplicitAccessWithName Lib "advapi32.dll" Alias "BuildExplicitAccessWithNameW" (ByRef pExplicitAccess As EXPLICIT_ACCESS, _
        ByVal pTrusteeName As String, ByVal AccessPermissions As Int32, ByVal AccessMode As ACCESS_MODE, _
        ByVal Inheritance As Int32)
    Declare Unicode Sub BuildTrusteeWithName Lib "advapi32.dll" Alias "BuildTrusteeWithNameW" (ByRef pTrustee As TRUSTEE, _
        ByVal pName As String)
    ''' <summary>
    ''' The descriptor returned in SecurityDescriptor is allocated by the system and is released
    ''' with LocalFree. The optional size output is skipped by passing IntPtr.Zero.
    ''' </summary>
    Declare Unicode Function ConvertStringSecurityDescriptorToSecurityDescriptor Lib "advapi32.dll" Alias "ConvertStringSecurityDescriptorToSecurityDescriptorW" ( _
        ByVal StringSecurityDescriptor As String, ByVal StringSDRevision As Int32, ByRef SecurityDescriptor As IntPtr, ByVal SecurityDescriptorSize As IntPtr) As Boolean
    Declare Function DeleteAce Lib "advapi32.dll" (ByVal pAcl As IntPtr, ByVal dwAceIndex As Integer) As Boolean
    Declare Function EqualSid Lib "advapi32.dll" (ByVal pSid1 As IntPtr, ByVal pSid2 As IntPtr) As Boolean
    Declare Sub FreeSid Lib "advapi32.dll" (ByVal pSid As IntPtr)
    Declare Function GetAce Lib "advapi32.dll" (ByVal pAcl As IntPtr, ByVal dwAceIndex As Integer, _
        ByRef pAce As IntPtr) As Boolean
    Declare Function GetAclInformation Lib "advapi32.dll" (ByVal pAcl As IntPtr, _
        ByRef pAclInformation As ACL_SIZE_INFORMATION, ByVal nAclInformationLength As Integer, _
        ByVal dwAclInformationClass As ACL_INFORMATION_CLASS) As Boolean
    Declare Unicode Function GetEffectiveRightsFromAcl Lib "advapi32.dll" Alias "GetEffectiveRightsFromAclW" (ByVal pacl As IntPtr, _
        ByRef pTrustee As TRUSTEE, ByRef pAccessRights As Integer) As Integer
    Declare Function GetLengthSid Lib "advapi32.dll" (ByVal pSid As IntPtr) As Integer
    ''' <summary>
    ''' Returns a Win32 error code rather than a Boolean. The owner, group, DACL and SACL pointers
    ''' it hands back point inside ppSecurityDescriptor, so they are only usable until that block is
    ''' freed with LocalFree.
    ''' </summary>
    Declare Unicode Function GetNamedSecurityInfo Lib "advapi32.dll" Alias "GetNamedSecurityInfoW" (ByVal pObjectName As String, _
        ByVal ObjectType As SE_OBJECT_TYPE, ByVal SecurityInfo As Integer, ByRef ppsidOwner As IntPtr, _
        ByRef ppsidGroup As IntPtr, ByRef ppDacl As IntPtr, ByRef ppSacl As IntPtr, _
        ByRef ppSecurityDescriptor As IntPtr) As Integer
    ''' <summary>
    ''' The two overloads take the descriptor either as the absolute-format structure or as a byte
    ''' array holding a self-relative descriptor; IsValidSecurityDescriptor is overloaded the same
    ''' way.
    ''' </summary>
    Declare Function GetSecurityDescriptorControl Lib "advapi32.dll" (ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, _
        ByRef pControl As Short, ByRef lpdwRevision As Integer) As Boolean
    Declare Function GetSecurityDescriptorControl Lib "advapi32.dll" (ByVal pSecurityDescriptor() As Byte, _
        ByRef pControl As Short, ByRef lpdwRevision As Integer) As Boolean
    Declare Function GetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As IntPtr, _
        ByRef lpbDaclPresent As Boolean, ByRef pDacl As IntPtr, _
        ByRef lpbDaclDefaulted As Boolean) As Boolean
    Declare Function InitializeAcl Lib "advapi32.dll" (ByVal pAcl As IntPtr, ByVal nAclLength As Integer, _
        ByVal dwAclRevision As Integer) As Boolean
    Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" _
        (ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, _
        ByVal dwRevision As Integer) As Boolean
    Declare Function IsValidSecurityDescriptor Lib "advapi32.dll" (ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR) As Boolean
    Declare Function IsValidSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor() As Byte) As Boolean
    Declare Function IsValidSid Lib "advapi32.dll" (ByVal pSid As IntPtr) As Boolean
    ''' <summary>
    ''' Sid is a caller-owned byte array. cbSid is in/out and receives the required SID size in
    ''' bytes when the buffer is too small; cchReferencedDomainName likewise receives the needed
    ''' domain length in characters.
    ''' </summary>
    Declare Unicode Function LookupAccountName Lib "advapi32.dll" Alias "LookupAccountNameW" (ByVal lpSystemName As String, _
        ByVal lpAccountName As String, <MarshalAs(UnmanagedType.LPArray)> ByVal Sid() As Byte, ByRef cbSid As Integer, _
        ByVal ReferencedDomainName As String, _
        ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean
    ''' <summary>
    ''' The API writes into lpName and lpReferencedDomainName, and both counts are in/out character
    ''' counts. Callers therefore probe once with zero sizes, then allocate strings of the reported
    ''' length and call again.
    ''' </summary>
    Declare Unicode Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidW" (ByVal lpSystemName As String, _
        ByVal lpSid As IntPtr, ByVal lpName As String, ByRef cchName As Integer, ByVal lpReferencedDomainName As String, ByRef cchReferencedDomainName As Integer, _
        ByRef peUse As Integer) As Boolean
    Declare Unicode Function LookupPrivilegeValue Lib "advapi32" Alias "LookupPrivilegeValueW" (ByVal lpSystemName As String, _
        ByVal lpName As String, ByRef lpLuid As LUID) As Boolean
    Declare Function MakeSelfRelativeSD Lib "advapi32.dll" (ByRef pAbsoluteSecurityDescriptor As SECURITY_DESCRIPTOR, _
        ByVal pSelfRelativeSecurityDescriptor() As Byte, _
        ByRef lpdwBufferLength As Integer) As Boolean
    Declare Function OpenProcessToken Lib "advapi32" (ByVal ProcessHandle As IntPtr, _
        ByVal DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
    ''' <summary>
    ''' Builds a fresh ACL from OldAcl plus the given entries and returns a Win32 code; the new ACL
    ''' must be released with LocalFree. Passing one EXPLICIT_ACCESS ByRef is enough because the
    ''' count passed is 1.
    ''' </summary>
    Declare Unicode Function SetEntriesInAcl Lib "advapi32.dll" Alias "SetEntriesInAclW" _
        (ByVal cCountOfExplicitEntries As UInteger, _
        ByRef pListOfExplicitEntries As EXPLICIT_ACCESS, _
        ByVal OldAcl As IntPtr, ByRef NewAcl As IntPtr) As Integer
    ''' <summary>
    ''' Only the parts selected in SecurityInfo are applied, which is why callers pass IntPtr.Zero
    ''' for the pointers they do not set.
    ''' </summary>
    Declare Unicode Function SetNamedSecurityInfo Lib "advapi32.dll" Alias "SetNamedSecurityInfoW" _
        (ByVal pObjectName As String, ByVal ObjectType As SE_OBJECT_TYPE, _
        ByVal SecurityInfo As Integer, ByVal pSidOwner As IntPtr, ByVal psidGroup As IntPtr, _
        ByVal pDacl As IntPtr, ByVal pSacl As IntPtr) As Integer
    Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" _
        (ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, _
        ByVal bDaclPresent As Boolean, ByVal pDacl As IntPtr, _
        ByVal bDaclDefaulted As Boolean) As Boolean

    ''' <summary>
    ''' Parts of well-known SIDs: authority 1 is the world authority and 5 the NT authority. The
    ''' RIDs are 0x12 = 18 (S-1-5-18), 0x20 = 32, and 0x220/0x221 = 544/545 (S-1-5-32-544 and
    ''' S-1-5-32-545).
    ''' </summary>
    Public Const SECURITY_WORLD_SID_AUTHORITY As Integer = 1
    Public Const SECURITY_NT_AUTHORITY As Integer = 5
    Public Const SECURITY_WORLD_RID As Integer = &H0
    Public Const SECURITY_LOCAL_SYSTEM_RID As Integer = &H12
    Public Const SECURITY_BUILTIN_DOMAIN_RID As Long = &H20
    Public Const DOMAIN_ALIAS_RID_ADMINS As Long = &H220
    Public Const DOMAIN_ALIAS_RID_USERS As Long = &H221
    Public Const DOMAIN_USER_RID_ADMIN As Integer = &H1F4
    Public Const DOMAIN_USER_RID_GUEST As Integer = &H1F5
    Public Const DOMAIN_GROUP_RID_ADMINS As Integer = &H200

    ''' <summary>
    ''' Values follow the Win32 numbering from 0, so the order must not change. GRANT_ACCESS adds to
    ''' a trustee's allowed rights, SET_ACCESS discards the trustee's existing entries for the new
    ''' one, DENY_ACCESS adds a deny entry and REVOKE_ACCESS removes the trustee's allow entries.
    ''' </summary>
    Public Enum ACCESS_MODE
        NOT_USED_ACCESS = 0
        GRANT_ACCESS
        SET_ACCESS
        DENY_ACCESS
        REVOKE_ACCESS
        SET_AUDIT_SUCCESS
        SET_AUDIT_FAILURE
    End Enum

    ''' <summary>
    ''' Same layout as the Win32 EXPLICIT_ACCESS read by SetEntriesInAcl, with the TRUSTEE embedded
    ''' by value.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure EXPLICIT_ACCESS
        Public grfAccessPermissions As Integer
        Public grfAccessMode As ACCESS_MODE
        Public grfInheritance As Integer
        Public pTrustee As TRUSTEE
    End Structure
    ''' <summary>
    ''' Inheritance flags are separate bits, so callers combine them with +. CONTAINER_INHERIT_ACE +
    ''' OBJECT_INHERIT_ACE is 3, letting both subfolders or subkeys and files inherit the entry.
    ''' </summary>
    Public Const NO_INHERITANCE As Integer = &H0
    Public Const CONTAINER_INHERIT_ACE As Integer = &H2
    Public Const OBJECT_INHERIT_ACE As Integer = &H1

    ''' <summary>
    ''' With CharSet.Unicode, ptstrName is marshalled as a pointer to a UTF-16 string, matching the
    ''' W API variants. With TrusteeForm set to TRUSTEE_IS_NAME, that pointer is read as an account
    ''' name.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure TRUSTEE
        Public pMultipleTrustee As IntPtr
        Public MultipleTrusteeOperation As MULTIPLE_TRUSTEE_OPERATION
        Public TrusteeForm As TRUSTEE_FORM
        Public TrusteeType As TRUSTEE_TYPE
        Public ptstrName As String
    End Structure

    ''' <summary>
    ''' These enumerations start at 0 in Win32 order, so members must keep this order.
    ''' </summary>
    Public Enum TRUSTEE_FORM
        TRUSTEE_IS_SID
        TRUSTEE_IS_NAME
        TRUSTEE_BAD_FORM
        TRUSTEE_IS_OBJECTS_AND_SID
        TRUSTEE_IS_OBJECTS_AND_NAME
    End Enum

    Public Enum TRUSTEE_TYPE
        TRUSTEE_IS_UNKNOWN
        TRUSTEE_IS_USER
        TRUSTEE_IS_GROUP
        TRUSTEE_IS_DOMAIN
        TRUSTEE_IS_ALIAS
        TRUSTEE_IS_WELL_KNOWN_GROUP
        TRUSTEE_IS_DELETED
        TRUSTEE_IS_INVALID
        TRUSTEE_IS_COMPUTER
    End Enum

    Public Enum MULTIPLE_TRUSTEE_OPERATION
        NO_MULTIPLE_TRUSTEE
        TRUSTEE_IS_IMPERSONATE
    End Enum

    ''' <summary>
    ''' Member order gives the Win32 values: SE_FILE_OBJECT 1, SE_SERVICE 2 and SE_REGISTRY_KEY 4.
    ''' The WOW64 views are 12 and 13; they pick the 32-bit or 64-bit registry view explicitly
    ''' instead of the process's own.
    ''' </summary>
    Public Enum SE_OBJECT_TYPE
        SE_UNKNOWN_OBJECT_TYPE = 0
        SE_FILE_OBJECT
        SE_SERVICE
        SE_PRINTER
        SE_REGISTRY_KEY
        SE_LMSHARE
        SE_KERNEL_OBJECT
        SE_WINDOW_OBJECT
        SE_DS_OBJECT
        SE_DS_OBJECT_ALL
        SE_PROVIDER_DEFINED_OBJECT
        SE_WMIGUID_OBJECT
        SE_REGISTRY_WOW64_32KEY
        SE_REGISTRY_WOW64_64KEY
    End Enum

    ''' <summary>
    ''' SE_SELF_RELATIVE marks a descriptor stored as one block with offsets, the form
    ''' MakeSelfRelativeSD produces. The revision constants are the values InitializeAcl,
    ''' InitializeSecurityDescriptor and the SDDL conversion expect.
    ''' </summary>
    Public Const SE_SELF_RELATIVE As Integer = &H8000
    Public Const ACL_REVISION As Integer = 2
    Public Const SECURITY_DESCRIPTOR_REVISION As Integer = 1
    Public Const SDDL_REVISION_1 As Integer = 1

    ''' <summary>
    ''' Absolute-format descriptor: owner, group and ACLs are pointers to separate memory, not
    ''' offsets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SECURITY_DESCRIPTOR
        Public Revision As Byte
        Public Sbz1 As Byte
        Public Control As Short
        Public Owner As IntPtr
        Public Group As IntPtr
        Public Sacl As IntPtr
        Public Dacl As IntPtr
    End Structure

    ''' <summary>
    ''' Six bytes held inline by ByValArray. The value is big-endian, so a small authority such as 5
    ''' sits in the last byte with the first five bytes 0.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure SID_IDENTIFIER_AUTHORITY
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Public Value() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)> Public Structure LUID
        Public LowPart As Integer
        Public HighPart As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Public Structure LUID_AND_ATTRIBUTES
        Public pLuid As LUID
        Public Attributes As Integer
    End Structure

    ''' <summary>
    ''' Flattened TOKEN_PRIVILEGES with room for exactly one entry: 4 bytes of count, 8 of LUID and
    ''' 4 of attributes, 16 bytes in all.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public pLuid As LUID
        Public Attributes As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Public Structure ACL
        Public AclRevision As Byte
        Public Sbz1 As Byte
        Public AclSize As Short
        Public AceCount As Short
        Public Sbz2 As Short
    End Structure

    ''' <summary>
    ''' Starts at 1 to match the Win32 ACL_INFORMATION_CLASS values.
    ''' </summary>
    Public Enum ACL_INFORMATION_CLASS
        AclRevisionInformation = 1
        AclSizeInformation
    End Enum

    ''' <summary>
    ''' Filled by GetAclInformation when called with AclSizeInformation.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure ACL_SIZE_INFORMATION
        Public AceCount As Integer
        Public AclBytesInUse As Integer
        Public AclBytesFree As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Public Structure ACE_HEADER
        Public AceType As Byte
        Public AceFlags As Byte
        Public AceSize As Short
    End Structure

    ''' <summary>
    ''' SidStart is only the first four bytes of a variable-length SID that runs on past the
    ''' structure. These types are overlays on ACL memory, not complete copies of an ACE.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure ACCESS_ALLOWED_ACE
        Public Header As ACE_HEADER
        Public Mask As Integer
        Public SidStart As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> Public Structure ACCESS_DENIED_ACE
        Public Header As ACE_HEADER
        Public Mask As Integer
        Public SidStart As Integer
    End Structure

    ''' <summary>
    ''' Values of ACE_HEADER.AceType: 0 for an allow entry and 1 for a deny entry.
    ''' </summary>
    Public Const ACCESS_ALLOWED_ACE_TYPE As Byte = 0
    Public Const ACCESS_DENIED_ACE_TYPE As Byte = &H1S

    'File and Registry Key Security Descriptors:
    Public Const DACL_SECURITY_INFORMATION As Long = &H4
    ''' <summary>
    ''' Bits for the SecurityInfo argument: 1 selects the owner, and 4 (DACL_SECURITY_INFORMATION
    ''' above) selects the DACL.
    ''' </summary>
    Public Const OWNER_SECURITY_INFORMATION As Integer = &H1
    ''' <summary>
    ''' Generic rights are mapped by the system to object-specific rights. GENERIC_READ and
    ''' GENERIC_EXECUTE share no bits, so GENERIC_READ + GENERIC_EXECUTE equals their bitwise Or,
    ''' 0xA0000000.
    ''' </summary>
    Public Const GENERIC_ALL As Integer = &H10000000
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_EXECUTE As Integer = &H20000000

    ''' <summary>
    ''' Rights asked for on the process token; SetPrivilege needs TOKEN_ADJUST_PRIVILEGES, and
    ''' TOKEN_QUERY is requested with it.
    ''' </summary>
    Public Const TOKEN_QUERY As Integer = 8
    Public Const TOKEN_ADJUST_PRIVILEGES As Integer = 32

    ''' <summary>
    ''' Attribute bit for an enabled privilege; SetPrivilege writes 0 instead to disable one.
    ''' </summary>
    Public Const SE_PRIVILEGE_ENABLED As Integer = 2

    'Security Privileges
    Public Const SE_BACKUP_NAME As String = "SeBackupPrivilege"
    ''' <summary>
    ''' The owner-changing functions enable both privileges. Take-ownership lets an object be opened
    ''' for an owner change, and restore lets any account, not only the caller, be named owner.
    ''' </summary>
    Public Const SE_RESTORE_NAME As String = "SeRestorePrivilege"
    Public Const SE_SHUTDOWN_NAME As String = "SeShutdownPrivilege"
    Public Const SE_TAKE_OWNERSHIP_NAME As String = "SeTakeOwnershipPrivilege"

    ''' <summary>
    ''' Service rights; 0x20 is the stop right that the NTService_* functions toggle and test.
    ''' </summary>
    Public Const SERVICE_START As Long = &H10
    Public Const SERVICE_STOP As Long = &H20

    ''' <summary>
    ''' Builds the SID for one of four fixed group names, then asks DisplayNameOfSid for its account
    ''' name on this machine and returns it. That name need not equal GroupName. Any other
    ''' GroupName, or a failed allocation or lookup, returns "" without the UsersGroupName log line.
    ''' </summary>
    Function ConstructUniversalAndNTWellKnownSids(ByVal GroupName As String) As String
        Dim pSID As IntPtr

        Dim uds As New SID_IDENTIFIER_AUTHORITY
        Dim ds() As Byte

        Dim UsersGroupName As String = ""

        Select Case GroupName
            Case "SYSTEM"
                'S-1-5-18	Local System	The operating system. This group is used internally. Services and Windows NT components execute under the Local System security context. Because the operating system trusts the Local System account completely, Local System has a superset of the privileges held by Administrators.
                ReDim ds(5)
                ' ds is the identifier authority, bytes 0 0 0 0 0 5 for the NT authority. With the
                ' single subauthority 0x12 below it forms S-1-5-18.
                ds(0) = 0
                ds(1) = 0
                ds(2) = 0
                ds(3) = 0
                ds(4) = 0
                ds(5) = SECURITY_NT_AUTHORITY
                uds.Value = ds
                ' The SID stays allocated until DisplayNameOfSid has read it, and only then is
                ' released with FreeSid.
                If AllocateAndInitializeSid(uds, 1, SECURITY_LOCAL_SYSTEM_RID, _
                    0, 0, 0, _
                    0, 0, 0, 0, pSID) Then
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Done))
                    ' DisplayNameOfSid takes the SID address as a Long and rebuilds the IntPtr
                    ' from it, so 64-bit addresses pass through intact.
                    UsersGroupName = DisplayNameOfSid(pSID.ToInt64)
                    FreeSid(pSID)
                Else
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIError)
                End If
            Case "Everyone"
                'S-1-1-0	World (Everyone)	This group includes all users in all domains. For Windows XP and for Windows 2000 with SP3, this group does not include anonymous users—before XP SP2, it included anonymous users.
                ReDim ds(5)
                ds(0) = 0
                ds(1) = 0
                ds(2) = 0
                ds(3) = 0
                ds(4) = 0
                ' Authority 1 with the one subauthority 0 makes S-1-1-0.
                ds(5) = SECURITY_WORLD_SID_AUTHORITY
                uds.Value = ds
                If AllocateAndInitializeSid(uds, 1, SECURITY_WORLD_RID, _
                    0, 0, 0, _
                    0, 0, 0, 0, pSID) Then
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Done))
                    UsersGroupName = DisplayNameOfSid(pSID.ToInt64)
                    FreeSid(pSID)
                Else
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIError)
                End If
            Case "Administrators"
                'S-1-5-32-544	BUILTIN\Administrators	A built-in group. After the initial installation of the operating system, the only member of the group is the Administrator account. When a computer joins a domain, the Domain Admins group is added to the Administrators group. When a server becomes a domain controller, the Enterprise Admins group also is added to the Administrators group.
                ReDim ds(5)
                ds(0) = 0
                ds(1) = 0
                ds(2) = 0
                ds(3) = 0
                ds(4) = 0
                ds(5) = SECURITY_NT_AUTHORITY
                uds.Value = ds
                ' Two subauthorities, 32 then 544, under the NT authority make S-1-5-32-544.
                If AllocateAndInitializeSid(uds, 2, SECURITY_BUILTIN_DOMAIN_RID, _
                    DOMAIN_ALIAS_RID_ADMINS, 0, 0, _
                    0, 0, 0, 0, pSID) Then
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Done))
                    UsersGroupName = DisplayNameOfSid(pSID.ToInt64)
                    FreeSid(pSID)
                Else
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIError)
                End If
            Case "Users"
                'S-1-5-32-545	BUILTIN\Users	A built-in group. After the initial installation of the operating system, the only member is the Authenticated Users group. When a computer joins a domain, the Domain Users group is added to the Users group
                ReDim ds(5)
                ds(0) = 0
                ds(1) = 0
                ds(2) = 0
                ds(3) = 0
                ds(4) = 0
                ds(5) = SECURITY_NT_AUTHORITY
                uds.Value = ds
                ' As for Administrators, but with 545 as second subauthority, making S-1-5-32-545.
                If AllocateAndInitializeSid(uds, 2, SECURITY_BUILTIN_DOMAIN_RID, _
                    DOMAIN_ALIAS_RID_USERS, 0, 0, _
                    0, 0, 0, 0, pSID) Then
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Done))
                    UsersGroupName = DisplayNameOfSid(pSID.ToInt64)
                    FreeSid(pSID)
                Else
                    AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AllocateAndInitializeSid... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIError)
                End If
        End Select
        ' The function returns "" on every failure, and callers pass that value straight on as a
        ' trustee name.
        If UsersGroupName <> "" Then
            AddLog("    " & strL_Authorization_UsersGroupName & ": " & UsersGroupName & " ...OK")
        End If
        Return UsersGroupName
    End Function

    ''' <summary>
    ''' Resolves a SID address to an account name with two LookupAccountSid calls. The first, with
    ''' zero sizes, only reports the lengths needed; the second fills the strings. Only the account
    ''' name is returned; the domain name is fetched but dropped. Each failure is logged and returns
    ''' "".
    ''' </summary>
    Public Function DisplayNameOfSid(ByVal lSid As Long) As String
        Dim cbName As Integer
        Dim cbSid As Integer
        Dim peUse As Integer
        Dim accountName As String = ""
        Dim domainName As String = ""
        ' Query length of returned strings.
        If Not LookupAccountSid(Nothing, New IntPtr(lSid), accountName, cbName, _
            domainName, cbSid, peUse) And Not (Err().LastDllError = ERROR_INSUFFICIENT_BUFFER) Then
            AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " LookupAccountSid... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIError)
            Return ""
        Else
            ' Expect ERROR_INSUFFICIENT_BUFFER.
            accountName = Space(cbName - 1)
            domainName = Space(cbSid - 1)
            If LookupAccountSid(Nothing, New IntPtr(lSid), accountName, cbName, _
                domainName, cbSid, peUse) Then
                AddLog("    " & strL_Authorization_CallingDoneFailed_Calling & " LookupAccountSid... " & strL_Authorization_CallingDoneFailed_Done)
                Return accountName
            Else
                AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " LookupAccountSid... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIError)
                Return ""
            End If
        End If ' If lookupAccountSid... ERROR_INSUFFICIENT_BUFFER
    End Function 'DisplayNameOfSid

    ''' <summary>
    ''' Merges one trustee entry into a named object's DACL, with the trustee given by name. It
    ''' reads the DACL with GetNamedSecurityInfo, builds a merged copy with SetEntriesInAcl and
    ''' writes it back with SetNamedSecurityInfo, logging each step. The result is the Win32 code of
    ''' the first failing step, or 0 when all three succeed.
    ''' </summary>
    Public Function AddAceToObjectsSecurityDescriptor(ByVal pszObjName As String, ByVal ObjectType As SE_OBJECT_TYPE, _
        ByVal pszTrustee As String, ByVal dwAccessRights As Integer, ByVal AccessMode As ACCESS_MODE, _
        ByVal dwInheritance As Integer) As Integer
        Dim dwRes As Integer

        Dim ea As New EXPLICIT_ACCESS
        Dim pNewDACL As IntPtr = Nothing 'New ACL
        Dim pOldDACL As IntPtr = Nothing 'existing ACL pointer
        Dim pSD As IntPtr = Nothing 'Security Descriptor pointer

        ' An empty name is rejected with 87 before any API call, so nothing is logged or
        ' allocated.
        If (pszObjName = "") Then 'Then, invalid parameters...
            Return ERROR_INVALID_PARAMETER
        End If

        '    Get a pointer to the object's DACL.
        dwRes = GetNamedSecurityInfo(pszObjName, ObjectType, _
            DACL_SECURITY_INFORMATION, IntPtr.Zero, IntPtr.Zero, pOldDACL, IntPtr.Zero, pSD)
        If (dwRes <> ERROR_SUCCESS) Then
            AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " GetNamedSecurityInfo... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else
            AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " GetNamedSecurityInfo... " & strL_Authorization_CallingDoneFailed_Done))

            ' Initialize an EXPLICIT_ACCESS structure for the new ACE.
            ' Initialize a trustee structure.
            ea.grfAccessPermissions = dwAccessRights
            ea.grfAccessMode = AccessMode
            ea.grfInheritance = dwInheritance
            ea.pTrustee.pMultipleTrustee = IntPtr.Zero 'multiple trustees are disabled
            ea.pTrustee.MultipleTrusteeOperation = MULTIPLE_TRUSTEE_OPERATION.NO_MULTIPLE_TRUSTEE 'multiple trustees are disabled
            ea.pTrustee.TrusteeForm = TRUSTEE_FORM.TRUSTEE_IS_NAME 'the trustee is given by name
            'TRUSTEE_IS_SID = 0, TRUSTEE_IS_NAME = 1, TRUSTEE_BAD_FORM, TRUSTEE_IS_OBJECTS_AND_SID,or TRUSTEE_IS_OBJECTS_AND_NAME
            ea.pTrustee.TrusteeType = TRUSTEE_TYPE.TRUSTEE_IS_UNKNOWN
            ea.pTrustee.ptstrName = pszTrustee

            ' Create a new ACL that merges the new ACE into the existing DACL.
            dwRes = SetEntriesInAcl(1, ea, pOldDACL, pNewDACL)
            If (dwRes <> ERROR_SUCCESS) Then
                AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " SetEntriesInAcl... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
            Else
                AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " SetEntriesInAcl... " & strL_Authorization_CallingDoneFailed_Done))
                ' Attach the new ACL as the object's DACL.
                dwRes = SetNamedSecurityInfo(pszObjName, ObjectType, _
                    DACL_SECURITY_INFORMATION, IntPtr.Zero, IntPtr.Zero, _
                    pNewDACL, IntPtr.Zero)

                If (dwRes <> ERROR_SUCCESS) Then
                    AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " SetNamedSecurityInfo... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
                Else
                    AddLog("    " & Trim(strL_Authorization_CallingDoneFailed_Calling & " SetNamedSecurityInfo... " & strL_Authorization_CallingDoneFailed_Done))
                End If
            End If
        End If

        ' Both blocks are system allocations released with LocalFree. Either one stays Nothing if
        ' its step never ran, so the checks skip it.
        If (pSD <> Nothing) Then LocalFree(pSD)
        If (pNewDACL <> Nothing) Then LocalFree(pNewDACL)
        Return dwRes
    End Function 'AddAceToObjectsSecurityDescriptor

    '--------------------------------------------------------------------
    '--security descriptor access permissions check
    '--Например, если dwAccessRights == GENERIC_READ, в результате может быть
    '--dwAccessRights == GENERIC_READ+ KEY_QUERY_VALUE  , если на объект есть разрешение на чтение
    '--
    Public Function GetSecurityPermissions(ByVal pszObjName As String, ByVal ObjectType As SE_OBJECT_TYPE, _
    ByVal pszTrustee As String, ByRef dwAccessRights As Integer) As Integer
        'API reference is here: 
        'http://msdn.microsoft.com/en-us/library/windows/desktop/aa446630(v=vs.85).aspx
        '--
        Dim TRUSTEE As TRUSTEE
        '--
        Dim pDACL As System.IntPtr
        ' Computes the rights the named trustee effectively gets from the object's DACL and
        ' returns them in dwAccessRights, with the Win32 code as the result. dwAccessRights is
        ' written only if GetNamedSecurityInfo succeeds, so on failure it keeps the caller's
        ' value.
        Dim pSD As System.IntPtr
        Dim dwRes As Integer
        '--
        If pszObjName = "" Then
            Return ERROR_INVALID_PARAMETER
        End If
        ' first get a pointer to the DACL in the security descriptor  (File System permissions, not shared permissions)
        dwRes = GetNamedSecurityInfo(pszObjName, ObjectType, DACL_SECURITY_INFORMATION, _
            IntPtr.Zero, IntPtr.Zero, pDACL, IntPtr.Zero, pSD)
        ' The trustee is built by name as in AddAceToObjectsSecurityDescriptor. pDACL points
        ' inside pSD, so the rights are read before pSD is freed.
        If dwRes = 0 Then ' ERROR_SUCCESS Then
            TRUSTEE.pMultipleTrustee = System.IntPtr.Zero
            TRUSTEE.MultipleTrusteeOperation = MULTIPLE_TRUSTEE_OPERATION.NO_MULTIPLE_TRUSTEE
            TRUSTEE.TrusteeForm = TRUSTEE_FORM.TRUSTEE_IS_NAME 'The trustee structure contains the trustee's name (A pointer to a null-terminated string that contains the name of the trustee. The TrusteeForm member determines whether the pstrName member points to a SID or to a string.) 
            'TrusteeForm can be TRUSTEE_IS_SID. When TrusteeForm is TRUSTEE_IS_SID, ptstrName points to a SID.
            TRUSTEE.TrusteeType = TRUSTEE_TYPE.TRUSTEE_IS_UNKNOWN
            TRUSTEE.ptstrName = pszTrustee
            ' GetEffectiveRightsFromAcl's own code replaces the descriptor lookup's code as the
            ' function result.
            dwRes = GetEffectiveRightsFromAcl(pDACL, TRUSTEE, dwAccessRights)
        End If
        If (pSD <> Nothing) Then LocalFree(pSD)

        Return dwRes
    End Function 'GetSecurityPermissions
    '--------------------------------------------------------------------

    Function DoFullAccessFileFolder(ByVal FileFolderPath As String) As Integer
        ' Grants BUILTIN\Users full control on the file or folder, inherited by subfolders and
        ' files. The group name is looked up first, so it matches the system's own name for
        ' S-1-5-32-545. Returns the Win32 code, 0 on success.
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(FileFolderPath, SE_OBJECT_TYPE.SE_FILE_OBJECT, ConstructUniversalAndNTWellKnownSids("Users"), GENERIC_ALL, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
        If dwRes <> 0 Then
            AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AddAceToObjectsSecurityDescriptor... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else 'If (dwRes <> 0) Then
            AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AddAceToObjectsSecurityDescriptor... " & strL_Authorization_CallingDoneFailed_Done))
        End If 'If (dwRes <> 0) Then
        Return dwRes
    End Function 'DoFullAccessFileFolder
    ''' <summary>
    ''' REVOKE_ACCESS with rights 0 and no inheritance removes the Users group's allow entries from
    ''' the path's DACL. The result and logging follow DoFullAccessFileFolder, but the log text is
    ''' fixed English.
    ''' </summary>
    Function RevokeAccessFileFolder(ByVal FileFolderPath As String) As Integer
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(FileFolderPath, SE_OBJECT_TYPE.SE_FILE_OBJECT, ConstructUniversalAndNTWellKnownSids("Users"), 0, ACCESS_MODE.REVOKE_ACCESS, NO_INHERITANCE)
        If dwRes <> 0 Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Failed. Error code: " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else 'If (dwRes <> 0) Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Done.")
        End If 'If (dwRes <> 0) Then
        Return dwRes
    End Function 'RevokeAccessFileFolder

    ''' <summary>
    ''' Same as DoFullAccessFileFolder, with BUILTIN\Administrators as the trustee.
    ''' </summary>
    Function DoFullAccessFileFolder_Administrators(ByVal FileFolderPath As String) As Integer
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(FileFolderPath, SE_OBJECT_TYPE.SE_FILE_OBJECT, ConstructUniversalAndNTWellKnownSids("Administrators"), GENERIC_ALL, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
        If dwRes <> 0 Then
            AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AddAceToObjectsSecurityDescriptor... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else 'If (dwRes <> 0) Then
            AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AddAceToObjectsSecurityDescriptor... " & strL_Authorization_CallingDoneFailed_Done))
        End If 'If (dwRes <> 0) Then
        Return dwRes
    End Function 'DoFullAccessFileFolder_Administrators
    ''' <summary>
    ''' Same as RevokeAccessFileFolder, with BUILTIN\Administrators as the trustee.
    ''' </summary>
    Function RevokeAccessFileFolder_Administrators(ByVal FileFolderPath As String) As Integer
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(FileFolderPath, SE_OBJECT_TYPE.SE_FILE_OBJECT, ConstructUniversalAndNTWellKnownSids("Administrators"), 0, ACCESS_MODE.REVOKE_ACCESS, NO_INHERITANCE)
        If dwRes <> 0 Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Failed. Error code: " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else 'If (dwRes <> 0) Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Done.")
        End If 'If (dwRes <> 0) Then
        Return dwRes
    End Function 'RevokeAccessFileFolder_Administrators


    ''' <summary>
    ''' Grants Administrators read and execute (the generic mask 0xA0000000), inherited by
    ''' subfolders and files.
    ''' </summary>
    Function DoReadExecuteAccessFileFolder_Administrators(ByVal FileFolderPath As String) As Integer
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(FileFolderPath, SE_OBJECT_TYPE.SE_FILE_OBJECT, ConstructUniversalAndNTWellKnownSids("Administrators"), GENERIC_READ + GENERIC_EXECUTE, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
        If dwRes <> 0 Then
            AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AddAceToObjectsSecurityDescriptor... " & strL_Authorization_CallingDoneFailed_Failed & " " & strL_Authorization_ErrorCode) & ": " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else 'If (dwRes <> 0) Then
            AddLog("  " & Trim(strL_Authorization_CallingDoneFailed_Calling & " AddAceToObjectsSecurityDescriptor... " & strL_Authorization_CallingDoneFailed_Done))
        End If 'If (dwRes <> 0) Then
        Return dwRes
    End Function 'DoReadExecuteAccessFileFolder_Administrators

    ''' <summary>
    ''' Grants Users full control on a registry key in the process's default registry view,
    ''' inherited by subkeys.
    ''' </summary>
    Function DoFullAccessRegistryEntry(ByVal RegistryPath As String) As Integer
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_KEY, ConstructUniversalAndNTWellKnownSids("Users"), GENERIC_ALL, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
        If dwRes <> 0 Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Failed. Error code: " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else 'If (dwRes <> 0) Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Done.")
        End If 'If (dwRes <> 0) Then
        Return dwRes
    End Function 'DoFullAccessRegistryEntry

    ''' <summary>
    ''' Grants Users read access on a registry key and reports failure through err_text instead of
    ''' the log. reg64 wins when both flags are set, and with neither the default view is used.
    ''' err_text is written only on failure.
    ''' </summary>
    Function DoReadAccessUsersRegistryEntry(ByVal RegistryPath As String, Optional ByVal reg64 As Boolean = False, _
                                            Optional ByVal reg32 As Boolean = False, Optional ByRef err_text As String = Nothing) As Boolean
        Dim dwRes As Integer
        If reg64 Then
            dwRes = AddAceToObjectsSecurityDescriptor(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_WOW64_64KEY, ConstructUniversalAndNTWellKnownSids("Users"), GENERIC_READ, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
        Else
            If reg32 Then
                dwRes = AddAceToObjectsSecurityDescriptor(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_WOW64_32KEY, ConstructUniversalAndNTWellKnownSids("Users"), GENERIC_READ, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
            Else
                dwRes = AddAceToObjectsSecurityDescriptor(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_KEY, ConstructUniversalAndNTWellKnownSids("Users"), GENERIC_READ, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
            End If
        End If
        If dwRes <> 0 Then
            err_text = "Error code: " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes)
            Return False
        End If 'If (dwRes <> 0) Then
        Return True
    End Function 'DoReadAccessUsersRegistryEntry

    ''' <summary>
    ''' Grants Users the given rights mask on a service, with no inheritance.
    ''' </summary>
    Function DoAccessNTService(ByVal ServiceName As String, ByVal dwAccessRights As Integer) As Integer
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(ServiceName, SE_OBJECT_TYPE.SE_SERVICE, ConstructUniversalAndNTWellKnownSids("Users"), dwAccessRights, ACCESS_MODE.GRANT_ACCESS, NO_INHERITANCE)
        If dwRes <> 0 Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Failed. Error code: " & m_CommonFunctions.RaiseAPIErrorByNumber(dwRes))
        Else 'If (dwRes <> 0) Then
            AddLog("  Calling AddAceToObjectsSecurityDescriptor... Done.")
        End If 'If (dwRes <> 0) Then
        Return dwRes
    End Function 'DoAccessNTService

    ''' <summary>
    ''' Controls whether Users may stop a service. By default it merges a single grant or deny entry
    ''' for SERVICE_STOP. With UseSetAccess it reads Users' effective rights, sets or clears the
    ''' stop bit, and writes the full mask back with SET_ACCESS. For example, effective rights 0x10
    ''' become 0x30 when allowing and stay 0x10 when denying.
    ''' </summary>
    Function NTService_AllowStopByAll(ByVal ServiceName As String, Optional ByVal AllowStop As Boolean = True, Optional ByVal UseSetAccess As Boolean = False) As Integer
        Dim dwRes As Integer
        Dim dwAccess As Integer
        If Not UseSetAccess Then
            ' IIf evaluates both branches and returns Object, hence the CType back to ACCESS_MODE.
            dwRes = AddAceToObjectsSecurityDescriptor(ServiceName, SE_OBJECT_TYPE.SE_SERVICE, ConstructUniversalAndNTWellKnownSids("Users"), SERVICE_STOP, _
                CType(IIf(AllowStop, ACCESS_MODE.GRANT_ACCESS, ACCESS_MODE.DENY_ACCESS), ACCESS_MODE), NO_INHERITANCE)
        Else
            dwRes = GetSecurityPermissions(ServiceName, SE_OBJECT_TYPE.SE_SERVICE, ConstructUniversalAndNTWellKnownSids("Users"), dwAccess)
            If dwRes = ERROR_SUCCESS Then
                If AllowStop Then
                    dwAccess = dwAccess Or SERVICE_STOP
                Else
                    dwAccess = dwAccess And Not SERVICE_STOP
                End If
                dwRes = AddAceToObjectsSecurityDescriptor(ServiceName, SE_OBJECT_TYPE.SE_SERVICE, ConstructUniversalAndNTWellKnownSids("Users"), dwAccess, _
                    ACCESS_MODE.SET_ACCESS, NO_INHERITANCE)
            End If
        End If
        Return dwRes
    End Function 'NTService_AllowStopByAll

    ''' <summary>
    ''' Returns Users' effective rights on a service in dwAccessMask, with the Win32 code as result.
    ''' </summary>
    Function NTService_QueryAccessAll(ByVal ServiceName As String, ByRef dwAccessMask As Integer) As Integer
        Return GetSecurityPermissions(ServiceName, SE_OBJECT_TYPE.SE_SERVICE, ConstructUniversalAndNTWellKnownSids("Users"), dwAccessMask)
    End Function 'NTService_QueryAccessAll

    ''' <summary>
    ''' Sets AllowStop to True when Users' effective rights include SERVICE_STOP. It never writes
    ''' False, so the caller's initial value stands when the bit is clear or the lookup fails.
    ''' </summary>
    Function NTService_QueryStopByAll(ByVal ServiceName As String, ByRef AllowStop As Boolean) As Integer
        Dim dwRes As Integer
        Dim dwAccess As Integer
        dwRes = GetSecurityPermissions(ServiceName, SE_OBJECT_TYPE.SE_SERVICE, ConstructUniversalAndNTWellKnownSids("Users"), dwAccess)
        If dwRes = ERROR_SUCCESS Then
            If (dwAccess And SERVICE_STOP) <> 0 Then
                AllowStop = True
            End If
        End If
        Return dwRes
    End Function 'NTService_QueryStopByAll

    ''' <summary>
    ''' Finds an object's owner and returns its account and domain names through AcctName and
    ''' DomainName. The owner SID points inside pSD, so both LookupAccountSid calls run before pSD
    ''' is freed. The result is 87 for an empty name, the GetNamedSecurityInfo code, or the last
    ''' error of a failed lookup; 0 means both names were filled.
    ''' </summary>
    Function GetSecurityOwner(ByVal pszObjName As String, ByVal ObjectType As SE_OBJECT_TYPE, ByRef AcctName As String, ByRef DomainName As String) As Integer
        ' IN:    Name/type of target object
        ' OUT:   Account name and domain under which owner is known
        '------------------------------------------------------------
        Dim dwRtnCode As Integer
        Dim accountNameSize As Integer
        Dim domainNameSize As Integer
        Dim lookupRet As Boolean
        Dim peUse As Integer
        Dim pSD As IntPtr 'Security Descriptor pointer

        Dim ptrSecurityHandle1 As IntPtr 'Owner SID pointer
        '------------------------------------------------------------
        If pszObjName = "" Then 'Then, invalid parameters...
            Return ERROR_INVALID_PARAMETER
        End If
        dwRtnCode = GetNamedSecurityInfo(pszObjName, ObjectType, _
            OWNER_SECURITY_INFORMATION, _
            ptrSecurityHandle1, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, pSD)
        If dwRtnCode = 0 Then
            ' First call to LookupAccountSid to get the buffer sizes.
            lookupRet = LookupAccountSid(Nothing, ptrSecurityHandle1, _
                      AcctName, accountNameSize, DomainName, domainNameSize, _
                      peUse)
            ' The first call is expected to fail with ERROR_INSUFFICIENT_BUFFER after storing both
            ' lengths; any other failure ends with that error.
            If Not lookupRet And Not (Err().LastDllError = ERROR_INSUFFICIENT_BUFFER) Then
                dwRtnCode = Err().LastDllError
            Else
                ' need some extra room at the end of Strings 
                AcctName = Space(accountNameSize - 1)
                DomainName = Space(domainNameSize - 1)
                ' Second call to LookupAccountSid gets the account and 
                '     domain names. 
                lookupRet = LookupAccountSid(Nothing, ptrSecurityHandle1, _
                          AcctName, accountNameSize, _
                          DomainName, domainNameSize, peUse)

                If lookupRet = False Then
                    dwRtnCode = Err().LastDllError
                End If
            End If
        End If
        If (pSD <> Nothing) Then LocalFree(pSD)
        Return dwRtnCode
    End Function ' GetSecurityOwner

    ''' <summary>
    ''' Enables or disables one named privilege on an already opened token and returns 0 or a Win32
    ''' error. The name is turned into its local LUID, then applied as a one-entry TOKEN_PRIVILEGES.
    ''' The token must have been opened with TOKEN_ADJUST_PRIVILEGES.
    ''' </summary>
    Function SetPrivilege(ByVal hToken As IntPtr, ByVal lpszPrivilege As String, ByVal bEnablePrivilege As Boolean) As Integer
        Dim tpPrevious As TOKEN_PRIVILEGES
        Dim tp As TOKEN_PRIVILEGES
        Dim luid As LUID
        Dim err_code As Integer

        ' An empty system name means the local machine.
        If Not LookupPrivilegeValue("", lpszPrivilege, luid) Then
            err_code = Err().LastDllError
            Return err_code
        End If

        ' tpPrevious carries the new state, and tp receives the previous state.
        tpPrevious.PrivilegeCount = 1
        tpPrevious.pLuid = luid
        If bEnablePrivilege Then
            tpPrevious.Attributes = SE_PRIVILEGE_ENABLED
        Else
            tpPrevious.Attributes = 0
        End If

        ' Lengths are 4 bytes of count plus 12 per entry (8-byte LUID and 4-byte attributes), so 4
        ' + 12 * 1 = 16 for the new state. False keeps the token's other privileges as they are.
        If Not AdjustTokenPrivileges(hToken, False, tpPrevious, 4 + 12 * tpPrevious.PrivilegeCount, tp, 4 + 12 * tp.PrivilegeCount) Then
            err_code = Err().LastDllError
            Return err_code
        End If

        ' A successful call can still leave ERROR_NOT_ALL_ASSIGNED when the token does not hold
        ' the privilege, so that case returns 1300.
        If Err().LastDllError = ERROR_NOT_ALL_ASSIGNED Then
            err_code = Err().LastDllError
            Return err_code
        End If

        Return 0
    End Function 'SetPrivilege

    ''' <summary>
    ''' Makes the named account, optionally qualified as Domain\Account, the owner of an object. It
    ''' resolves the name to a SID with LookupAccountName and enables take-ownership and restore on
    ''' the process token. It then copies the SID to unmanaged memory, applies it with
    ''' SetNamedSecurityInfo and switches both privileges off. Returns 0 or the first Win32 error
    ''' met.
    ''' </summary>
    Function SetSecurityOwner(ByVal pszObjName As String, ByVal ObjectType As SE_OBJECT_TYPE, ByVal AcctName As String, Optional ByVal DomnName As String = "") As Integer
        ' IN:   Name/type of target object
        '       Account name under which caller wishes to register as owner
        Dim dwRtnCode As Integer
        Dim acctNameSize As Integer
        Dim domainNameSize As Integer
        Dim sidOwnerName As String
        Dim DomnAcctName As String
        Dim result As Boolean
        Dim peUse As Integer
        Dim accountSid() As Byte
        Dim hToken As IntPtr 'Token
        Dim NewOwnerPtr As IntPtr

        sidOwnerName = ""
        If pszObjName = "" Then
            Return ERROR_INVALID_PARAMETER
        End If
        If Len(DomnName) > 0 Then
            ' generate fully qualified account name
            DomnAcctName = DomnName & "\" & AcctName
        Else
            DomnAcctName = AcctName
        End If
        ' first call to LookupAccountName to get buffer sizes
        ReDim accountSid(1)

        result = LookupAccountName(Nothing, DomnAcctName, accountSid, acctNameSize, _
                                 sidOwnerName, domainNameSize, peUse)
        If Not result And Not (Err().LastDllError = ERROR_INSUFFICIENT_BUFFER) Then
            dwRtnCode = Err().LastDllError
            Return dwRtnCode
        Else
            ' second call to LookupAccountName to get SID
            ReDim accountSid(acctNameSize)
            ' sidOwnerName receives the referenced domain name; its reported length counts the
            ' null, hence the -1.
            sidOwnerName = Space(domainNameSize - 1)

            result = LookupAccountName(Nothing, DomnAcctName, accountSid, acctNameSize, _
                                   sidOwnerName, domainNameSize, peUse)
            If result = False Then
                Return Err().LastDllError
            End If
        End If
        ' enable SE_TAKE_OWNERSHIP_NAME || SE_RESTORE_NAME  privilege
        result = OpenProcessToken(Process.GetCurrentProcess.Handle, (TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY), hToken)
        If result = False Then
            dwRtnCode = Err().LastDllError
            Return dwRtnCode
        End If

        ' Restore is enabled only after take-ownership succeeds. If either fails, that error is
        ' returned and SetNamedSecurityInfo is not called.
        dwRtnCode = SetPrivilege(hToken, SE_TAKE_OWNERSHIP_NAME, True)
        If dwRtnCode = 0 Then
            dwRtnCode = SetPrivilege(hToken, SE_RESTORE_NAME, True)
            If dwRtnCode = 0 Then
                ' create new Owner SID buffer
                NewOwnerPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(acctNameSize)
                System.Runtime.InteropServices.Marshal.Copy(accountSid, 0, NewOwnerPtr, acctNameSize)

                ' Only OWNER_SECURITY_INFORMATION is written, so the DACL and group stay as they
                ' were.
                dwRtnCode = SetNamedSecurityInfo(pszObjName, ObjectType, OWNER_SECURITY_INFORMATION, _
                             NewOwnerPtr, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
                If dwRtnCode = 0 Then
                    ' Registration as owner has been successful.
                    ' It is logical to remove the SE_TAKE_OWNERSHIP_NAME privilege,
                    '   and now even more logical to remove SE_RESTORE_NAME privilege.
                    dwRtnCode = SetPrivilege(hToken, SE_TAKE_OWNERSHIP_NAME, False)
                    If dwRtnCode = 0 Then
                        dwRtnCode = SetPrivilege(hToken, SE_RESTORE_NAME, False)
                    End If
                End If
            End If
        End If
        If hToken <> Nothing Then
            CloseHandle(hToken)
        End If
        If Not NewOwnerPtr.Equals(0) Then
            ' free the allocated buffer
            System.Runtime.InteropServices.Marshal.FreeHGlobal(NewOwnerPtr)
        End If
        Return (dwRtnCode)
    End Function 'SetSecurityOwner

    ''' <summary>
    ''' Reads a file's or folder's owner through GetSecurityOwner.
    ''' </summary>
    Function GetFileFolderOwner(ByVal FileFolderPath As String, ByRef AcctName As String, ByRef DomainName As String) As Integer
        ' IN:    Name/type of target object
        ' OUT:   Account name and domain under which owner is known
        '------------------------------------------------------------
        Dim dwRtnCode As Integer

        dwRtnCode = GetSecurityOwner(FileFolderPath, SE_OBJECT_TYPE.SE_FILE_OBJECT, AcctName, DomainName)

        Return dwRtnCode
    End Function 'GetFileFolderOwner

    ''' <summary>
    ''' Reads a registry key's owner in the process's default view through GetSecurityOwner.
    ''' </summary>
    Function GetRegistryEntryOwner(ByVal RegistryPath As String, ByRef AcctName As String, ByRef DomainName As String) As Integer
        ' IN:    Name/type of target object
        ' OUT:   Account name and domain under which owner is known
        '------------------------------------------------------------
        Dim dwRtnCode As Integer

        dwRtnCode = GetSecurityOwner(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_KEY, AcctName, DomainName)
        Return dwRtnCode
    End Function 'GetRegistryEntryOwner

    ''' <summary>
    ''' Sets AllowSetValue to True when Administrators' effective rights on the key include
    ''' KEY_SET_VALUE. Like NTService_QueryStopByAll, it never writes False.
    ''' </summary>
    Function RegistryEntry_QuerySetValueAdmins(ByVal RegistryPath As String, ByRef AllowSetValue As Boolean) As Integer
        Dim dwRes As Integer
        Dim dwAccess As Integer
        dwRes = GetSecurityPermissions(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_KEY, ConstructUniversalAndNTWellKnownSids("Administrators"), dwAccess)
        If dwRes = ERROR_SUCCESS Then
            If (dwAccess And KEY_SET_VALUE) <> 0 Then
                AllowSetValue = True
            End If
        End If
        Return dwRes
    End Function 'RegistryEntry_QuerySetValueAdmins

    ''' <summary>
    ''' Registry counterpart of NTService_AllowStopByAll, for Administrators and KEY_SET_VALUE. It
    ''' either merges a grant or deny entry, or with UseSetAccess rewrites the whole effective mask
    ''' with the bit set or cleared. Both modes use inheritance 3, so subkeys follow.
    ''' </summary>
    Function RegistryEntry_AllowSetValueAdmins(ByVal RegistryPath As String, Optional ByVal AllowSetValue As Boolean = True, Optional ByVal UseSetAccess As Boolean = False) As Integer
        Dim dwRes As Integer
        Dim dwAccess As Integer

        If Not UseSetAccess Then
            dwRes = AddAceToObjectsSecurityDescriptor(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_KEY, ConstructUniversalAndNTWellKnownSids("Administrators"), KEY_SET_VALUE, _
                                                      CType(IIf(AllowSetValue, ACCESS_MODE.GRANT_ACCESS, ACCESS_MODE.DENY_ACCESS), ACCESS_MODE), _
                                                      CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
        Else
            dwRes = GetSecurityPermissions(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_KEY, ConstructUniversalAndNTWellKnownSids("Administrators"), dwAccess)
            If dwRes = ERROR_SUCCESS Then
                If AllowSetValue Then
                    dwAccess = dwAccess Or KEY_SET_VALUE
                Else
                    dwAccess = dwAccess And Not KEY_SET_VALUE
                End If
                dwRes = AddAceToObjectsSecurityDescriptor(RegistryPath, SE_OBJECT_TYPE.SE_REGISTRY_KEY, ConstructUniversalAndNTWellKnownSids("Administrators"), dwAccess, ACCESS_MODE.SET_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
            End If
        End If
        Return dwRes
    End Function 'RegistryEntry_AllowSetValueAdmins

    ''' <summary>
    ''' Makes Administrators the owner of a registry key and grants them full control, inherited by
    ''' subkeys. The object name comes from m_Reestr.GetRegEntryString(hKey, sSubKey). Returns False
    ''' when the 64-bit view is asked for from a 32-bit process on 64-bit Windows, or when the grant
    ''' fails; the ownership result is not checked.
    ''' </summary>
    Function ConfigureRegKeyAdminPermissions(ByVal hKey As IntPtr, ByVal sSubKey As String, Optional ByVal reg64 As Boolean = False, Optional ByVal reg32 As Boolean = False) As Boolean
        Dim reg_value_string As String
        Dim SE_OBJECT_TYPE_A As SE_OBJECT_TYPE
        Dim Administrators_Group_Name As String
        reg_value_string = m_Reestr.GetRegEntryString(hKey, sSubKey)
        Administrators_Group_Name = ConstructUniversalAndNTWellKnownSids("Administrators")
        SE_OBJECT_TYPE_A = SE_OBJECT_TYPE.SE_REGISTRY_KEY
        ' On 64-bit Windows, reg64 needs a 64-bit process, whose plain SE_REGISTRY_KEY already
        ' sees the 64-bit view; without reg64 the 32-bit view is picked explicitly. reg32 is not
        ' read here, and 32-bit Windows uses the plain key type.
        If ModuleAppSettings.sys_x64 Then
            If reg64 Then
                If ModuleAppSettings.process_x64 Then
                    SE_OBJECT_TYPE_A = SE_OBJECT_TYPE.SE_REGISTRY_KEY
                Else
                    Return False
                End If
            Else
                SE_OBJECT_TYPE_A = SE_OBJECT_TYPE.SE_REGISTRY_WOW64_32KEY
            End If
        Else
            SE_OBJECT_TYPE_A = SE_OBJECT_TYPE.SE_REGISTRY_KEY
        End If

        ' Ownership is taken first because an owner can always change the DACL, which lets the
        ' following grant go through even when the DACL gave Administrators no write rights.
        SetSecurityOwner(reg_value_string, SE_OBJECT_TYPE_A, Administrators_Group_Name)
        Dim dwRes As Integer
        dwRes = AddAceToObjectsSecurityDescriptor(reg_value_string, SE_OBJECT_TYPE_A, Administrators_Group_Name, GENERIC_ALL, ACCESS_MODE.GRANT_ACCESS, CONTAINER_INHERIT_ACE + OBJECT_INHERIT_ACE)
        If dwRes <> ERROR_SUCCESS Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' True when the current token is in BUILTIN\Administrators, checked with
    ''' WindowsPrincipal.IsInRole.
    ''' </summary>
    Public Function IsAdministrator() As Boolean
        '-----------------------------------------
        'Is Administrators Network Group check
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function 'IsAdministrator

    ''' <summary>
    ''' True when the process runs as the LocalSystem account.
    ''' </summary>
    Public Function IsLocalSystem() As Boolean
        '-----------------------------------------
        'Is Local System account check
        Return WindowsIdentity.GetCurrent().IsSystem
    End Function 'IsLocalSystem

    ''' <summary>
    ''' Managed counterpart of ConstructUniversalAndNTWellKnownSids: it builds the well-known SID
    ''' and translates it to an account string. The result includes a domain part where there is
    ''' one, such as BUILTIN\Administrators. A failed translation throws instead of returning "",
    ''' and any other GroupName returns "".
    ''' </summary>
    Public Function ConstructUniversalAndNTWellKnownSidsNet(ByVal GroupName As String) As String
        Select Case GroupName
            Case "SYSTEM"
                'S-1-5-18	Local System	The operating system. This group is used internally. Services and Windows NT components execute under the Local System security context. Because the operating system trusts the Local System account completely, Local System has a superset of the privileges held by Administrators.
                Return New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing).Translate(GetType(NTAccount)).Value
            Case "Everyone"
                'S-1-1-0	World (Everyone)	This group includes all users in all domains. For Windows XP and for Windows 2000 with SP3, this group does not include anonymous users—before XP SP2, it included anonymous users.
                Return New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).Translate(GetType(NTAccount)).Value
            Case "Administrators"
                'S-1-5-32-544	BUILTIN\Administrators	A built-in group. After the initial installation of the operating system, the only member of the group is the Administrator account. When a computer joins a domain, the Domain Admins group is added to the Administrators group. When a server becomes a domain controller, the Enterprise Admins group also is added to the Administrators group.
                Return New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing).Translate(GetType(NTAccount)).Value
            Case "Users"
                'S-1-5-32-545	BUILTIN\Users	A built-in group. After the initial installation of the operating system, the only member is the Authenticated Users group. When a computer joins a domain, the Domain Users group is added to the Users group
                Return New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing).Translate(GetType(NTAccount)).Value
        End Select
        Return ""
    End Function '.NET ConstructUniversalAndNTWellKnownSids

    ''' <summary>
    ''' Reads a subkey's owner as an account name. Any failure is caught, including a missing subkey
    ''' where OpenSubKey returns Nothing, and gives False with OwnerName unchanged.
    ''' </summary>
    Public Function GetRegistryEntryOwnerNet(Key As Microsoft.Win32.RegistryKey, SubKey As String, ByRef OwnerName As String) As Boolean
        Try
            ' ReadPermissions is enough to read the owner, and the Using block closes the key even
            ' on the early Return.
            Using subkeyStream As Microsoft.Win32.RegistryKey = Key.OpenSubKey(SubKey, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.ReadPermissions)
                ' Get a RegistrySecurity object that represents all of the access control entries.
                OwnerName = subkeyStream.GetAccessControl().GetOwner(GetType(NTAccount)).Value
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function 'GetRegistryEntryOwnerNet

    ''' <summary>
    ''' Sets a registry subkey's owner with the managed API, with take-ownership and restore enabled
    ''' on the process token around the change. The result is True only if the new owner was
    ''' written; failures of the disabling calls do not change it.
    ''' </summary>
    Public Function SetRegistryEntryOwnerNet(Key As Microsoft.Win32.RegistryKey, SubKey As String, OwnerName As String) As Boolean
        Dim res As Integer
        Dim hToken As IntPtr
        Dim success_result As Boolean = False

        If Not OpenProcessToken(Process.GetCurrentProcess.Handle, (TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY), hToken) Then
            Return False
        End If

        res = SetPrivilege(hToken, SE_TAKE_OWNERSHIP_NAME, True)
        If (res <> 0) Then
            success_result = False
        Else 'If AdjustToken...
            res = SetPrivilege(hToken, SE_RESTORE_NAME, True)
            If (res = 0) Then
                Try
                    ' Opening with TakeOwnership relies on the privilege enabled above, and
                    ' restore lets OwnerName be any account rather than only the caller.
                    Using subkeyStream As Microsoft.Win32.RegistryKey = Key.OpenSubKey(SubKey, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.TakeOwnership)
                        Dim AccessControlList As RegistrySecurity
                        AccessControlList = subkeyStream.GetAccessControl()
                        ' The NTAccount is translated to a SID here; an unknown name throws and
                        ' lands in the Catch as False.
                        AccessControlList.SetOwner(New NTAccount(OwnerName))
                        subkeyStream.SetAccessControl(AccessControlList)
                        success_result = True
                    End Using
                Catch
                    success_result = False
                End Try

                ' This runs after the Try, so both privileges are switched off whether or not the
                ' owner change worked.
                res = SetPrivilege(hToken, SE_TAKE_OWNERSHIP_NAME, False)
                If (res = 0) Then
                    res = SetPrivilege(hToken, SE_RESTORE_NAME, False)
                End If
            End If
        End If 'If AdjustToken...

        If (hToken <> Nothing) Then
            CloseHandle(hToken)
        End If

        Return success_result
    End Function 'SetRegistryEntryOwnerNet

    '--Required permissions to set ownership of a registry key
    '-- S-1-5-18 (SYSTEM): ReadKey, ChangePermissions, TakeOwnership
    '-- S-1-5-80-956008885-3418522649-1831038044-1853292631-2271478464 (trustedinstaller): FullControl
    '-- S-1-5-32-544 (Administrators): ReadKey 

    Public Function RegistryEntry_QuerySetValueAdminsNet(Key As Microsoft.Win32.RegistryKey, SubKey As String, ByRef AllowSetValue As Boolean) As Boolean
        ' Reports whether the first access rule naming BUILTIN\Administrators includes SetValue.
        ' Explicit and inherited rules are read with identities as SIDs, so the match does not
        ' depend on the group's display name. Returns True once a rule matches, or False if none
        ' does or anything throws.
        Try
            Dim adminSID As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
            Using subkeyStream As Microsoft.Win32.RegistryKey = Key.OpenSubKey(SubKey, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.ReadPermissions)
                ' Get a RegistrySecurity object that represents all of the access control entries.
                Dim AccessControlList As RegistrySecurity = subkeyStream.GetAccessControl()
                ' Get a collection of the access rules currently applied to the subkey.
                Dim AccessRuleList As AuthorizationRuleCollection = AccessControlList.GetAccessRules(True, True, GetType(SecurityIdentifier))
                For Each AppAccessRule As RegistryAccessRule In AccessRuleList
                    If AppAccessRule.IdentityReference.Equals(adminSID) Then

                        ' Or-ing SetValue (2) leaves the rights unchanged only when that bit is
                        ' already set. FullControl 0xF003F stays equal and gives True; ReadKey
                        ' 0x20019 becomes 0x2001B and gives False.
                        AllowSetValue = (AppAccessRule.RegistryRights Or RegistryRights.SetValue) = AppAccessRule.RegistryRights

                        Return True
                    End If
                Next
            End Using
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Adds or removes SetValue for Administrators on a subkey through RegistrySecurity.
    ''' AddAccessRule merges into an existing allow rule with the same inheritance, and
    ''' RemoveAccessRule takes just the SetValue bit off such a rule. Returns True after writing,
    ''' False on any exception.
    ''' </summary>
    Public Function RegistryEntry_AllowSetValueAdminsNet(Key As Microsoft.Win32.RegistryKey, SubKey As String, Optional ByVal AllowSetValue As Boolean = True) As Boolean
        Try
            'Change For Registry Key Auto-Update process:
            '1. Administrators group (S-1-5-32-544) (BuiltinAdministratorsSid = 26)
            Dim adminSID As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
            ' ChangePermissions is the right SetAccessControl needs to write the DACL back.
            Using subkeyStream As Microsoft.Win32.RegistryKey = Key.OpenSubKey(SubKey, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.ChangePermissions)
                Dim AccessControlList As RegistrySecurity = subkeyStream.GetAccessControl()
                If AllowSetValue Then
                    AccessControlList.AddAccessRule(New RegistryAccessRule(adminSID, _
                            RegistryRights.SetValue, _
                            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, _
                            PropagationFlags.None, AccessControlType.Allow))
                Else
                    AccessControlList.RemoveAccessRule(New RegistryAccessRule(adminSID, _
                            RegistryRights.SetValue, _
                            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, _
                            PropagationFlags.None, AccessControlType.Allow))
                End If
                ' Nothing changes on the key until this call; the edits above touch only the
                ' in-memory RegistrySecurity.
                subkeyStream.SetAccessControl(AccessControlList)
                Return True
            End Using
        Catch
        End Try
        Return False
    End Function 'RegistryEntry_AllowSetValueAdminsNet

    ''' <summary>
    ''' Builds SECURITY_ATTRIBUTES whose descriptor comes from an SDDL string. If the conversion
    ''' fails, every field keeps its default, so nLength is 0 and the descriptor is null. The
    ''' descriptor is system-allocated and not freed here, so it outlives this call.
    ''' </summary>
    Public Function CreateMailslotSecurityFullAccess() As m_Reestr.SECURITY_ATTRIBUTES
        Dim pMailslotSecurityDescriptor As IntPtr
        ' SDDL for a DACL (D:) with one allow entry (A), inherited by objects and containers
        ' (OICI), granting generic all (GA) to Everyone (WD).
        Dim sd_string As String = "D:(A;OICI;GA;;;WD)"
        Dim secAttr As New m_Reestr.SECURITY_ATTRIBUTES

        If ConvertStringSecurityDescriptorToSecurityDescriptor(sd_string, SDDL_REVISION_1, pMailslotSecurityDescriptor, IntPtr.Zero) Then
            ' nLength carries the unmanaged size of the structure, which Marshal.SizeOf supplies.
            secAttr.nLength = Marshal.SizeOf(secAttr)
            secAttr.lpSecurityDescriptor = pMailslotSecurityDescriptor
            secAttr.bInheritHandle = False
        End If

        Return secAttr
    End Function

    '------------------------------------------------------------------------------------
    'Translations:
    Public strL_Authorization_CallingDoneFailed_Calling As String = "Calling" ' --Calling AddLog...
    ''' <summary>
    ''' English texts from which the log lines are assembled; ApplyLanguageSettings_Authorization
    ''' replaces each one.
    ''' </summary>
    Public strL_Authorization_CallingDoneFailed_Done As String = "Done." ' --Calling AddLog...
    Public strL_Authorization_CallingDoneFailed_Failed As String = "Failed." ' --Calling AddLog...
    Public strL_Authorization_ErrorCode As String = "Error code" ' ....  Error code: " & ....
    Public strL_Authorization_UsersGroupName As String = "UsersGroupName" ' --UserGroupName...

    ''' <summary>
    ''' Loads the log texts from the Log section of the INI file at path_Language. The third
    ''' argument of each ReadIni call matches the field's initial English text. Only log lines
    ''' written after this call use the loaded texts.
    ''' </summary>
    Public Sub ApplyLanguageSettings_Authorization(ByVal path_Language As String)
        strL_Authorization_CallingDoneFailed_Calling = m_INIfiles.ReadIni("Log", "CallingDoneFailed_Calling", "Calling", path_Language)
        strL_Authorization_CallingDoneFailed_Done = m_INIfiles.ReadIni("Log", "CallingDoneFailed_Done", "Done.", path_Language)
        strL_Authorization_CallingDoneFailed_Failed = m_INIfiles.ReadIni("Log", "CallingDoneFailed_Failed", "Failed.", path_Language)
        strL_Authorization_ErrorCode = m_INIfiles.ReadIni("Log", "ErrorCode", "Error code", path_Language)
        strL_Authorization_UsersGroupName = m_INIfiles.ReadIni("Log", "UsersGroupName", "UsersGroupName", path_Language)

    End Sub
End Module

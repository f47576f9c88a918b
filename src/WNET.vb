' Wraps the mpr.dll networking calls and the ADSI WinNT provider to supply network names to the
' browser form. GetProviders and GetSubItems call WNETOE, which opens an enumeration, reads
' batches of NETRESOURCE records from an unmanaged buffer and appends each remote name to the
' shared FoundItems list. GetServers fills the same list from ADSI instead. GetParent hands a name
' and its provider to WNETGP, which asks mpr.dll for the parent resource.
Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.DirectoryServices

'*----------------------------------------------------------------
'* These declarations serving as the API which will be used
'* throughought this VB code sample
'*----------------------------------------------------------------

Public Class WNET
#Region " Structures and Enumerations "

    ''' <summary>
    ''' These enums carry the numeric constants the mpr.dll functions expect, so their values must
    ''' match the native API.
    ''' </summary>
    Private Enum RESOURCE_SCOPE As Integer

        CONNECTED = &H1
        GLOBALNET = &H2
        REMEMBERED = &H3
        RECENT = &H4
        CONTEXT = &H5

    End Enum

    Private Enum RESOURCE_TYPE As Integer

        ANY = &H0
        DISK = &H1
        PRINT = &H2
        RESERVED = &H8

    End Enum

    Private Enum RESOURCE_USAGE As Integer

        CONNECTABLE = &H1
        CONTAINER = &H2
        NOLOCALDEVICE = &H4
        SIBLING = &H8
        ATTACHED = &H10
        ''' <summary>
        ''' ALL combines 1, 2 and 16 into 0x13.
        ''' </summary>
        ALL = (CONNECTABLE Or CONTAINER Or ATTACHED)

    End Enum

    Private Enum RESOURCE_DISPLAYTYPE As Integer

        GENERIC = &H0
        DOMAIN = &H1
        SERVER = &H2
        SHARE = &H3
        FILE = &H4
        GROUP = &H5
        NETWORK = &H6
        ROOT = &H7
        SHAREADMIN = &H8
        DIRECTORY = &H9
        TREE = &HA
        NDSCONTAINER = &HB

    End Enum

    ''' <summary>
    ''' The field order matches the native structure: four 32-bit integers followed by four string
    ''' pointers. With Auto declarations and LPTStr, the strings marshal in the platform character
    ''' set. The record stepping in WNETOE depends on this layout.
    ''' </summary>
    Private Structure NETRESOURCE
        Public dwScope As RESOURCE_SCOPE
        Public dwType As RESOURCE_TYPE
        Public dwDisplayType As RESOURCE_DISPLAYTYPE
        Public dwUsage As RESOURCE_USAGE
        <MarshalAs(UnmanagedType.LPTStr)> Public lpLocalName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpRemoteName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpComment As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpProvider As String
    End Structure

    Private Enum NERR As Integer
        Success = &H0
        MORE_DATA = &HEA
        NO_BROWSER_SERVERS_FOUND = &H17CE
        INVALID_LEVEL = &H7C
        ACCESS_DENIED = &H5
        INVALID_PARAMETER = &H57
        NOT_ENOUGH_MEMORY = &H8
        NETWORK_BUSY = &H36
        BAD_NETPATH = &H35
        NO_NETWORK = &H4C6
        INVALID_HANDLE_STATE = &H649
        EXTENDED_ERROR = &H4C8
    End Enum

#End Region
    Private Declare Auto Function WNetEnumResource Lib "mpr.dll" (ByVal hEnum As IntPtr, ByRef lpcCount As Integer, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer
    Private Declare Auto Function WNetOpenEnum Lib "mpr.dll" (ByVal dwScope As RESOURCE_SCOPE, ByVal dwType As RESOURCE_TYPE, ByVal dwUsage As RESOURCE_USAGE, ByRef lpNetResource As NETRESOURCE, ByRef lphEnum As IntPtr) As Integer
    Private Declare Auto Function WNetGetResourceParent Lib "mpr.dll" (ByRef lpNetResource As NETRESOURCE, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer
    Private Declare Auto Function WNetCloseEnum Lib "mpr.dll" (ByVal hEnum As IntPtr) As Integer

    ''' <summary>
    ''' This list is shared by every public function. Each one clears it first, and ToArray copies
    ''' it out, so the next call replaces the previous results.
    ''' </summary>
    Private Shared FoundItems As ArrayList

    ''' <summary>
    ''' Appends the lpRemoteName of each child of the NETRESOURCE in o to FoundItems. It returns
    ''' False only when WNetOpenEnum fails. An exception after that point is caught, and True is
    ''' returned with the names read so far.
    ''' </summary>
    Private Shared Function WNETOE(ByVal o As Object) As Boolean
        Dim hEnum As IntPtr = Nothing
        Dim Res1, Res2 As NERR
        Dim cEntries, Cnt, BufLen As Integer
        Dim NR As NETRESOURCE
        Dim NR_Ptr As IntPtr
        Dim BufPtr As System.IntPtr
        Dim Ptr As Long
        Try
            ' When o is Nothing, CType yields a zeroed NETRESOURCE. DISK Or PRINT gives 3.
            Res1 = CType(WNetOpenEnum(RESOURCE_SCOPE.GLOBALNET, RESOURCE_TYPE.DISK Or RESOURCE_TYPE.PRINT, RESOURCE_USAGE.ALL, CType(o, NETRESOURCE), hEnum), NERR)
            If Res1 = NERR.Success Then
                BufLen = &H4000 'Bigger doesn't work.
                BufPtr = Marshal.AllocHGlobal(BufLen)
                Do
                    ' A count of -1 asks for as many entries as fit in the buffer, and the call
                    ' overwrites it with the number it actually returned.
                    cEntries = -1 'This is essential!
                    ' The size is reset because each call can overwrite BufLen.
                    BufLen = &H4000
                    Res2 = CType(WNetEnumResource(hEnum, cEntries, BufPtr, BufLen), NERR)
                    ' The loop ends on any code other than Success, including the one that signals
                    ' no more items, and also on an empty batch.
                    If (Res2 <> NERR.Success) Or (cEntries < 1) Then Exit Do
                    Ptr = BufPtr.ToInt64
                    ' The buffer begins with cEntries records back to back, each 4 integers plus
                    ' 4 pointers, Marshal.SizeOf(NR) bytes.
                    For Cnt = 0 To cEntries - 1
                        ' The address is carried as a Long so it holds 64-bit pointers. With
                        ' 8-byte pointers each record is 16 + 32 = 48 bytes, and with 4-byte
                        ' pointers it is 32 bytes.
                        NR_Ptr = New IntPtr(Ptr)
                        ' PtrToStructure copies the strings into managed strings, so they stay
                        ' valid when the buffer is refilled or freed.
                        NR = DirectCast(Marshal.PtrToStructure(NR_Ptr, GetType(NETRESOURCE)), NETRESOURCE)
                        Ptr += Marshal.SizeOf(NR)
                        FoundItems.Add(NR.lpRemoteName)
                    Next
                Loop
            Else
                Return False
            End If
        Catch Ex As Exception
        Finally
            ' The Finally block runs on every path, including Return False. It frees the buffer
            ' and closes the handle when one was opened.
            Marshal.FreeHGlobal(BufPtr)
            If hEnum <> IntPtr.Zero Then Res2 = CType(WNetCloseEnum(hEnum), NERR)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' On success the parent record is read from the start of the buffer. Otherwise NR_Result keeps
    ''' its default, and Nothing is returned.
    ''' </summary>
    Private Shared Function WNETGP(ByVal o As Object) As String
        Dim BufLen As Integer = &H4000
        Dim Res As NERR
        Dim NR_Result As NETRESOURCE
        Dim BufPtr As IntPtr = Marshal.AllocHGlobal(BufLen)
        Res = CType(WNetGetResourceParent(DirectCast(o, NETRESOURCE), BufPtr, BufLen), NERR)
        If Res = NERR.Success Then
            NR_Result = DirectCast(Marshal.PtrToStructure(BufPtr, GetType(NETRESOURCE)), NETRESOURCE)
        End If
        Marshal.FreeHGlobal(BufPtr)
        Return NR_Result.lpRemoteName
    End Function

    ''' <summary>
    ''' Keeps only the names that start with "Microsoft Windows", and throws when the enumeration
    ''' cannot be opened.
    ''' </summary>
    Shared Function GetProviders() As String()
        If FoundItems Is Nothing Then FoundItems = New ArrayList
        FoundItems.Clear()
        If WNETOE(Nothing) = True Then
            ' The loop runs backwards so that RemoveAt does not shift entries still to be checked.
            ' For [A, Microsoft Windows Network, B] it removes index 2, keeps index 1 and removes
            ' index 0.
            For Cnt As Integer = FoundItems.Count - 1 To 0 Step -1
                If FoundItems.Item(Cnt).ToString.StartsWith("Microsoft Windows") = False Then
                    FoundItems.RemoveAt(Cnt)
                End If
            Next
            Return DirectCast(FoundItems.ToArray(GetType(System.String)), String())
        Else
            Throw New Exception("Could not access resource")
        End If
    End Function

    ''' <summary>
    ''' Lists the children of the WinNT: root that pass the Computer and Domain schema filter,
    ''' disposing each entry once its name is read.
    ''' </summary>
    Shared Function GetServers() As String()
        Dim Entry As DirectoryEntry
        Dim Root As New DirectoryEntry("WinNT:")
        If FoundItems Is Nothing Then FoundItems = New ArrayList
        FoundItems.Clear()
        Root.Children.SchemaFilter.Add("Computer")
        Root.Children.SchemaFilter.Add("Domain")
        For Each Entry In Root.Children
            FoundItems.Add(Entry.Name)
            Entry.Dispose()
        Next
        Root.Dispose()
        Return DirectCast(FoundItems.ToArray(GetType(System.String)), String())
    End Function

    Shared Function GetSubItems(ByVal Server As String) As String()
        If FoundItems Is Nothing Then FoundItems = New ArrayList
        FoundItems.Clear()
        ' With CONTAINER usage and the server as lpRemoteName, WNETOE enumerates the items under
        ' that name.
        If WNETOE(New NETRESOURCE With {.lpRemoteName = Server, .dwScope = RESOURCE_SCOPE.GLOBALNET, .dwUsage = RESOURCE_USAGE.CONTAINER}) = True Then
            Return DirectCast(FoundItems.ToArray(GetType(System.String)), String())
        Else
            Throw New Exception("Could not access resource")
        End If
    End Function

    Shared Function GetParent(ByVal Item As String, ByVal Provider As String) As String
        If FoundItems Is Nothing Then FoundItems = New ArrayList
        FoundItems.Clear()
        Return WNETGP(New NETRESOURCE With {.lpRemoteName = Item, .lpProvider = Provider})
    End Function

End Class

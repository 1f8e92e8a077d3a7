' Finds the running processes that hold given files open, using the Windows Restart Manager API.
' The iterator starts a session under a random key and registers the file paths. It then calls
' RmGetList repeatedly: a first call with an empty buffer learns how many entries are needed, and
' a later call fills a buffer of that size. Each returned process id is turned into a Process
' object, and ids whose process has already exited are skipped. Because the function is an
' iterator, nothing runs until the caller enumerates it. The Finally block ends the session when
' enumeration completes, throws or is disposed.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Module RestartManager

    Private Const ERROR_SUCCESS As UInteger = 0
    Private Const ERROR_MORE_DATA As UInteger = 234

    ''' <summary>
    ''' ファイルパス配列からプロセスを列挙する
    ''' </summary>
    ''' <param name="filePaths"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Iterator Function EnumerateProcessesUsingFiles(ByVal filePaths As String()) As IEnumerable(Of Process)
        ' A null or empty array yields an empty sequence and never opens a session.
        If filePaths Is Nothing OrElse filePaths.Length = 0 Then Exit Function

        Dim hSession As UInteger

        Try
            ' セッションの開始
            If RmStartSession(hSession, 0, Guid.NewGuid.ToString("N")) <> ERROR_SUCCESS Then
                Throw New Win32Exception("Failed to start a Restart Manager session.")
            End If

            ' Only files are registered; the application and service arrays are passed with zero
            ' counts.
            If RmRegisterResources(hSession, CType(filePaths.Length, UInteger), filePaths, 0, Nothing, 0, Nothing) <> ERROR_SUCCESS Then
                Throw New Win32Exception("Failed to register target files to a Restart Manager session.")

            Else
                Dim result As UInteger
                ' Starting with a capacity of 0 and no buffer makes the first RmGetList a size
                ' query. With no users it returns success and a count of 0. Otherwise it returns
                ' ERROR_MORE_DATA and sets pnProcInfoNeeded.
                Dim pnProcInfo As UInteger = 0
                Dim pnProcInfoNeeded As UInteger
                Dim lpdwRebootReasons As UInteger
                Dim rgAffectedApps As RM_PROCESS_INFO()
                Dim procinfos As RM_PROCESS_INFO()

                ' Example: three processes hold the file. The first call returns MORE_DATA with
                ' needed = 3, a 3-entry buffer is allocated, and the second call succeeds with
                ' pnProcInfo = 3. If another process opens the file between the calls, MORE_DATA
                ' comes back again and the buffer is regrown.
                Do
                    result = RmGetList(hSession, pnProcInfoNeeded, pnProcInfo, rgAffectedApps, lpdwRebootReasons)
                    Select Case result
                        Case ERROR_SUCCESS
                            If pnProcInfo > 0 Then
                                procinfos = rgAffectedApps
                                ' On success pnProcInfo holds the number of entries actually
                                ' filled, so the copy is trimmed to that length.
                                ReDim Preserve procinfos(CInt(pnProcInfo) - 1)
                                For Each pinfo As RM_PROCESS_INFO In procinfos
                                    Dim proc As Process = Nothing
                                    Try
                                        ' The list is a snapshot, so a process may exit before
                                        ' this lookup. GetProcessById then throws
                                        ' ArgumentException, and that process is skipped.
                                        proc = Process.GetProcessById(CInt(pinfo.Process.dwProcessId))
                                    Catch exArg As ArgumentException
                                        '  プロセスが存在しない場合
                                    End Try
                                    If proc IsNot Nothing Then
                                        Yield proc
                                    End If
                                Next

                            End If

                        Case ERROR_MORE_DATA
                            ' Allocates exactly the number of entries the previous call asked for;
                            ' the upper bound is one less than the count.
                            rgAffectedApps = New RM_PROCESS_INFO(CInt(pnProcInfoNeeded) - 1) {}
                            ' On input pnProcInfo tells RmGetList the buffer capacity; on output
                            ' it holds the filled count.
                            pnProcInfo = CType(rgAffectedApps.Length, UInteger)

                        Case Else
                            ' Any other return code stops the enumeration, and the Finally block
                            ' still ends the session.
                            Throw New Win32Exception("Failed to get processes using target files with a Restart Manager session.")
                    End Select
                Loop While result <> ERROR_SUCCESS

            End If

        Finally
            ' セッションを終了する
            RmEndSession(hSession)
        End Try

    End Function

#Region "Restart Manager API"

    <DllImport("Rstrtmgr.dll", CharSet:=CharSet.Unicode)> _
    Private Function RmStartSession(<Out()> ByRef pSessionHandle As UInteger, ByVal dwSessionFlags As UInteger, ByVal strSessionKey As String) As UInteger

    End Function

    <DllImport("Rstrtmgr.dll")> _
    Private Function RmEndSession(ByVal dwSessionHandle As UInteger) As UInteger

    End Function

    <DllImport("Rstrtmgr.dll", CharSet:=CharSet.Unicode)> _
    Private Function RmRegisterResources(ByVal dwSessionHandle As UInteger, ByVal nFiles As UInteger, ByVal rgsFilenames As String(), _
                                         ByVal nApplications As UInteger, ByVal rgApplications As RM_UNIQUE_PROCESS(), _
                                         ByVal nServices As UInteger, ByVal rgsServiceNames As String()) As UInteger

    End Function

    ''' <summary>
    ''' rgAffectedApps is passed ByVal with In and Out, so the marshaler copies the entries filled
    ''' by native code back into the managed array.
    ''' </summary>
    <DllImport("Rstrtmgr.dll")> _
    Private Function RmGetList(ByVal dwSessionHandle As UInteger, <Out()> ByRef pnProcInfoNeeded As UInteger, ByRef pnProcInfo As UInteger, _
                               <[In](), Out()> ByVal rgAffectedApps As RM_PROCESS_INFO(), <Out()> ByRef lpdwRebootReasons As UInteger) As UInteger

    End Function
#End Region

#Region "Restart Manager Structures"

    ''' <summary>
    ''' A process id paired with its start time identifies one process even after its id is reused.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure RM_UNIQUE_PROCESS
        Public dwProcessId As UInteger
        Public ProcessStartTime As System.Runtime.InteropServices.ComTypes.FILETIME
    End Structure

    ' RM_APP_TYPE  
    ' https://msdn.microsoft.com/library/windows/desktop/cc616143(v=vs.85).aspx  
    Private Enum RM_APP_TYPE
        RmUnknownApp = 0
        RmMainWindow = 1
        RmOtherWindow = 2
        RmService = 3
        RmExplorer = 4
        RmConsole = 5
        RmCritical = 1000
    End Enum

    ' RM_PROCESS_INFO  
    ' https://msdn.microsoft.com/library/windows/desktop/cc616158(v=vs.85).aspx  
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Structure RM_PROCESS_INFO
        Public Process As RM_UNIQUE_PROCESS
        ''' <summary>
        ''' The fixed 256- and 64-character Unicode buffers reproduce the native struct layout, so
        ''' array elements line up in memory.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public strAppName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> _
        Public strServiceShortName As String
        Public ApplicationType As RM_APP_TYPE
        Public AppStatus As UInteger
        Public TSSessionId As UInteger
        ''' <summary>
        ''' Marshals as a 4-byte Win32 BOOL, matching the native field size.
        ''' </summary>
        <MarshalAs(UnmanagedType.Bool)> _
        Public bRestartable As Boolean
    End Structure
#End Region

End Module

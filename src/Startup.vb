Imports System.Runtime.InteropServices
Module Startup

    ''' <summary>
    ''' Packed two-part 32-bit identifier laid out to match the Win32 LUID that LookupPrivilegeValue
    ''' fills in.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure LUID
        Public LowPart As Integer
        Public HighPart As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure LUID_AND_ATTRIBUTES
        Public theLuid As LUID
        Public Attributes As Integer
    End Structure

    ''' <summary>
    ''' Flattened form of the Win32 token privileges block: the count is followed inline by one LUID
    ''' and its attributes, so it can only carry PrivilegeCount = 1.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public theLuid As LUID
        Public Attributes As Integer
    End Structure

    'Selected API calls for flash update

    Public Declare Function ExitWindowsEx Lib "User32.dll" ( _
    ByVal Flags As Int32, _
    ByVal Reason As Int32) As Boolean
    Public Declare Function OpenProcessToken Lib "Advapi32.dll" ( _
       ByVal ProcHandle As Int32, _
       ByVal DesiredAccess As Int32, _
       ByRef TokenHandle As Int32) As Boolean

    ''' <summary>
    ''' PrevState and ReturnLen are passed by value as 0, and Bufferlen is 0, so no previous
    ''' privilege state is returned.
    ''' </summary>
    Public Declare Function AdjustTokenPrivileges Lib "Advapi32.dll" ( _
       ByVal TokenHandle As Int32, _
       ByVal DisableAll As Int32, _
       ByRef NewState As TOKEN_PRIVILEGES, _
       ByVal Bufferlen As Int32, _
       ByVal PrevState As Int32, _
       ByVal ReturnLen As Int32) As Boolean

    Public Declare Function LookupPrivilegeValue Lib "Advapi32.dll" ( _
       ByVal SystemName As String, _
       ByVal Name As String, _
       ByRef PLuid As LUID) As Boolean

    Public Declare Function CloseHandle Lib "Kernel32.dll" ( _
       ByVal handle As Int32) As Boolean

    Public Declare Function GetCurrentProcess Lib "Kernel32.dll" () As Int32
    ''' <summary>
    ''' RebootComputer combines these two flags, giving EWX_REBOOT Or EWX_FORCE = 6, so running
    ''' programs are closed without waiting for them.
    ''' </summary>
    Public Const EWX_REBOOT = 2
    Public Const EWX_FORCE = 4
    Public Const TOKEN_ADJUST_PRIVILEGES = &H20
    Public Const TOKEN_QUERY = &H8
    Public Const SE_PRIVILEGE_ENABLED = &H2
    ''' <summary>
    ''' Compared against the handle from EwfMgrOpenProtected to detect a volume that could not be
    ''' opened.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE = -1
    Public Declare Function ShellExecute Lib "Shell32.dll" ( _
        ByVal WndHandle As Int32, _
        ByVal Operation As String, _
        ByVal File As String, _
        ByVal Params As String, _
        ByVal Directory As String, _
        ByVal Show As Int32) As Int32

    Public Const SW_SHOWNORMAL = 1

    'EWF API Declarations

    Public Declare Function EwfMgrOpenProtected Lib "ewfapi.dll" ( _
    ByVal Volume() As Byte) As Integer

    ''' <summary>
    ''' Every EWF call below takes the handle from EwfMgrOpenProtected, which expects a
    ''' zero-terminated two-byte-per-character volume name built by BuildUnicodeArray.
    ''' </summary>
    Public Declare Function EwfMgrClose Lib "ewfapi.dll" ( _
    ByVal hDevice As Integer) As Boolean

    Public Declare Function EwfMgrDisable Lib "ewfapi.dll" ( _
    ByVal hDevice As Integer, _
    ByVal fCommit As Boolean) As Boolean

    Public Declare Function EwfMgrEnable Lib "ewfapi.dll" ( _
    ByVal hDevice As Integer) As Boolean

    Public Declare Function EwfMgrCommit Lib "ewfapi.dll" ( _
    ByVal hDevice As Integer) As Boolean

    'Message box API Declaration

    Public Declare Function MessageBoxW Lib "user32.dll" ( _
       ByVal hWnd As Integer, _
       ByVal Text() As Byte, _
       ByVal Caption() As Byte, _
       ByVal Flags As Integer) As Integer


    ''' <summary>
    ''' Defaults can be overridden by environment variables in Main. Each value must end with a
    ''' backslash, because paths are built by plain concatenation, e.g. "D:\" &amp; "UPDATE".
    ''' </summary>
    Public WRITEDRIVE As String = "D:\"
    Public READDRIVE As String = "C:\"
    ''' <summary>
    ''' Assigned only in Main before ShowDialog. CopyFilesRecursive reports progress through it, so
    ''' copying only works while this form exists.
    ''' </summary>
    Private fMain As frmMain

    ''' <summary>
    ''' Applies any drive overrides, waits for the control process to exit, then runs either the
    ''' update dialog or the control program. The trailing End terminates the process in both cases.
    ''' </summary>
    Public Sub Main()
        If Environ("WRITEDRIVE") <> "" Then WRITEDRIVE = Environ("WRITEDRIVE")
        If Environ("READDRIVE") <> "" Then READDRIVE = Environ("READDRIVE")

        ' Polls once a second and has no timeout, so startup blocks for as long as a matching
        ' process exists; one further second is waited afterwards.
        Do While IsQUAVOVEXControlRunning()
            System.Threading.Thread.Sleep(1000)
        Loop
        System.Threading.Thread.Sleep(1000)


        ' An UPDATE folder on the write drive is the only signal that selects update mode. The
        ' tick handler deletes it after committing, so the next start launches the control program
        ' instead.
        If System.IO.Directory.Exists(WRITEDRIVE & "UPDATE") Then   'Write partition
            fMain = New frmMain
            fMain.ShowDialog()
        Else
            ' The ShellExecute result is ignored, so a failed launch just ends the process
            ' silently.
            ShellExecute(0, "open", "C:\nbsctl\nbsctl.exe", "", "C:\nbsctl\", SW_SHOWNORMAL)
        End If
        End
    End Sub

    ''' <summary>
    ''' Mirrors UPDATE\DRIVE_C onto READDRIVE and UPDATE\DRIVE_D onto WRITEDRIVE, e.g.
    ''' D:\UPDATE\DRIVE_C\bin\a.dll is copied to C:\bin\a.dll. A missing subtree is simply skipped.
    ''' </summary>
    Public Sub CopyFiles()

        If System.IO.Directory.Exists(WRITEDRIVE & "UPDATE\DRIVE_C\") Then
            CopyFilesRecursive(WRITEDRIVE & "UPDATE\DRIVE_C\", READDRIVE)
        End If

        If System.IO.Directory.Exists(WRITEDRIVE & "UPDATE\DRIVE_D\") Then
            CopyFilesRecursive(WRITEDRIVE & "UPDATE\DRIVE_D\", WRITEDRIVE)
        End If
    End Sub

    ''' <summary>
    ''' Both paths must end with a backslash because names are appended directly. All files in a
    ''' folder are handled before its subfolders, which are processed depth-first.
    ''' </summary>
    Private Sub CopyFilesRecursive(ByVal sSourcePath As String, ByVal sDestPath As String)

        'iterate through sSourcePath, either copying files or recursing into folders

        Dim sSourceFiles() As String
        Dim sSourceFolders() As String
        Dim iFiles As Integer
        Dim iFolders As Integer
        Dim iCounter As Integer
        Dim sFileName As String
        Dim bIsDeleteMarker As Boolean

        'Copy files from this directory to destination
        sSourceFiles = System.IO.Directory.GetFiles(sSourcePath)

        If sSourceFiles.GetLength(0) > 0 Then
            For iFiles = 0 To sSourceFiles.GetUpperBound(0)
                sFileName = System.IO.Path.GetFileName(sSourceFiles(iFiles))

                'Special case - don't overwrite file named FENNERIO.EXE
                'The copy is renamed slightly to avoid problem
                If UCase(sFileName) = "FENNERIO.EXE" Then
                    ' An incoming FENNERIO.EXE is copied to the first free numbered name. If
                    ' FENNERIO1.EXE and FENNERIO2.EXE already exist, it lands as FENNERIO3.EXE.
                    ' That name does not exist yet, so the delete step below never touches it.
                    iCounter = 1
                    sFileName = "FENNERIO1.EXE"
                    Do While System.IO.File.Exists(sDestPath & sFileName)
                        iCounter += 1
                        sFileName = "FENNERIO" & iCounter & ".EXE"
                    Loop
                End If
                ' A leading "-" marks a deletion: a source file "-old.dll" removes old.dll at the
                ' destination and nothing is copied. If old.dll is absent, nothing happens.
                If Microsoft.VisualBasic.Left(sFileName, 1) = "-" Then
                    sFileName = Microsoft.VisualBasic.Right(sFileName, Len(sFileName) - 1)
                    bIsDeleteMarker = True
                Else
                    bIsDeleteMarker = False
                End If

                'If file already exists on data partition, delete it.
                If System.IO.File.Exists(sDestPath & sFileName) Then
                    ' Resets attributes first so that Delete also succeeds on read-only files.
                    System.IO.File.SetAttributes(sDestPath & sFileName, IO.FileAttributes.Normal)
                    System.IO.File.Delete(sDestPath & sFileName)
                End If
                If bIsDeleteMarker = False Then
                    fMain.SetStatus("Copying file " & sDestPath & sFileName & ".")
                    ' Runs after any existing copy has been deleted, so the source file
                    ' effectively replaces the destination file.
                    FileCopy(sSourceFiles(iFiles), sDestPath & sFileName)
                End If
            Next

        End If

        'process all the directories in this directory
        'I.e. call ourself recursively
        sSourceFolders = System.IO.Directory.GetDirectories(sSourcePath)
        If sSourceFolders.GetLength(0) > 0 Then
            For iFolders = 0 To sSourceFolders.GetUpperBound(0)
                ' Takes the folder's relative name by stripping the source prefix: source
                ' "D:\UPDATE\DRIVE_C\" with folder "D:\UPDATE\DRIVE_C\bin" gives "bin\". This
                ' relies on GetDirectories returning paths that begin with sSourcePath exactly as
                ' it was passed.
                sFileName = Microsoft.VisualBasic.Right(sSourceFolders(iFolders), Len(sSourceFolders(iFolders)) - Len(sSourcePath)) & "\"
                'make new path on destination if necessary
                If Not System.IO.Directory.Exists(sDestPath & sFileName) Then
                    System.IO.Directory.CreateDirectory(sDestPath & sFileName)
                    fMain.SetStatus("Creating folder " & sDestPath & sFileName & ".")
                End If
                'recurse this subfolder into the destination
                CopyFilesRecursive(sSourceFolders(iFolders) & "\", sDestPath & sFileName)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True for any process whose name starts with "BF" and ends with "CTRL", ignoring case
    ''' (e.g. "bfMainCtrl"), or whose name is exactly "NBSCTL". The search stops at the first match.
    ''' </summary>
    Private Function IsQUAVOVEXControlRunning() As Boolean
        '---------------------------------------------------------------------------------------
        ' Procedure : IsQUAVOVEXControlRunning
        ' Purpose   : Determines if QUAVOVEX Control process is running.
        '---------------------------------------------------------------------------------------
        Const cQUAVOVEXControl As String = "CTRL"

        Dim lngCount As Integer
        Dim strTemp As String
        Dim oProcesses() As System.Diagnostics.Process

        IsQUAVOVEXControlRunning = False
        oProcesses = System.Diagnostics.Process.GetProcesses()
        For lngCount = 0 To UBound(oProcesses)
            strTemp = oProcesses(lngCount).ProcessName
            If (UCase(Microsoft.VisualBasic.Left(strTemp, 2)) = "BF" And UCase(Microsoft.VisualBasic.Right(strTemp, 4)) = cQUAVOVEXControl) Or UCase(strTemp) = "NBSCTL" Then
                IsQUAVOVEXControlRunning = True
                Exit For
            End If
        Next

    End Function

End Module

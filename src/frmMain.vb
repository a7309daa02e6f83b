Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class frmMain

    ''' <summary>
    ''' A CRLF is prepended to every entry, so the first line after ClearStatus appears below an
    ''' empty line.
    ''' </summary>
    Public Sub SetStatus(ByVal Status As String)

        Me.txtStatus.Text = Me.txtStatus.Text & vbCrLf & Status
    End Sub
    Public Sub ClearStatus()

        Me.txtStatus.Text = ""

    End Sub
    ''' <summary>
    ''' Enables the shutdown privilege on this process's token, then forces a reboot. A failure at
    ''' any step shows a message and returns without rebooting.
    ''' </summary>
    Private Sub RebootComputer()

        'Reboot code from VB.NET examples page

        Dim ProcHandle As Int32
        Dim STATUS As Boolean
        Dim NewState As TOKEN_PRIVILEGES
        Dim TokenLuid As LUID
        Dim htoken As Int32

        ProcHandle = GetCurrentProcess()
        STATUS = OpenProcessToken(ProcHandle, (TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY), htoken)
        If STATUS = False Then
            MsgBox("OpenProcessToken failed.")
            STATUS = CloseHandle(ProcHandle)
        Else
            ' An empty system name looks the privilege up on the local machine.
            STATUS = LookupPrivilegeValue("", "SeShutdownPrivilege", TokenLuid)
            If STATUS = False Then
                MsgBox("LookupPrivilege failed.")
                STATUS = CloseHandle(htoken)
                STATUS = CloseHandle(ProcHandle)
            Else

                NewState.PrivilegeCount = 1
                NewState.theLuid = TokenLuid
                NewState.Attributes = SE_PRIVILEGE_ENABLED

                STATUS = AdjustTokenPrivileges(htoken, 0, NewState, 0, 0, 0)
                If STATUS = False Then
                    MsgBox("Adjust Privileges failed.")
                    STATUS = CloseHandle(htoken)
                    STATUS = CloseHandle(ProcHandle)
                Else

                    STATUS = ExitWindowsEx(EWX_REBOOT Or EWX_FORCE, 0)
                    If STATUS = False Then
                        MsgBox("Reboot failed")
                    End If
                    STATUS = CloseHandle(htoken)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes each character as its low byte followed by a zero byte, then two zero terminator
    ''' bytes. A string of n characters needs UBound &gt;= 2n+1, so "\\.\C:" (6 characters) needs
    ''' 13, which fits in the 0 to 40 array.
    ''' </summary>
    Private Sub BuildUnicodeArray(ByVal Str As String, ByRef OutArray() As Byte)

        'Writes string to unicode array passed in OutArray.  Array must be large enough.

        Dim i As Integer
        Dim iLength As Integer

        iLength = Len(Str)

        If UBound(OutArray) < (iLength * 2 + 1) Then
            MsgBox("Cannot fit string in buffer")
            Exit Sub
        End If

        For i = 0 To iLength - 1
            OutArray(i * 2) = CByte(Asc(Mid(Str, i + 1, 1)))
            OutArray((i * 2) + 1) = 0
        Next

        OutArray(iLength * 2) = 0 'terminate unicode string with 0 byte
        OutArray((iLength * 2) + 1) = 0

    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The update is started from a timer so that the form can be shown before the long synchronous
    ''' work blocks the UI thread.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Me.Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim hReadDevice As Integer

        Dim uwstrProtect() As Byte
        Dim strProtect As String
        Dim bStatus As Boolean

        ' Indices 0 to 40, giving 41 bytes for the volume name.
        ReDim uwstrProtect(40)

        ' Stops the timer first so the tick body runs only once.
        Timer1.Enabled = False

        ClearStatus()

        SetStatus("Copying files...")
        ' Forces a repaint, because no messages are processed while the copy runs on this thread.
        MyBase.Refresh()

        'Copy files from write partition to read partition
        CopyFiles()
        MyBase.Refresh()

        MyBase.Refresh()

        'Commit the read partition changes
        strProtect = "\\.\" & "C:"
        ' The commit always targets volume C:, whatever READDRIVE has been set to.
        BuildUnicodeArray(strProtect, uwstrProtect)
        hReadDevice = EwfMgrOpenProtected(uwstrProtect)
        If hReadDevice = INVALID_HANDLE_VALUE Then
            MsgBox("EwfMgrOpenProtected failed - make sure volume exists.")
            End
        Else
            ' Committing makes the files copied onto the protected volume persist across the
            ' reboot. On failure the handle is closed and the process ends without rebooting.
            bStatus = EwfMgrCommit(hReadDevice)
            If bStatus = False Then
                MsgBox("EwfMgrCommit failed")
                bStatus = EwfMgrClose(hReadDevice)
                End
            End If
            bStatus = EwfMgrClose(hReadDevice)

            'Remove the UPDATE folder
            System.IO.Directory.Delete(WRITEDRIVE & "UPDATE\", True)

            SetStatus("Update Complete - System will Reboot.")
            MyBase.Refresh()
            MsgBox("QUAVOVEX Software Update is complete.  The system will reboot to save all changes.", MsgBoxStyle.OkOnly, "Software Update Complete.")
            ' End is reached only if the reboot call returns, for example after a failed step.
            RebootComputer()       'Reboot the system
            End
        End If

    End Sub
End Class

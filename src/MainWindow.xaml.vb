' A WPF window for unlocking and locking BitLocker drives through the WMI class
' Win32_EncryptableVolume. A background worker runs GetDrives, which sorts volumes that have a
' drive letter into two lists: locked ones go to lvDrives, where a password can be typed per row,
' and unlocked, protected ones go to cbDrives for locking. Unlock sends each entered password to
' the volume's UnlockWithPassPhrase method. Lock and LockAll run manage-bde hidden and wait for it
' to finish. After each action, Refresh reloads both lists, and Same can copy the first row's
' password to the other rows.
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Partial Public Class MainWindow
    Public Declare Auto Function TaskDialog Lib "comctl32" (ByVal HandleToWindow As IntPtr, ByVal Instance As IntPtr, ByVal WindowTitle As String, ByVal Heading As String, ByVal Content As String, ByVal Buttons As Integer, ByVal DialogIcon As Integer, ByRef PushedButton As Integer) As Integer
#Region "Variables"
    ''' <summary>
    ''' WMI namespace that holds Win32_EncryptableVolume; every volume lookup in this window is
    ''' built on it.
    ''' </summary>
    Private NamespacePath As String = "root\CIMV2\Security\MicrosoftVolumeEncryption"
    ''' <summary>
    ''' DoWork runs GetDrives on a pool thread, so that method reaches the controls only through
    ''' their Dispatchers.
    ''' </summary>
    Private WithEvents GetDrivesWorker As New BackgroundWorker
#End Region
#Region "Functions"
    Public Function Unlock(ByVal DeviceID As String, ByVal Password As String) As Boolean
        ' The volume is addressed by an object path keyed on its DeviceID, the ID stored in each
        ' lvDrives row.
        Dim Volume As New ManagementObject(NamespacePath, String.Format("Win32_EncryptableVolume.DeviceID='{0}'", DeviceID), Nothing)
        Dim Parameters As ManagementBaseObject = Volume.GetMethodParameters("UnlockWithPassPhrase")
        Parameters("PassPhrase") = Password
        ' A ReturnValue of 0 means success; any other value leaves the function without a Return,
        ' so it yields the Boolean default, False.
        Select Case Volume.InvokeMethod("UnlockWithPassPhrase", Parameters, Nothing)("ReturnValue")
            Case 0 : Return True
        End Select
    End Function
    Public Sub GetDrives() Handles GetDrivesWorker.DoWork
        llStatus.Dispatcher.Invoke(New Action(Sub() llStatus.Content = "Loading..."))
        lvDrives.Dispatcher.Invoke(New Action(Sub() lvDrives.Items.Clear()))
        cbDrives.Dispatcher.Invoke(New Action(Sub() cbDrives.Items.Clear()))

        For Each Volume As ManagementBaseObject In New ManagementClass(String.Format("{0}:Win32_EncryptableVolume", NamespacePath)).GetInstances
            ' DriveLetter looks like "C:"; removing the colon leaves "C" for DriveInfo. A volume without
            ' one, such as a hidden system or recovery partition, can be neither listed nor locked here.
            If Volume.Item("DriveLetter") Is Nothing Then Continue For
            Dim Drive As New DriveInfo(Volume.Item("DriveLetter").ToString.Remove(1, 1))
            ' InvokeMethod belongs to ManagementObject, so the enumerated volume is reopened by
            ' its DeviceID path before its methods are called.
            Dim VolumeObject As New ManagementObject(NamespacePath, String.Format("Win32_EncryptableVolume.DeviceID='{0}'", Volume.Item("DeviceID")), Nothing)
            ' LockStatus 1 marks a locked volume, which gets an lvDrives row with its password box
            ' enabled.
            Select Case VolumeObject.InvokeMethod("GetLockStatus", Nothing, Nothing)("LockStatus")
                Case 1
                    lvDrives.Dispatcher.Invoke(New Action(Sub()
                                                              ' Name keeps the colon form such as "C:", and ID
                                                              ' holds the DeviceID that Unlock later passes to
                                                              ' WMI.
                                                              lvDrives.Items.Add(New lvBinding With {.Icon = New BitmapImage(New Uri(If(Drive.DriveType = DriveType.Fixed, "fix.png", "rem.png"), UriKind.Relative)), .Name = Volume.Item("DriveLetter"), .Type = Drive.DriveType.ToString, .PWEnabled = True, .ID = Volume.Item("DeviceID")})
                                                          End Sub))
                Case Else
                    ' An unlocked volume is offered for locking only when ProtectionStatus is 1,
                    ' meaning BitLocker protection is on.
                    Select Case VolumeObject.InvokeMethod("GetProtectionStatus", Nothing, Nothing)("ProtectionStatus")
                        ' Drive.Name is like "C:\"; removing index 2 drops the backslash, giving
                        ' an entry such as "Data (C:)" that Lock later slices.
                        Case 1 : cbDrives.Dispatcher.Invoke(New Action(Sub() cbDrives.Items.Add(String.Format("{0} ({1})", Drive.VolumeLabel, Drive.Name.Remove(2, 1)))))
                    End Select
            End Select
        Next
        ' Reapplies the shared-password setting to the freshly loaded rows without clearing any
        ' password.
        lvDrives.Dispatcher.Invoke(New Action(Sub() Same(False)))
        llStatus.Dispatcher.Invoke(New Action(Sub() llStatus.Content = "Drives locked using BitLocker encryption:"))
    End Sub
    Public Sub Msg(ByVal Heading As String, ByVal Content As String, ByVal Icon As Integer)
        Try
            ' If the native call throws, the Catch falls back to a plain MsgBox with the same
            ' heading and content.
            TaskDialog(New WindowInteropHelper(Me).Handle, IntPtr.Zero, "BitLocker Drives Unlocker", Heading, Content, 0, Icon, Nothing)
        Catch
            MsgBox(Content, MsgBoxStyle.Information, Heading)
        End Try
    End Sub
#End Region
#Region "Subroutines"
    Public Sub Refresh() Handles Me.Loaded, bRefresh.Click
        ' GetValue returns "" when the Run value is absent, so the box is ticked only when the
        ' stored path equals this executable's path; it is never unticked here.
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Run", "BitLocker Drives Unlocker", "") = Environment.GetCommandLineArgs(0) Then cbStartup.IsChecked = True
        ' A refresh requested while the worker is still running is dropped rather than queued.
        If GetDrivesWorker.IsBusy = False Then GetDrivesWorker.RunWorkerAsync()
    End Sub
    Public Sub Unlock() Handles bUnlock.Click
        If lvDrives.Items.IsEmpty = False Then
            Dim Count As Integer = 0
            ' Only rows with a typed password count; with none, the error at the Else branch is
            ' shown instead.
            For Each Drive As lvBinding In lvDrives.Items : If Drive.Password <> "" Then Count += 1
            Next : If Count <> 0 Then
                Dim Succ As String = Nothing
                Dim Fail As String = Nothing
                For Each Drive As lvBinding In lvDrives.Items
                    If Drive.Password <> "" Then
                        If Unlock(Drive.ID, Drive.Password) = True Then
                            ' Drive.Name "C:" minus its colon gives "C", a drive name DriveInfo
                            ' accepts, so the label can be shown beside the letter.
                            Succ &= String.Format("{0} ({1})", New DriveInfo(Drive.Name.Remove(1, 1)).VolumeLabel, Drive.Name) & vbNewLine
                        Else : Fail &= Drive.Name & Space(2)
                        End If
                    End If
                Next : GetDrives()
                ' Trim strips the trailing newline from Succ, and on the next line the trailing
                ' two spaces from Fail.
                If Succ <> Nothing Then Msg("Success", "The following drive(s) were unlocked successfully:" & vbNewLine & Succ.Trim, 65528)
                If Fail <> Nothing Then Msg("Error", "The following drive(s) were not unlocked because yo" &
                    "u may have entered a wrong password or they require a smart card:" & vbNewLine & Fail.Trim, 65529)
                Refresh()
            Else : Msg("Error", "You have not entered the password for any drive!", 65529)
            End If
        Else : Msg("Error", "There are no drives to unlock!", 65529)
        End If
    End Sub
    Public Sub Lock() Handles bLock.Click
        If cbDrives.Items.Count <> 0 Then
            If cbDrives.Text <> Nothing Then
                ' Text "Data (C:)" has length 9, so Substring(6, 2) gives "C:"; the True argument
                ' makes Shell wait for manage-bde to exit.
                Interaction.Shell("manage-bde -lock " & cbDrives.Text.Substring(cbDrives.Text.Length - 3, 2), AppWinStyle.Hide, True)
                Refresh()
            Else : Msg("Error", "You have not selected any drive!", 65529)
            End If
        Else : Msg("Error", "There are no drives to lock!", 65529)
        End If
    End Sub
    Public Sub LockAll() Handles bLockAll.Click
        If cbDrives.Items.Count <> 0 Then
            For Each Drive As String In cbDrives.Items
                Interaction.Shell("manage-bde -lock " & Drive.Substring(Drive.Length - 3, 2), AppWinStyle.Hide, True)
                ' Refresh runs after each drive, but while the worker is busy the later calls do
                ' nothing.
                Refresh()
            Next
        Else : Msg("Error", "There are no drives to lock!", 65529)
        End If
    End Sub
    Public Sub Same(Optional ByVal Clear As Boolean = False)
        If cbSame.IsChecked = True Then
            For Each Drive As lvBinding In lvDrives.Items
                ' IndexOf is used as a Boolean, so index 0 is False and only rows after the first
                ' take the first row's password and get a disabled box.
                If lvDrives.Items.IndexOf(Drive) Then
                    Drive.Password = lvDrives.Items(0).Password
                    Drive.PWEnabled = False
                    Drive.ChangeProperty("Password")
                    Drive.ChangeProperty("PWEnabled")
                End If
            Next
        Else
            For Each Drive As lvBinding In lvDrives.Items
                Drive.PWEnabled = True : Drive.ChangeProperty("PWEnabled")
                If Clear = True Then
                    ' With Clear set, every row after the first loses its password, while the
                    ' first row keeps its own.
                    If lvDrives.Items.IndexOf(Drive) Then
                        Drive.Password = "" : Drive.ChangeProperty("Password")
                    End If
                End If
            Next
        End If
    End Sub
#End Region
#Region "ControlHandles"
    Public Sub cbSame_Click() Handles cbSame.Click
        Same(True)
    End Sub
    Public Sub Password()
        ' Queued, so that pbBinding has written the new password into the row before Same copies it.
        Dispatcher.BeginInvoke(New Action(Sub() Same()))
    End Sub
    Public Sub Password_KeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs)
        ' Enter in any password box starts Unlock for all rows that have a password.
        If e.Key = Input.Key.Return Then Unlock()
    End Sub
    Public Sub Startup() Handles cbStartup.Click
        If cbStartup.IsChecked = True Then
            ' The executable's path is stored under the machine-wide Run key; Refresh compares
            ' against this same value to set the checkbox.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Run", "BitLocker Drives Unlocker", Environment.GetCommandLineArgs(0))
        Else : My.Computer.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True).DeleteValue("BitLocker Drives Unlocker")
        End If
    End Sub
    Public Sub About() Handles bAbout.Click
        Dim aw As New About : aw.ShowDialog()
    End Sub
#End Region
End Class

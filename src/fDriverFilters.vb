' Shows each device class's LowerFilters and UpperFilters registry values for a control set picked
' from a combo box, and opens Registry Editor at a class's key when a row is activated. The
' constructor fills the combo with open RegistryKey objects for CurrentControlSet and each
' ControlSet subkey, under both HKLM\SYSTEM and HKCC\System, that has a Control\Class subkey.
' Selecting the first entry fires the handler that builds the list. Each row keeps its open class
' key in Tag; those keys are closed before every refill, and they and the combo's keys are closed
' when the form closes.
Option Explicit On
Option Strict On

Imports Microsoft.Win32

Public Class fDriverFilters
    Public Sub New()
        Dim SystemKey As RegistryKey
        Dim ControlSetKey As RegistryKey
        Dim ClassKey As RegistryKey
        Dim CurrentControlSet As RegistryKey
        Dim strControlSet As String

        InitializeComponent()

        SystemKey = Registry.LocalMachine.OpenSubKey("SYSTEM")
        If SystemKey IsNot Nothing Then
            ' The Class key is opened only to prove it exists. The combo holds the control set's
            ' own key and shows its full name, for example
            ' HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001.
            ClassKey = SystemKey.OpenSubKey("CurrentControlSet\Control\Class")
            If ClassKey IsNot Nothing Then
                CurrentControlSet = SystemKey.OpenSubKey("CurrentControlSet")
                cbControlSet.Items.Add(CurrentControlSet)
                ClassKey.Close()
            End If
            For Each strControlSet In SystemKey.GetSubKeyNames()
                ' The prefix test ignores case. "CurrentControlSet" fails it, so that key is added
                ' only by the check above.
                If strControlSet.ToLower.StartsWith("controlset") Then
                    ControlSetKey = SystemKey.OpenSubKey(strControlSet + "\Control\Class")
                    If ControlSetKey IsNot Nothing Then
                        CurrentControlSet = SystemKey.OpenSubKey(strControlSet)
                        cbControlSet.Items.Add(CurrentControlSet)
                        ControlSetKey.Close()
                    End If
                End If
            Next

            SystemKey.Close()
        End If

        ' This repeats the scan for the current hardware profile's System key, so the combo can
        ' list entries from both roots.
        SystemKey = Registry.CurrentConfig.OpenSubKey("System")
        If SystemKey IsNot Nothing Then
            ClassKey = SystemKey.OpenSubKey("CurrentControlSet\Control\Class")
            If ClassKey IsNot Nothing Then
                CurrentControlSet = SystemKey.OpenSubKey("CurrentControlSet")
                cbControlSet.Items.Add(CurrentControlSet)
                ClassKey.Close()
            End If
            For Each strControlSet In SystemKey.GetSubKeyNames()
                If strControlSet.ToLower.StartsWith("controlset") Then
                    ControlSetKey = SystemKey.OpenSubKey(strControlSet + "\Control\Class")
                    If ControlSetKey IsNot Nothing Then
                        CurrentControlSet = SystemKey.OpenSubKey(strControlSet)
                        cbControlSet.Items.Add(CurrentControlSet)
                        ControlSetKey.Close()
                    End If
                End If
            Next

            SystemKey.Close()
        End If
        ' Changing the index from -1 to 0 raises SelectedIndexChanged, which fills the list. With
        ' no control sets found, the list stays empty.
        If cbControlSet.Items.Count > 0 Then
            cbControlSet.SelectedIndex = 0
        End If
    End Sub

    Private Sub cbControlSet_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbControlSet.SelectedIndexChanged
        Dim CurrentControlSet, ClassKey, ClassesKey As RegistryKey
        Dim LowerFilters, UpperFilters As String()
        Dim DeviceName As String
        Dim FilterValue As Object
        Dim Item As ListViewItem
        Dim SubKey As String

        lvFilters.BeginUpdate()

        ' The keys must be closed before Clear, because once the items are gone nothing refers to
        ' their open keys.
        CloseListViewKeys()

        lvFilters.Items.Clear()

        ' The combo owns this key and closes it only when the form closes, so it stays open here.
        CurrentControlSet = CType(CType(sender, ComboBox).SelectedItem, RegistryKey)

        ClassesKey = CurrentControlSet.OpenSubKey("Control\Class")
        If ClassesKey Is Nothing Then
            ' EndUpdate must still pair with BeginUpdate on this early exit, or the list would
            ' stop repainting.
            lvFilters.EndUpdate()
            Return
        End If

        For Each SubKey In ClassesKey.GetSubKeyNames()
            ClassKey = ClassesKey.OpenSubKey(SubKey)
            If ClassKey IsNot Nothing Then
                ' The class key's unnamed default value is the display name. If it is missing, the
                ' subkey name is used instead.
                DeviceName = CStr(ClassKey.GetValue("", SubKey, RegistryValueOptions.DoNotExpandEnvironmentNames))
                ' A missing value gives an empty array, so String.Join yields an empty cell. A value stored
                ' as a plain string instead of a multi-string is shown as it is.
                FilterValue = ClassKey.GetValue("LowerFilters", New String() {}, RegistryValueOptions.DoNotExpandEnvironmentNames)
                LowerFilters = If(TryCast(FilterValue, String()), New String() {CStr(FilterValue)})
                FilterValue = ClassKey.GetValue("UpperFilters", New String() {}, RegistryValueOptions.DoNotExpandEnvironmentNames)
                UpperFilters = If(TryCast(FilterValue, String()), New String() {CStr(FilterValue)})
                Item = New ListViewItem(New String() {DeviceName, String.Join(" ", LowerFilters), String.Join(" ", UpperFilters)})
                ' The class key is left open. It now belongs to the list item, and Registry Editor
                ' uses its name on activation.
                Item.Tag = ClassKey
                lvFilters.Items.Add(Item)
            End If
        Next

        ' Each class key is a separate handle, so the keys held in Tag stay usable after their
        ' parent is closed.
        ClassesKey.Close()

        lvFilters.EndUpdate()
    End Sub

    ''' <summary>
    ''' Every Tag must hold a RegistryKey, as the selection handler sets them; an untagged item
    ''' would make this fail.
    ''' </summary>
    Private Sub CloseListViewKeys()
        Dim Item As ListViewItem
        Dim ClassKey As RegistryKey

        For Each Item In lvFilters.Items
            ClassKey = CType(Item.Tag, RegistryKey)
            ClassKey.Close()
        Next
    End Sub

    Private Sub fDriverFilters_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim CurrentControlSet As RegistryKey

        For Each CurrentControlSet In cbControlSet.Items
            CurrentControlSet.Close()
        Next

        CloseListViewKeys()
    End Sub

    Private Sub lvFilters_ItemActivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvFilters.ItemActivate
        Dim RegeditAppletKey As RegistryKey
        Dim Regedits() As Process
        Dim Regedit As Process
        Dim lvSender As ListView

        ' The key is opened writable because LastKey is set below. If it does not exist, the user
        ' only hears a beep.
        RegeditAppletKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Applets\Regedit", True)

        If RegeditAppletKey Is Nothing Then
            Beep()
            Return
        End If

        ' Registry Editor reads LastKey when it starts, so running copies are ended first. Each
        ' gets one second to close its window before it is killed. Errors such as a process that
        ' has already exited are ignored.
        Regedits = Process.GetProcessesByName("regedit")
        For Each Regedit In Regedits
            Try
                Regedit.CloseMainWindow()
                Regedit.WaitForExit(1000)
                If Not Regedit.HasExited Then
                    Regedit.Kill()
                    Regedit.WaitForExit(1000)
                End If
            Catch
            End Try
        Next

        lvSender = CType(sender, ListView)
        ' Activation implies a selected row. For example, the value becomes "My
        ' Computer\HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\Control\Class\<class>".
        RegeditAppletKey.SetValue("LastKey", "My Computer\" & lvSender.SelectedItems(0).Tag.ToString())
        RegeditAppletKey.Close()

        Call Process.Start("regedit.exe")
    End Sub

End Class

' The jobs of shared/jobs.md, each through the form as the program builds it, on the registry store
' that tests/run gives this run (never the machine's own).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' All tests share one registry store and the process's current directory, so the assembly
''' attribute runs them one at a time and the constructor wipes the store before each test.
''' </summary>
Public Class JobTests
    Const DiskDrives As String = "{4d36e967-e325-11ce-bfc1-08002be10318}"
    Const Keyboard As String = "{4d36e96b-e325-11ce-bfc1-08002be10318}"
    ''' <summary>
    ''' This class is written without a default value, so its row shows this string itself in the
    ''' device column (see Job2).
    ''' </summary>
    Const SystemDevices As String = "{4d36e97d-e325-11ce-bfc1-08002be10318}"
    Const AppletKey As String = "Software\Microsoft\Windows\CurrentVersion\Applets\Regedit"

    Public Sub New()
        ' MONO_REGISTRY_PATH points Mono's registry at another store, so the deletions below run
        ' only when that variable is set.
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Throw New InvalidOperationException("Run the tests with tests/run, on a registry store of their own.")
        End If
        ' Passing False lets a first run on an empty store pass without throwing. Afterwards no
        ' control set, class or applet key is left over from an earlier test.
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM", False)
        Registry.CurrentConfig.DeleteSubKeyTree("System", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software", False)
    End Sub

    ' HKLM: CurrentControlSet and ControlSet001 have classes, ControlSet002 has no Control\Class and
    ' Select is no control set; HKCC: CurrentControlSet.
    Private Shared Sub WriteControlSets()
        ' In Job2 the upper filters of this class appear in one column as "PartMgr fvevol", joined
        ' by a space.
        AddClass(Registry.LocalMachine, "SYSTEM\CurrentControlSet", DiskDrives, "Disk drives", {"EhStorClass"}, {"PartMgr", "fvevol"})
        AddClass(Registry.LocalMachine, "SYSTEM\CurrentControlSet", SystemDevices, Nothing, Nothing, Nothing)
        AddClass(Registry.LocalMachine, "SYSTEM\ControlSet001", Keyboard, "Keyboard", Nothing, {"kbdclass"})
        ' ControlSet002 gets Control but no Class, and Select gets neither, so Job1 expects
        ' neither of them in the list.
        Registry.LocalMachine.CreateSubKey("SYSTEM\ControlSet002\Control").Close()
        Registry.LocalMachine.CreateSubKey("SYSTEM\Select").Close()
        AddClass(Registry.CurrentConfig, "System\CurrentControlSet", Keyboard, "Keyboard", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A Nothing argument skips that value, so a class can lack a name or filter lists. String
    ''' arrays are stored as multi-strings.
    ''' </summary>
    Private Shared Sub AddClass(Root As RegistryKey, ControlSet As String, Guid As String, Name As String, LowerFilters As String(), UpperFilters As String())
        Dim ClassKey As RegistryKey = Root.CreateSubKey(ControlSet & "\Control\Class\" & Guid)

        ClassKey.SetValue("Class", "Sample")
        ' The empty name sets the key's default value, which the form shows as the device name.
        If Name IsNot Nothing Then ClassKey.SetValue("", Name)
        If LowerFilters IsNot Nothing Then ClassKey.SetValue("LowerFilters", LowerFilters)
        If UpperFilters IsNot Nothing Then ClassKey.SetValue("UpperFilters", UpperFilters)
        ClassKey.Close()
    End Sub

    Private Shared Function ControlSets(Form As fDriverFilters) As ComboBox
        Return CType(Form.Controls("cbControlSet"), ComboBox)
    End Function

    Private Shared Function Filters(Form As fDriverFilters) As ListView
        Return CType(Form.Controls("lvFilters"), ListView)
    End Function

    ''' <summary>
    ''' Each item becomes its sub-item texts joined by "|", device first, e.g.
    ''' "Keyboard|i8042prt|kbdclass".
    ''' </summary>
    Private Shared Function Rows(Form As fDriverFilters) As String()
        Return Filters(Form).Items.Cast(Of ListViewItem).Select(Function(Item) String.Join("|", Item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(SubItem) SubItem.Text))).ToArray()
    End Function

    Private Shared Sub AssertClosed(Key As RegistryKey)
        ' A closed RegistryKey throws ObjectDisposedException on use, which is how the tests check
        ' that the form closed it.
        Assert.Throws(Of ObjectDisposedException)(Sub() Key.GetValueNames())
    End Sub

    ' Activates the row whose device column is DeviceName, as a double-click or Enter does.
    Private Shared Sub Activate(Form As fDriverFilters, DeviceName As String)
        Dim List As ListView = Filters(Form)

        ' Mono's ListView knows its selection only once its window exists.
        Form.Show()
        ' Single throws unless exactly one row has that name.
        List.Items.Cast(Of ListViewItem).Single(Function(Item) Item.Text = DeviceName).Selected = True
        ' OnItemActivate is not public, so reflection raises ItemActivate directly.
        GetType(ListView).GetMethod("OnItemActivate", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(List, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub Job1_ListsTheControlSetsWithClassesAndSelectsTheFirst()
        WriteControlSets()
        Using Form As New fDriverFilters()
            ' The combo items are RegistryKey objects, and ToString gives their full path. The
            ' expected order is the HKLM sets first, then HKCC.
            Assert.Equal({"HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet", "HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001", "HKEY_CURRENT_CONFIG\System\CurrentControlSet"},
                         ControlSets(Form).Items.Cast(Of RegistryKey).Select(Function(Key) Key.ToString()), StringComparer.OrdinalIgnoreCase)
            Assert.Equal(0, ControlSets(Form).SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub Job1_WithNoControlSetsBothListsStayEmpty()
        Registry.LocalMachine.CreateSubKey("SYSTEM\Select").Close()
        Using Form As New fDriverFilters()
            Assert.Empty(ControlSets(Form).Items)
            Assert.Empty(Filters(Form).Items)
        End Using
    End Sub

    <Fact>
    Public Sub Job2_ShowsTheClassesOfTheChosenSetAndRefillsOnAnother()
        WriteControlSets()
        ' A filter value may be a plain string instead of a multi-string.
        Registry.LocalMachine.OpenSubKey("SYSTEM\ControlSet001\Control\Class\" & Keyboard, True).SetValue("LowerFilters", "i8042prt")
        Using Form As New fDriverFilters()
            ' The row keys are taken before the refill so they can be checked as closed
            ' afterwards.
            Dim OldKeys As RegistryKey() = Filters(Form).Items.Cast(Of ListViewItem).Select(Function(Item) CType(Item.Tag, RegistryKey)).ToArray()

            ' The rows are sorted here because the order of class subkeys is not assumed.
            Assert.Equal({"Disk drives|EhStorClass|PartMgr fvevol", SystemDevices & "||"}, Rows(Form).OrderBy(Function(Row) Row, StringComparer.Ordinal))
            ControlSets(Form).SelectedIndex = 1
            Assert.Equal({"Keyboard|i8042prt|kbdclass"}, Rows(Form))
            Array.ForEach(OldKeys, AddressOf AssertClosed)
        End Using
    End Sub

    <Fact>
    Public Sub Job3_WritesTheClassKeyToLastKeyAndStartsTheEditor()
        WriteControlSets()
        ' The applet key must already exist, since without it the form writes nothing (see the
        ' next test).
        Registry.CurrentUser.CreateSubKey(AppletKey).Close()
        ' regedit.exe, the stand-in, lies beside the tests.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Using Form As New fDriverFilters()
            Activate(Form, "Disk drives")
        End Using
        Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(AppletKey)
            ' LastKey is the full class key path behind "My Computer\".
            Assert.Equal("My Computer\HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Class\" & DiskDrives, CStr(Key.GetValue("LastKey")), ignoreCase:=True)
        End Using
    End Sub

    <Fact>
    Public Sub Job3_WithoutTheAppletKeyWritesAndStartsNothing()
        WriteControlSets()
        ' No regedit.exe here: starting it would throw.
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        Using Form As New fDriverFilters()
            Activate(Form, "Disk drives")
        End Using
        ' The form did not create the applet key either.
        Assert.Null(Registry.CurrentUser.OpenSubKey(AppletKey))
    End Sub

    <Fact>
    Public Sub Job4_ClosingTheFormClosesEveryKeyItHolds()
        WriteControlSets()
        ' There is no Using block here, because closing a shown form also disposes it.
        Dim Form As New fDriverFilters()
        ' The keys behind both the combo items and the rows must be closed.
        Dim Keys As New List(Of RegistryKey)(ControlSets(Form).Items.Cast(Of RegistryKey))

        Keys.AddRange(Filters(Form).Items.Cast(Of ListViewItem).Select(Function(Item) CType(Item.Tag, RegistryKey)))
        Form.Show()
        Form.Close()
        Keys.ForEach(AddressOf AssertClosed)
    End Sub
End Class

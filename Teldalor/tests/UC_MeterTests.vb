Imports Microsoft.Win32

' The database, the meters file and the registry are process-wide, and so are the forms' settings.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a fresh instance and so a database file of its own; Open builds a whole MainForm
''' and returns its meter panel, and the asserts read the panel's controls, Step12's label,
''' My.Settings or the UserProfile table.
''' </summary>
Public Class UC_MeterTests
    Implements IDisposable

    Const Mac As String = "D0A1000000F1"
    Private form As MainForm

    Shared Sub New()
        ' Mono's own registry, in a folder of the tests' own.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
    End Sub

    ''' <summary>
    ''' A new database, a meters file holding the given meters and the given Bluetooth COM ports.
    ''' </summary>
    Sub New()
        ' The file does not exist yet, so the first GetDBData call creates it and runs
        ' Teldalor.sql, and each test starts from the seeded profile and settings.
        GetDBData.DBFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db3")
        ' The default meters file holds one meter whose mac is the Mac constant; tests expect its
        ' name first in cb_comport and the constant in lb_BLE_MAC.
        Meters("meter = Test Meter" & vbLf & "mac = " & Mac)
        ' With no arguments the key holds only the COM1 entry, whose name lacks the BthModem
        ' prefix, so getBluetooth_COM_Port_List returns an empty list.
        BluetoothPorts()
    End Sub

    Shared Sub Meters(ByVal lines As String)
        ' GetTempFileName makes a new empty file, and WriteAllText replaces its content, so
        ' Meters("") leaves an empty meters file.
        Dim file As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(file, lines)
        Environment.SetEnvironmentVariable("BLE_STANDIN_METERS", file)
    End Sub

    Shared Sub BluetoothPorts(ByVal ParamArray ports() As String)
        ' Passing False makes a missing key no error; removing the whole tree drops ports from an
        ' earlier call before the new ones go in.
        Registry.LocalMachine.DeleteSubKeyTree("HARDWARE\DEVICEMAP\SERIALCOMM", False)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            key.SetValue("\Device\Serial0", "COM1")
            For i = 0 To ports.Length - 1
                ' The index keeps the value names distinct: BluetoothPorts("COM7") adds
                ' "\Device\BthModem0" = "COM7", which the prefix filter then lists.
                key.SetValue("\Device\BthModem" & i, ports(i))
            Next
        End Using
    End Sub

    Function Open() As UC_Meter
        ' Closing the old form saves My.Settings in its FormClosed handler; the new form reloads
        ' the profile from the database, so a second Open acts as the next start of the program.
        If form IsNot Nothing Then form.Close()
        form = New MainForm()
        form.Show()
        Application.DoEvents()
        Return form.Step12.Meter
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    Shared Function Items(ByVal combo As ComboBox) As String()
        Return combo.Items.Cast(Of Object).Select(Function(item) combo.GetItemText(item)).ToArray()
    End Function

    Shared Function Profile(ByVal column As String) As String
        ' Reads the table again rather than dr_Now_UserProfile, so the asserts check what
        ' btn_Save_Click actually wrote.
        Return GetDBData.Query("SELECT * FROM UserProfile").Rows(0)(column).ToString()
    End Function

    ''' <summary>
    ''' What a user's pick in the list raises.
    ''' </summary>
    Shared Sub Commit(ByVal combo As ComboBox, ByVal index As Integer)
        combo.SelectedIndex = index
        ' Setting SelectedIndex does not raise SelectionChangeCommitted, which ComboBox raises
        ' only for a user's pick, so the protected raiser is called through reflection.
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(combo, {EventArgs.Empty})
    End Sub

    <Fact>
    Sub ChoosesMultiUserMeterAndItsSlot()
        Dim panel As UC_Meter = Open()
        Assert.Equal({"Glucose Meter", "Pressure Meter", "Thermometer", "Glucose Pressure Meter", "Oximeter"}, Items(panel.CB_Meter))
        Assert.False(panel.cb_UserNo.Visible)

        panel.CB_Meter.SelectedIndex = 1
        Assert.True(panel.cb_UserNo.Visible)
        Assert.Equal({"User 1", "User 2"}, Items(panel.cb_UserNo))
        Commit(panel.cb_UserNo, 1)
        ' Committing index 1 ("User 2") stores the one-based user number 2.
        Assert.Equal(2, Global.Teldalor.My.MySettings.Default.SUserNo)
        Assert.Equal("BP - Wired", form.Step12.lb_Choice.Text)
    End Sub

    <Fact>
    Sub ChoosesWirelessMeterOrBluetoothPort()
        BluetoothPorts("COM7")
        Dim panel As UC_Meter = Open()
        panel.cb_Conway.SelectedIndex = 1
        Assert.Equal({"Test Meter", "Auto link(V2,V3)", "COM7"}, Items(panel.cb_comport))
        Assert.Equal(Mac, panel.lb_BLE_MAC.Text)
        Assert.Equal("BG - Wireless " & Mac, form.Step12.lb_Choice.Text)

        panel.cb_comport.SelectedIndex = 2
        Assert.False(panel.lb_BLE_MAC.Visible)
        Assert.Equal("BG - Wireless 7", form.Step12.lb_Choice.Text)

        ' Wireless as the only transfer: its row is the first, and it is saved as wireless.
        GetDBData.Update("UPDATE SoftSetting SET ConWayShow = 2", New Dictionary(Of String, Object))
        panel = Open()
        panel.cb_Conway.SelectedIndex = 0
        Assert.Equal(Mac, panel.lb_BLE_MAC.Text)
        form.Step12.btn_Save.PerformClick()
        ' Expected result: ConWay is 1 and the meter's MAC is written, even though the only row
        ' shown is at index 0.
        Assert.Equal("1 " & Mac, Profile("ConWay") & " " & Profile("MeterBLEMAC"))
    End Sub

    <Fact>
    Sub SavedChoicesShowAtNextStart()
        Dim panel As UC_Meter = Open()
        panel.CB_Meter.SelectedIndex = 1
        Commit(panel.cb_UserNo, 1)
        panel.cb_Conway.SelectedIndex = 1
        form.Step12.btn_Save.PerformClick()
        Assert.Equal(Mac, Profile("MeterBLEMAC"))

        panel = Open()
        Assert.Equal("Pressure Meter", panel.CB_Meter.Text)
        Assert.Equal("User 2", panel.cb_UserNo.Text)
        Assert.Equal("Wireless", panel.cb_Conway.Text)
        Assert.Equal(Mac, panel.cb_comport.SelectedValue)
    End Sub

    <Fact>
    Sub WirelessWithNoDeviceShowsNoDeviceMessage()
        Meters("")
        Dim panel As UC_Meter = Open()
        panel.cb_Conway.SelectedIndex = 1
        Assert.True(panel.lb_NoComMsg.Visible)
        Assert.Equal("No Bluetooth meter or port found", panel.lb_NoComMsg.Text)
        Assert.False(panel.cb_comport.Visible)
        ' With no device and the port list hidden, the check still gives 0, so Save is not
        ' refused.
        Assert.Equal(0, panel.checkUIbySave())
    End Sub

    <Fact>
    Sub CheckUIbySaveNamesWhatIsMissing()
        Dim panel As UC_Meter = Open()
        panel.cb_Conway.SelectedIndex = 1
        Assert.Equal(0, panel.checkUIbySave())
        panel.cb_comport.SelectedIndex = -1
        Assert.Equal(2, panel.checkUIbySave())
        ' A bound list takes -1 only at the second try, as on Windows.
        panel.cb_Conway.SelectedIndex = -1
        panel.cb_Conway.SelectedIndex = -1
        Assert.Equal(1, panel.checkUIbySave())
    End Sub

    <Fact>
    Sub WiredSavesNoBluetoothMac()
        ' The profile starts wireless with the MAC stored, so the test can see that switching to
        ' wired replaces it on save.
        GetDBData.Update("UPDATE UserProfile SET ConWay = 1, MeterBLEMAC = @MAC", New Dictionary(Of String, Object) From {{"@MAC", Mac}})
        Dim panel As UC_Meter = Open()
        Assert.Equal(Mac, panel.lb_BLE_MAC.Text)
        panel.cb_Conway.SelectedIndex = 0
        form.Step12.btn_Save.PerformClick()
        Assert.Equal("0 000000000000", Profile("ConWay") & " " & Profile("MeterBLEMAC"))
    End Sub
End Class

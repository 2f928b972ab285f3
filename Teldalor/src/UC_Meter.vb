' Builds a user control where the user picks a meter model, an optional user number, a wired or
' wireless connection, and a wireless port or Bluetooth device. UC_Meter_Load_1 fills the meter
' list from PublicFunction's meter table and preselects the profile's meter. It then builds the
' connection-way list from the soft-setting row, and for wireless it builds the port list. Choices
' leave the control through rtEvent_MeterID, rtEvent_CONNECT and rtEvent_CONNECT_BLE, while two
' bIsSetDataSource flags keep SelectedIndexChanged handlers quiet during rebinding. checkUIbySave
' and getParameter read the final state back for saving.
Option Strict On
Imports System.Text.RegularExpressions
Imports TeldaLor.BLE_PcLink.Connection

Public Class UC_Meter
    '建構UC_Meter
    Sub New(ByVal bShowPicture As Boolean, ByVal textColor As Color, ByVal MODE As UC_Step12.setMode)

        ' 此為設計工具所需的呼叫。
        InitializeComponent()

        ' Stored rather than applied here, because UC_Meter_Load hands it to UI_setup, which sizes
        ' everything from the control's size at load time.
        ShowPicture = bShowPicture

        ' The user-number row can appear only in download and softsetting modes; in other modes
        ' CB_Meter_SelectedIndexChanged hides it even for multi-user meters.
        If MODE = UC_Step12.setMode.download OrElse MODE = UC_Step12.setMode.softsetting Then
            bShowUserNo = True
        Else
            bShowUserNo = False
        End If

        lb_BLE_MAC.ForeColor = textColor
        lb_NoComMsg.ForeColor = textColor
        lb_comport.ForeColor = textColor
        lbConway.ForeColor = textColor
        l_UserNo.ForeColor = textColor
        Label3.ForeColor = textColor
        lb_BLE_MAC.Text = ""
    End Sub

    ''' <summary>
    ''' Lays out the rows relative to GroupBox1, which fills the control with a 2-pixel margin. Rows
    ''' sit 33 pixels apart and each combo is 155 pixels right of its label. Without a picture:
    ''' Label3 at (5,17), l_UserNo (5,50), lbConway (5,83), lb_comport (5,116), combos at x=160.
    ''' </summary>
    Private Sub UI_setup(ByVal ShowPicture As Boolean)
        GroupBox1.Location = New Point(2, 2)
        GroupBox1.Size = New Size(Me.Size.Width - 4, Me.Size.Height - 4)
        PB_MeterPicture.Location = New Point(5, 12)
        ' Width is used for both sides, so the picture is square and its height grows with the
        ' control's width.
        PB_MeterPicture.Size = New Size(GroupBox1.Size.Width - 10, GroupBox1.Size.Width - 10)
        PB_MeterPicture.Visible = ShowPicture

        If Not ShowPicture Then
            Label3.Location = New Point(PB_MeterPicture.Location.X, PB_MeterPicture.Location.Y + 5)
        Else
            ' With the picture shown, the first row starts 10 pixels below its bottom edge.
            Label3.Location = New Point(PB_MeterPicture.Location.X - 2, PB_MeterPicture.Location.Y + PB_MeterPicture.Size.Height + 10)

        End If
        l_UserNo.Location = New Point(Label3.Location.X, Label3.Location.Y + 33)
        lbConway.Location = New Point(l_UserNo.Location.X, l_UserNo.Location.Y + 33)
        lb_comport.Location = New Point(lbConway.Location.X, lbConway.Location.Y + 33)
        CB_Meter.Location = New Point(Label3.Location.X + 155, Label3.Location.Y)
        cb_UserNo.Location = New Point(l_UserNo.Location.X + 155, l_UserNo.Location.Y)
        cb_Conway.Location = New Point(lbConway.Location.X + 155, lbConway.Location.Y)
        cb_comport.Location = New Point(lb_comport.Location.X + 155, lb_comport.Location.Y)

        lb_BLE_MAC.Location = New Point(cb_comport.Location.X, cb_comport.Location.Y + 30)
        ' The no-device message sits exactly over the port label, so the two are swapped by
        ' visibility rather than moved.
        lb_NoComMsg.Location = lb_comport.Location
    End Sub

    ''' <summary>
    ''' Hiding the user row moves the connection and port rows up into its slot, keeping 33-pixel
    ''' spacing under the meter row. Showing it puts them back below the user row. Either way
    ''' GroupBox1 is resized so that it ends 32 pixels below the port label.
    ''' </summary>
    Private Sub showUserNo(ByVal p As Boolean)
        cb_UserNo.Enabled = p
        cb_UserNo.Visible = p
        l_UserNo.Visible = p
        If p = False Then
            cb_Conway.Location = New Point(CB_Meter.Location.X, CB_Meter.Location.Y + 33)
            cb_comport.Location = New Point(cb_Conway.Location.X, cb_Conway.Location.Y + 33)
            lb_BLE_MAC.Location = New Point(cb_comport.Location.X, cb_comport.Location.Y + 30)
            lbConway.Location = New Point(Label3.Location.X, Label3.Location.Y + 33)
            lb_comport.Location = New Point(lbConway.Location.X, lbConway.Location.Y + 33)
        Else
            cb_Conway.Location = New Point(cb_UserNo.Location.X, cb_UserNo.Location.Y + 33)
            cb_comport.Location = New Point(cb_Conway.Location.X, cb_Conway.Location.Y + 33)
            lb_BLE_MAC.Location = New Point(cb_comport.Location.X, cb_comport.Location.Y + 30)
            lbConway.Location = New Point(l_UserNo.Location.X, l_UserNo.Location.Y + 33)
            lb_comport.Location = New Point(lbConway.Location.X, lbConway.Location.Y + 33)
        End If

        GroupBox1.Size = New Size(GroupBox1.Size.Width, lb_comport.Location.Y + lb_comport.Size.Height + 32)
        lb_NoComMsg.Location = lb_comport.Location
    End Sub
    ''' <summary>
    ''' 顯示血糖機型
    ''' </summary>
    Private Sub UC_Meter_Load(sender As Object, e As EventArgs)
        ' Layout comes first because setting CB_Meter.SelectedIndex during loading can run
        ' CB_Meter_SelectedIndexChanged, whose showUserNo places controls relative to the
        ' positions set here.
        UI_setup(ShowPicture)
        UC_Meter_Load_1()
    End Sub


    ''' <summary>
    ''' Clears and refills every list, so it can be called again to rebuild the control from the
    ''' current profile and resource strings.
    ''' </summary>
    Friend Sub UC_Meter_Load_1()
        CB_Meter.Items.Clear()

        Label3.Text = MainForm.Default.rm.GetString("DownLoad_Step2_Meter")
        l_UserNo.Text = MainForm.Default.rm.GetString("UserNo")

        DT_MeterInfo = PublicFunction.getMeterInfo_ALL()

        ' CurIdx stays 0 when no AutoNo equals the profile's MeterNo, so the first meter is
        ' selected by default.
        Dim CurIdx = 0
        Dim p = 0
        Dim tag(DT_MeterInfo.Rows.Count - 1) As String
        For Each row As DataRow In DT_MeterInfo.Rows
            tag(p) = row("AutoNo").ToString()
            CB_Meter.Items.Add(row("MeterName").ToString())

            If row("AutoNo").ToString.Equals(PublicFunction.dr_Now_UserProfile("MeterNo").ToString()) Then
                CurIdx = p
            End If

            p += 1
        Next

        ' The tag array is parallel to the combo items; getParameter turns SelectedIndex back into
        ' AutoNo through it, so both must be filled in the same order.
        CB_Meter.Tag = tag
        CB_Meter.SelectedIndex = CurIdx

        Dim dt As New DataTable
        dt.Columns.Add("Display", GetType(String))
        dt.Columns.Add("Value", GetType(Integer))
        ' The binding is dropped first because a bound ComboBox does not allow Items.Clear.
        cb_Conway.DataSource = Nothing

        cb_Conway.Items.Clear()

        lb_NoComMsg.Text = MainForm.Default.rm.GetString("ComPort_Non")
        lb_comport.Text = MainForm.Default.rm.GetString("DownLoad_Step2_Comport")

        lbConway.Text = MainForm.Default.rm.GetString("Conway")
        cb_Conway.Visible = True
        lbConway.Visible = True

        ' ConWayShow 1 offers only wired (Value 1) and hides the row, since there is nothing to
        ' choose. 2 offers only wireless (Value 2), and any other value offers both.
        If Convert.ToInt32(PublicFunction.dt_SoftSetting.Rows(0)("ConWayShow").ToString) = 1 Then '有線傳輸
            cb_Conway.Visible = False
            lbConway.Visible = False
            Dim newRow2 As DataRow
            newRow2 = dt.NewRow()
            newRow2("Display") = MainForm.Default.rm.GetString("Conway_Wired")
            newRow2("Value") = 1
            dt.Rows.Add(newRow2)
        ElseIf Convert.ToInt32(PublicFunction.dt_SoftSetting.Rows(0)("ConWayShow").ToString) = 2 Then '無線傳輸
            Dim newRow2 As DataRow
            newRow2 = dt.NewRow()
            newRow2("Display") = MainForm.Default.rm.GetString("Conway_Wireless")
            newRow2("Value") = 2
            dt.Rows.Add(newRow2)
        Else '有線 無線
            Dim newRow2 As DataRow
            newRow2 = dt.NewRow()
            newRow2("Display") = MainForm.Default.rm.GetString("Conway_Wired")
            newRow2("Value") = 1
            dt.Rows.Add(newRow2)

            Dim newRow3 As DataRow
            newRow3 = dt.NewRow()
            newRow3("Display") = MainForm.Default.rm.GetString("Conway_Wireless")
            newRow3("Value") = 2
            dt.Rows.Add(newRow3)
        End If

        ' Keeps cb_Conway_SelectedIndexChanged from reacting to the binding and the SelectedValue
        ' assignment, so cb_Conway_select_Event runs only through the explicit calls below.
        bIsSetDataSource_Conway = True

        cb_Conway.DisplayMember = "Display"
        cb_Conway.ValueMember = "Value"
        cb_Conway.DataSource = dt

        ' getParameter saves the row's Value less one, so "1" means wireless (Value 2).
        If PublicFunction.dr_Now_UserProfile("ConWay").ToString = "1" Then '無線
            cb_Conway.SelectedValue = 2

            '衛署據一-028  2020.04.08  Add
            LoadLocalComPort_BLE(PublicFunction.dr_Now_UserProfile("MeterBLEMAC").ToString())
            cb_Conway_select_Event()
        Else
            cb_Conway.SelectedValue = 1
            cb_Conway_select_Event()
        End If
        ' The drop-down widths are measured with this control's Graphics, which the Using block
        ' disposes.
        Using thisGraphics = CreateGraphics()
            cb_Conway.DropDownWidth = PublicFunction.getComboboxDropDownWidth(dt, cb_Conway, thisGraphics)
            CB_Meter.DropDownWidth = PublicFunction.getComboboxDropDownWidth_1(CB_Meter, thisGraphics)
        End Using

        PB_MeterPicture.BackgroundImageLayout = ImageLayout.Stretch
        ' Cleared only after all setup, so user changes from here on reach cb_Conway_select_Event.
        bIsSetDataSource_Conway = False

    End Sub

    '20.04.08  Add
    Private Sub LoadLocalComPort_BLE(ByVal BLE_MAC As String)
        cb_comport.DataSource = Nothing

        cb_comport.Items.Clear()

        Dim dt As New DataTable

        dt.Columns.Add("Display", GetType(String))
        dt.Columns.Add("Value", GetType(String))

        Dim Last_BLE_MAC As String = ""


        Dim BLEList As List(Of String) = PublicFunction.getBluetooth_COM_Port_List()

        Dim BLE_devices As List(Of BLEConnection.BLE_devices)
        BLE_devices = MainForm.BLE_win.Find_BLE_Devices()

        ' With neither kind of device the list holds only the placeholder row and the port row is
        ' hidden.
        If BLE_devices.Count = 0 AndAlso BLEList.Count = 0 Then '無裝置
            Dim newRow As DataRow = dt.NewRow()
            newRow("Display") = MainForm.Default.rm.GetString("ComPort_Non")
            newRow("Value") = "000000000000"
            dt.Rows.Add(newRow)
            cb_comport.Visible = False
            lb_comport.Visible = False
        Else
            If BLE_devices.Count > 0 Then
                ' This default keeps a device selected when the saved MAC is not among those
                ' found.
                Last_BLE_MAC = BLE_devices(0).MAC.ToUpper
            End If

            For p As Integer = 0 To BLE_devices.Count - 1
                Dim BLE_device = BLE_devices(p)
                Dim newRow As DataRow = dt.NewRow()

                newRow("Display") = BLE_device.deviceName
                newRow("Value") = BLE_device.MAC.ToUpper
                dt.Rows.Add(newRow)

                ' Both sides are uppercased, so the MAC match ignores case.
                If BLE_MAC.ToUpper = BLE_device.MAC.ToUpper Then
                    Last_BLE_MAC = BLE_MAC.ToUpper
                End If

                cb_comport.Visible = True
                lb_comport.Visible = True
            Next
        End If


        ' This block runs after the BLE rows, so a saved "0" or a matching COM number overrides
        ' the BLE default.
        If BLEList.Count > 0 Then '有虛擬COM
            Dim newRow As DataRow = dt.NewRow()
            newRow("Display") = MainForm.Default.rm.GetString("DownLoad_Step2_AutoLink") + "(V2,V3)"
            newRow("Value") = "0"
            dt.Rows.Add(newRow)

            If BLE_MAC = "0" Then
                Last_BLE_MAC = "0"
            End If

            For Each COMx2 In BLEList
                ' Keeps only digits: "COM12" becomes "12", stored in the String Value column as
                ' "12" and matched against a saved "12".
                Dim COMx As String = Regex.Replace(COMx2, "[^0-9]", "")

                Dim newRow2 As DataRow = dt.NewRow()
                newRow2("Display") = "COM" + COMx
                newRow2("Value") = Integer.Parse(COMx)
                dt.Rows.Add(newRow2)

                If COMx = BLE_MAC Then
                    Last_BLE_MAC = BLE_MAC
                End If
            Next

            ' Empty here means no BLE device and no match, so the auto-link row "0" is selected.
            If Last_BLE_MAC = "" Then
                Last_BLE_MAC = "0"
            End If
        End If


        ' Mutes cb_comport_SelectedIndexChanged while rebinding; cb_comport_Selected is called
        ' once directly below instead.
        bIsSetDataSource_Comport = True

        cb_comport.DisplayMember = "Display"
        cb_comport.ValueMember = "Value"
        cb_comport.DataSource = dt


        cb_comport.SelectedValue = Last_BLE_MAC
        cb_comport_Selected()

        Using thisGraphics = CreateGraphics()
            cb_comport.DropDownWidth = PublicFunction.getComboboxDropDownWidth(dt, cb_comport, thisGraphics)
        End Using
        bIsSetDataSource_Comport = False
    End Sub

    Private bIsSetDataSource_Comport As Boolean
    Private Sub cb_comport_SelectedIndexChanged(sender As Object, e As EventArgs)
        If bIsSetDataSource_Comport Then Exit Sub
        '20.04.08  Add
        cb_comport_Selected()
    End Sub
    ''' <summary>
    ''' In wireless mode, classifies the selected value by comparing its length with the
    ''' 12-character placeholder. A longer value, or the placeholder itself, shows the no-device
    ''' message. A shorter one, such as "0" or "5", is a virtual COM port, and a 12-character value
    ''' is shown as a BLE address. The value is then raised through rtEvent_CONNECT_BLE.
    ''' </summary>
    Private Sub cb_comport_Selected()

        ' Value 2 is the wireless row.
        If CInt(cb_Conway.SelectedValue) = 2 Then
            Dim B_MAC As String
            Try
                B_MAC = cb_comport.SelectedValue.ToString()

                If B_MAC.Length > "000000000000".Length OrElse B_MAC = "000000000000" Then '無裝置
                    lb_BLE_MAC.Visible = False
                    cb_comport.Visible = False
                    lb_comport.Visible = False
                    lb_BLE_MAC.Text = ""
                    lb_NoComMsg.Visible = True
                Else
                    If B_MAC.Length <> "000000000000".Length Then '虛擬COM
                        cb_comport.Visible = True
                        lb_comport.Visible = True
                        lb_BLE_MAC.Text = ""
                        lb_BLE_MAC.Visible = False
                        lb_NoComMsg.Visible = False
                    Else '藍芽
                        lb_BLE_MAC.Visible = True
                        cb_comport.Visible = True
                        lb_comport.Visible = True
                        lb_BLE_MAC.Text = B_MAC
                        lb_NoComMsg.Visible = False
                    End If
                End If

                RaiseEvent rtEvent_CONNECT_BLE(False, cb_comport.SelectedValue.ToString())
            Catch
                If cb_comport.Items.Count = 1 Then
                    lb_NoComMsg.Visible = True
                End If
            End Try

        Else
            Try
                ' Wired mode sends the value as a COM number; a value that is not an integer, or
                ' Nothing, raises no event.
                RaiseEvent rtEvent_CONNECT(False, Integer.Parse(cb_comport.SelectedValue.ToString()))
            Catch
            End Try
        End If
    End Sub

    Private bIsSetDataSource_Conway As Boolean

    Private Sub cb_Conway_SelectedIndexChanged(sender As Object, e As EventArgs)
        If bIsSetDataSource_Conway Then Exit Sub
        cb_Conway_select_Event()
    End Sub
    ''' <summary>
    ''' Wireless mode rebuilds the port list from the profile's saved MAC, not from the current port
    ''' selection. Because LoadLocalComPort_BLE already raises rtEvent_CONNECT_BLE through
    ''' cb_comport_Selected, listeners can receive the same value twice. Wired mode reports port 0
    ''' and hides the port row.
    ''' </summary>
    Private Sub cb_Conway_select_Event()
        '20.06.18  Add
        If CInt(cb_Conway.SelectedValue) = 2 Then '藍芽
            LoadLocalComPort_BLE(PublicFunction.dr_Now_UserProfile("MeterBLEMAC").ToString())

            If Not cb_comport.SelectedValue Is Nothing Then
                RaiseEvent rtEvent_CONNECT_BLE(False, cb_comport.SelectedValue.ToString())
            End If

            If Not cb_comport.SelectedValue Is Nothing Then
                showComPort(cb_comport.SelectedValue.ToString())
            End If

        Else   '有線
            RaiseEvent rtEvent_CONNECT(True, 0)

            showComPort(String.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Applies the same visibility rules as cb_comport_Selected but raises no event; an empty
    ''' string hides the whole port row for wired mode.
    ''' </summary>
    Private Sub showComPort(ByVal MAC As String)
        If MAC = String.Empty Then
            lb_NoComMsg.Visible = False
            cb_comport.Visible = False
            lb_comport.Visible = False
            lb_BLE_MAC.Visible = False
            Return
        End If

        If MAC.Length > "000000000000".Length OrElse MAC = "000000000000" Then '無裝置
            cb_comport.Visible = False
            lb_comport.Visible = False
            lb_BLE_MAC.Visible = False
            lb_BLE_MAC.Text = ""
            lb_NoComMsg.Visible = True
            Return
        End If

        If MAC.Length <> "000000000000".Length Then '虛擬COM
            cb_comport.Visible = True
            lb_comport.Visible = True
            lb_BLE_MAC.Visible = False
            lb_NoComMsg.Visible = False
            lb_BLE_MAC.Text = ""
        Else
            cb_comport.Visible = True
            lb_comport.Visible = True
            lb_BLE_MAC.Visible = True
            lb_NoComMsg.Visible = False
            lb_BLE_MAC.Text = MAC

        End If

    End Sub

    Dim DT_MeterInfo As DataTable
    Dim ShowPicture As Boolean
    Dim bShowUserNo As Boolean
    Friend Delegate Sub returnEvent(ByVal tmp As String, ByVal bMultiUser As Boolean, ByVal Meter_AutoNo As String)
    Friend Delegate Sub returnEvent2(ByVal bIsCable As Boolean, ByVal iCOM As Integer)
    Friend Delegate Sub returnEvent_BLE(ByVal bIsCable As Boolean, ByVal MAC As String)
    Friend Event rtEvent_MeterID As returnEvent
    Friend Event rtEvent_CONNECT As returnEvent2
    Friend Event rtEvent_CONNECT_BLE As returnEvent_BLE
    ''' <summary>
    ''' Set by CB_Meter_SelectedIndexChanged and read by getParameter to decide whether a
    ''' MeterUserNo row is saved.
    ''' </summary>
    Private bMultiUser As Boolean

    ''' <summary>
    ''' Finds the table row by matching display name to CB_Meter.Text, taking the first match.
    ''' </summary>
    Private Sub CB_Meter_SelectedIndexChanged(sender As Object, e As EventArgs)

        Dim row As DataRow = Nothing
        For Each dr As DataRow In DT_MeterInfo.Rows
            If dr("MeterName").ToString.Equals(CB_Meter.Text) Then
                row = dr
                Exit For
            End If
        Next

        Dim iUserNo As Integer = 0
        iUserNo = Convert.ToInt16(row("UserNo").ToString())
        bMultiUser = False
        ' A meter with more than one user gets rows "User 1" to "User n" valued 1 to n. The last
        ' choice is restored from My.Settings.SUserNo.
        If iUserNo > 1 Then
            '多User型號
            bMultiUser = True
            If bShowUserNo Then
                showUserNo(True)
            Else
                showUserNo(False)
            End If
            cb_UserNo.DataSource = Nothing
            Dim dt As New DataTable
            dt.Columns.Add("Display", GetType(String))
            dt.Columns.Add("Value", GetType(Integer))
            For p = 1 To iUserNo
                Dim newRow3 As DataRow
                newRow3 = dt.NewRow()
                newRow3("Display") = MainForm.Default.rm.GetString("User") & " " & p
                newRow3("Value") = p
                dt.Rows.Add(newRow3)
            Next

            cb_UserNo.DisplayMember = "Display"
            cb_UserNo.ValueMember = "Value"
            cb_UserNo.DataSource = dt
            cb_UserNo.SelectedValue = My.Settings.SUserNo

            Using thisGraphics = CreateGraphics()
                cb_UserNo.DropDownWidth = PublicFunction.getComboboxDropDownWidth(dt, cb_UserNo, thisGraphics)
            End Using

        Else
            '單User型號
            showUserNo(False)

        End If

        Try
            ' The path is relative, so it resolves against the process's current directory, for
            ' example image\<MeterName>.jpg.
            Dim path As String = "image\" + row("MeterName").ToString + ".jpg"
            ' The old image is disposed before replacement so that its file handle is released.
            PB_MeterPicture.Image?.Dispose()
            PB_MeterPicture.Image = Image.FromFile(path)
        Catch ex As Exception
            ' Any load failure leaves a blank LightSteelBlue box instead of an error.
            PB_MeterPicture.Image = Nothing
            PB_MeterPicture.BackColor = Color.LightSteelBlue
        End Try

        RaiseEvent rtEvent_MeterID(row("MeterID").ToString(), bMultiUser, row("AutoNo").ToString())
    End Sub


    '确认整Form依UI逻辑储存资料
    Friend Function checkUIbySave() As Integer
        If cb_Conway.SelectedIndex = -1 Then '选择传输方式
            Return 1
        ElseIf (cb_comport.Visible AndAlso Not cb_comport.SelectedValue Is Nothing) OrElse Not cb_comport.Visible Then

        Else
            Return 2
        End If
        Return 0
    End Function

    '取得要储存的Parameter列表
    Friend Function getParameter() As DataTable
        Dim p As New DataTable
        p.Columns.Add("Name", GetType(String))
        p.Columns.Add("Value", GetType(String))

        Dim MeterNoSet() As String = CType(CB_Meter.Tag, String())
        p.Rows.Add("MeterNo", MeterNoSet(CB_Meter.SelectedIndex))

        If bMultiUser Then
            ' Index plus one, so the second user gives "'2'".
            p.Rows.Add("MeterUserNo", "'" & (cb_UserNo.SelectedIndex + 1).ToString & "'")
        End If


        ' Wireless (Value 2) is saved as "'1'" and wired (Value 1) as "'0'".
        p.Rows.Add("ConWay", "'" & (CInt(cb_Conway.SelectedValue) - 1).ToString & "'")


        If CInt(cb_Conway.SelectedValue) = 1 Then '有线
            p.Rows.Add("MeterComPort", "0")
            p.Rows.Add("MeterBLEMAC", "'000000000000'")
        Else '无线
            If cb_comport.SelectedValue Is Nothing Then
                p.Rows.Add("MeterBLEMAC", "'000000000000'")
            Else
                ' Depending on the selected row, this may be a BLE MAC, the auto-link "0", or COM
                ' digits such as "5".
                p.Rows.Add("MeterBLEMAC", "'" + cb_comport.SelectedValue.ToString + "'")
            End If

            p.Rows.Add("MeterComPort", "0")
        End If

        Return p
    End Function


    ''' <summary>
    ''' SelectionChangeCommitted fires only for a user's choice, so the programmatic restore in
    ''' CB_Meter_SelectedIndexChanged does not rewrite the setting.
    ''' </summary>
    Private Sub cb_UserNo_SelectionChangeCommitted(sender As Object, e As EventArgs)
        My.Settings.SUserNo = Convert.ToInt32(cb_UserNo.SelectedValue.ToString())
    End Sub

End Class

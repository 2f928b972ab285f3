''' <summary>
''' Step screen that holds the meter panel: shows the meter and connection that the panel reports,
''' and saves the panel's choices into the current user profile.
''' </summary>
Public Class UC_Step12
    Public Enum setMode
        download
        softsetting
    End Enum

    Friend WithEvents Meter As UC_Meter

    Private MeterID As String = ""
    Private bIsCable As Boolean = True
    Private iCOM As Integer
    Private MAC As String = ""

    Sub New(ByVal MODE As setMode)
        InitializeComponent()

        Meter = New UC_Meter(True, ForeColor, MODE)
        Meter.Location = New Point(3, 3)
        ' The panel grows with the rows that it shows.
        Meter.AutoSize = True
        Controls.Add(Meter)
        btn_Save.Text = MainForm.Default.rm.GetString("Save")
    End Sub

    Private Sub Meter_rtEvent_MeterID(ByVal tmp As String, ByVal bMultiUser As Boolean, ByVal Meter_AutoNo As String) Handles Meter.rtEvent_MeterID
        MeterID = tmp
        ShowChoice()
    End Sub

    Private Sub Meter_rtEvent_CONNECT(ByVal bIsCable As Boolean, ByVal iCOM As Integer) Handles Meter.rtEvent_CONNECT
        Me.bIsCable = bIsCable
        Me.iCOM = iCOM
        MAC = ""
        ShowChoice()
    End Sub

    Private Sub Meter_rtEvent_CONNECT_BLE(ByVal bIsCable As Boolean, ByVal MAC As String) Handles Meter.rtEvent_CONNECT_BLE
        Me.bIsCable = bIsCable
        Me.MAC = MAC
        ShowChoice()
    End Sub

    ''' <summary>
    ''' Meter ID, then the connection: wired, or wireless with the MAC, auto-link "0" or COM number.
    ''' </summary>
    Private Sub ShowChoice()
        Dim rm = MainForm.Default.rm
        If bIsCable Then
            lb_Choice.Text = MeterID & " - " & rm.GetString("Conway_Wired")
        Else
            lb_Choice.Text = MeterID & " - " & rm.GetString("Conway_Wireless") & " " & If(MAC = "", "COM" & iCOM, MAC)
        End If
    End Sub

    ''' <summary>
    ''' Writes the panel's parameters into the current user profile row; text values lose the
    ''' quotes that getParameter puts around them.
    ''' </summary>
    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
        Select Case Meter.checkUIbySave()
            Case 1
                MessageBox.Show(MainForm.Default.rm.GetString("Save_NoConway"))
            Case 2
                MessageBox.Show(MainForm.Default.rm.GetString("Save_NoComport"))
            Case 0
                Dim sets As New List(Of String)
                Dim values As New Dictionary(Of String, Object)
                values.Add("@AutoNo", dr_Now_UserProfile("AutoNo"))
                For Each row As DataRow In Meter.getParameter().Rows
                    sets.Add(row("Name").ToString() & " = @" & row("Name").ToString())
                    values.Add("@" & row("Name").ToString(), row("Value").ToString().Trim("'"c))
                Next
                GetDBData.Update("UPDATE UserProfile SET " & String.Join(", ", sets) & " WHERE AutoNo = @AutoNo", values)
                PublicFunction.LoadUserProfile()
        End Select
    End Sub
End Class

Imports System.Resources
Imports TeldaLor.BLE_PcLink.Connection

''' <summary>
''' The main window and the program's start: it shows the step screen in download mode.
''' </summary>
Public Class MainForm
    ''' <summary>
    ''' The open main form.
    ''' </summary>
    Friend Shared [Default] As MainForm

    ''' <summary>
    ''' The Bluetooth LE connection the program uses.
    ''' </summary>
    Friend Shared BLE_win As New BLEConnection()

    ''' <summary>
    ''' The program's string resources.
    ''' </summary>
    Friend rm As ResourceManager = My.Resources.ResourceManager

    Friend Step12 As UC_Step12

    <STAThread()>
    Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm())
    End Sub

    Sub New()
        InitializeComponent()
        [Default] = Me
        PublicFunction.LoadUserProfile()

        Step12 = New UC_Step12(UC_Step12.setMode.download)
        Step12.Dock = DockStyle.Fill
        Controls.Add(Step12)
    End Sub

    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        My.Settings.Save()
    End Sub
End Class

Imports Microsoft.Win32

''' <summary>
''' Data and helpers shared by the screens.
''' </summary>
Module PublicFunction
    ''' <summary>
    ''' The current user profile row and the software settings, loaded at start and after a save.
    ''' </summary>
    Friend dr_Now_UserProfile As DataRow
    Friend dt_SoftSetting As DataTable

    Friend Sub LoadUserProfile()
        dr_Now_UserProfile = GetDBData.Query("SELECT * FROM UserProfile ORDER BY AutoNo LIMIT 1").Rows(0)
        dt_SoftSetting = GetDBData.Query("SELECT * FROM SoftSetting")
    End Sub

    Friend Function getMeterInfo_ALL() As DataTable
        Return GetDBData.Query("SELECT * FROM Meter ORDER BY AutoNo")
    End Function

    ''' <summary>
    ''' The widest "Display" text of the table in the combo's font, never less than the combo's width.
    ''' </summary>
    Friend Function getComboboxDropDownWidth(ByVal dt As DataTable, ByVal combo As ComboBox, ByVal g As Graphics) As Integer
        Return DropDownWidth(dt.Rows.Cast(Of DataRow).Select(Function(row) row("Display").ToString()), combo, g)
    End Function

    Friend Function getComboboxDropDownWidth_1(ByVal combo As ComboBox, ByVal g As Graphics) As Integer
        Return DropDownWidth(combo.Items.Cast(Of Object).Select(Function(item) combo.GetItemText(item)), combo, g)
    End Function

    Private Function DropDownWidth(ByVal texts As IEnumerable(Of String), ByVal combo As ComboBox, ByVal g As Graphics) As Integer
        Dim width As Integer = combo.Width
        For Each item In texts
            width = Math.Max(width, CInt(Math.Ceiling(g.MeasureString(item, combo.Font).Width)))
        Next
        Return width
    End Function

    ''' <summary>
    ''' The Bluetooth virtual COM ports, such as "COM7", as Windows lists them.
    ''' </summary>
    Friend Function getBluetooth_COM_Port_List() As List(Of String)
        Dim ports As New List(Of String)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            If key IsNot Nothing Then
                For Each name In key.GetValueNames()
                    If name.StartsWith("\Device\BthModem") Then ports.Add(key.GetValue(name).ToString())
                Next
            End If
        End Using
        Return ports
    End Function
End Module

Public Structure UI_DB_Pair
    Public type As GetDBData.MeasureType
    Public UI_index As Integer
    Public DB_Value As String
    Public index_String As String
End Structure

Friend Class Lookups
    ''' <summary>
    ''' All three dictionaries are declared without New, so each stays Nothing until some code
    ''' assigns it.
    ''' </summary>
    Friend Shared PrimaryTable, SecondaryTable, TertiaryTable As Dictionary(Of String, Integer)

End Class

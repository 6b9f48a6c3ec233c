Imports System.Data
Imports GaldeLio.Common6

''' <summary>
''' Each check looks up a Name in a Value/Name table and expects either the stored text converted to
''' the requested type or the supplied default.
''' </summary>
Public Class DatabaseMethodsTests

    ''' <summary>
    ''' The numbers matter: the stored text "1" is expected to come back as Fastest, so the
    ''' conversion goes through the enum's value.
    ''' </summary>
    Public Enum Rule
        Slowest = 0
        Fastest = 1
    End Enum

    <Fact>
    Public Sub SettingsReadFromKeyValueTableByPrimaryKeyWithDefaults()
        Dim table As New DataTable
        table.Columns.Add("Value", GetType(String))
        table.Columns.Add("Name", GetType(String))
        table.PrimaryKey = {table.Columns("Name")}
        table.Rows.Add("2.5", "QAE.PreCueTime")
        table.Rows.Add("1", "QAE.FadeAudioRules")
        table.Rows.Add("pound", "Log.AdvertsSymbol")
        table.Rows.Add(DBNull.Value, "Log.Empty")

        Assert.Equal(2.5F, DatabaseMethods.ReadSettingFromDataTable(Of Single)(table, "qae.precuetime", 9999))
        Assert.Equal(Rule.Fastest, DatabaseMethods.ReadSettingFromDataTable(table, "QAE.FadeAudioRules", Rule.Slowest))
        Assert.Equal("pound", DatabaseMethods.ReadSettingFromDataTable(table, "Log.AdvertsSymbol", ""))
        Assert.Equal(7, DatabaseMethods.ReadSettingFromDataTable(table, "Log.Empty", 7))
        Assert.Equal(4, DatabaseMethods.ReadSettingFromDataTable(table, "Log.AdvertsSymbol", 4))
        Assert.Equal(28, DatabaseMethods.ReadSettingFromDataTable(table, "Library.ItemHistoryDayRange", 28))
    End Sub
End Class

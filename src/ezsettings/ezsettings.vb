''' <summary>
''' Site settings: settings.json in the settings directory, one flat JSON object of strings.
''' A key in the file wins, even when empty; an absent key takes its default; a key in neither is "".
''' </summary>
Public Class ezsettings
    Private ReadOnly mSettings As Dictionary(Of String, String)

    Public Sub New(settingsDirectory As String, defaults As Dictionary(Of String, String))
        mSettings = New Dictionary(Of String, String)(defaults)
        Dim path = IO.Path.Combine(settingsDirectory, "settings.json")
        If IO.File.Exists(path) Then
            For Each kv In ezjson.JSON.DecodeFromStr(IO.File.ReadAllText(path))
                mSettings(kv.Key) = kv.Value.GetKnownString()
            Next
        End If
    End Sub

    Public Function Setting(name As String) As String
        Dim value As String = ""
        mSettings.TryGetValue(name, value)
        Return If(value, "")
    End Function
End Class

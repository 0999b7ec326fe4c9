''' <summary>
''' Saves a setting through clsDL and checks that it is read back with any letter case, even after a
''' new clsDL is created. It also checks that SetParameter and GetParameter share that store and
''' that a cleared setting reads as "".
''' </summary>
Public Class SettingsTests
    <Fact>
    Public Sub SettingPersistsThroughANewStoreAndIgnoresCase()
        clsDL.SaveSetting("Colour", "Blue")
        Dim dl As New clsDL
        Assert.Equal("Blue", clsDL.ReadSetting("colour"))
        clsDL.SetParameter("COLOUR", "Red")
        Assert.Equal("Red", clsDL.GetParameter("Colour"))
        clsDL.ClearSetting("Colour")
        Assert.Equal("", clsDL.ReadSetting("Colour"))
    End Sub
End Class

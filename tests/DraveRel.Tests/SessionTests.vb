Public Class SessionTests
    Inherits SimTest

    <Fact>
    Public Sub ConnectReceivesGeneralDataWithTheWorldsTitle()
        World.User("TITLE") = "Test Aircraft"
        Dim general As SimConnectStructs.Struct1? = Nothing
        AddHandler Sim.sendGeneralData, Sub(data) general = data

        Connect()

        Assert.True(Sim.RequestConnectedStatus())
        Assert.Equal("Test Aircraft", general.Value.title)
    End Sub

End Class

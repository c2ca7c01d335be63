' The world is one per process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts from a fresh world, with a SimConnect_Main whose messages are collected.
''' </summary>
Public MustInherit Class SimTest
    Protected ReadOnly Sim As New SimConnect_Main("")
    Protected ReadOnly Messages As New List(Of String)

    Protected Sub New()
        World.Reset()
        AddHandler Sim.sendSimconnectMessage, AddressOf Messages.Add
    End Sub

    ''' <summary>Connects in manual receive mode and receives the open message and the first data.</summary>
    Protected Sub Connect(Optional customMode As Boolean = False, Optional mapAircraftEvents As Boolean = False)
        Sim.connect(customMode, True, mapAircraftEvents)
        Sim.Recieve()
    End Sub
End Class

''' <summary>
''' Drives AgU1816x against the units that test.runsettings attaches to the stand-in. The units
''' keep their state for the whole process, so every test here runs in this one class, one at a
''' time, and reads the state it starts from.
''' </summary>
Public Class AgU1816xTests
    Implements IDisposable

    ''' <summary>
    ''' This is matched word for word against the message of the exception thrown for commands made
    ''' without a connection.
    ''' </summary>
    Private Const NotConnected As String = "A connection to the instrument has not been established."
    ''' <summary>
    ''' xUnit builds a new instance and calls Dispose for every test, so each test gets a new object
    ''' while the units' state carries over.
    ''' </summary>
    Private ReadOnly unit As New AgU1816x

    Private Sub Connect()
        unit.Initialize("U1816A", "TEST0001")
    End Sub

    ''' <summary>
    ''' This runs after tests that never connected or that already closed, so Close must tolerate a
    ''' second call or no connection at all.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        unit.Close()
    End Sub

    <Fact>
    Public Sub InstrumentListKeepsOnlyListedUnitsOfBothVendors()
        ' HELD0006 is listed even though no connection to it succeeds, so listing does not open
        ' the units.
        Assert.Equal(New String() {"U1816A,TEST0001", "U1816C,TEST0002", "U1816C,HELD0006"}, unit.InstrumentList())
    End Sub

    <Fact>
    Public Sub InitializeConnectsToTheUnitWithThatModelAndSerial()
        unit.Initialize("U1816C", "TEST0002")
        Assert.Equal("TEST0002", unit.SerialNumber().TrimEnd(ChrW(0)))

        Assert.Equal("Device not found.", Assert.Throws(Of Exception)(Sub() unit.Initialize("U1816A", "TEST0009")).Message)
        ' Model and serial must both match: the serial of a U1816C unit fails with model U1816A.
        Assert.Equal("Device not found.", Assert.Throws(Of Exception)(Sub() unit.Initialize("U1816A", "TEST0002")).Message)
        ' A prefix of a serial does not match, so the whole string is compared.
        Assert.Equal("Device not found.", Assert.Throws(Of Exception)(Sub() unit.Initialize("U1816A", "TEST000")).Message)

        ' A unit that is found but cannot be opened gives a different message from one that is not
        ' found.
        Assert.Equal("Failed to connect to device.", Assert.Throws(Of Exception)(Sub() unit.Initialize("U1816C", "HELD0006")).Message)
        ' The failed calls leave no connection, even though the connection made above succeeded.
        Assert.Equal(NotConnected, Assert.Throws(Of Exception)(Sub() unit.SerialNumber()).Message)
    End Sub

    <Fact>
    Public Sub CommandsAfterCloseThrow()
        Connect()
        unit.Close()
        Assert.Equal(NotConnected, Assert.Throws(Of Exception)(Sub() unit.InstrumentModel()).Message)
    End Sub

    <Fact>
    Public Sub IdentityQueriesGiveTheUnitsValues()
        Connect()
        Assert.Equal("U1816A", unit.InstrumentModel().TrimEnd(ChrW(0)))
        Assert.Equal("TEST0001", unit.SerialNumber().TrimEnd(ChrW(0)))
        Assert.Equal("A.01.02", unit.InstrumentFirmwareRevision().TrimEnd(ChrW(0)))
    End Sub

    <Fact>
    Public Sub RFPathIsSetAndReadPerSwitch()
        Dim path As Integer
        Connect()
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.RFPATH(1, 4))
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.RFPATH(2, 6))
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.GetRFPath(1, path))
        Assert.Equal(4, path)
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.GetRFPath(2, path))
        ' Each switch keeps its own path: setting switch 2 leaves switch 1 at 4.
        Assert.Equal(6, path)
    End Sub

    <Fact>
    Public Sub RFPath2SetsAndReadsBothSwitches()
        Dim sw1Path As Integer
        Dim sw2Path As Integer
        Connect()
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.RFPATH2(2, 5))
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.GetRFPath2(sw1Path, sw2Path))
        Assert.Equal(2, sw1Path)
        Assert.Equal(5, sw2Path)
    End Sub

    <Fact>
    Public Sub RelayCountGrowsOnClosingAndClears()
        Dim before As Integer
        Dim after As Integer
        Connect()
        ' Moving away from path 3 first makes the next call a real closing of that relay, which
        ' must add exactly one to its count.
        unit.RFPATH(2, 1)
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.GetRelayCount(2, 3, before))
        unit.RFPATH(2, 3)
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.GetRelayCount(2, 3, after))
        Assert.Equal(before + 1, after)

        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.ClearRelayCount(2))
        ' Clearing is per switch, and only path 3 of switch 2 is checked for zero.
        unit.GetRelayCount(2, 3, after)
        Assert.Equal(0, after)
    End Sub

    <Fact>
    Public Sub CyclingControlStateIsSetAndRead()
        Connect()
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.CyclingControlState(True))
        Assert.True(unit.GetCyclingControlState())
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.CyclingControlState(False))
        Assert.False(unit.GetCyclingControlState())
    End Sub

    <Fact>
    Public Sub AutoCyclingClosesEachRelayOnceOnlyWhileCyclingIsOn()
        Dim before(11) As Integer
        Dim after As Integer
        Connect()
        For i As Integer = 0 To 11
            ' Index i covers 2 switches by 6 paths: i = 7 gives switch 1 + 7 \ 6 = 2 and path 1 +
            ' 7 Mod 6 = 2.
            unit.GetRelayCount(1 + i \ 6, 1 + i Mod 6, before(i))
        Next

        unit.CyclingControlState(True)
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.AutoCycling())
        For i As Integer = 0 To 11
            unit.GetRelayCount(1 + i \ 6, 1 + i Mod 6, after)
            Assert.Equal(before(i) + 1, after)
        Next

        unit.CyclingControlState(False)
        ' With cycling off, AutoCycling refuses with HARDWARE_ERROR.
        Assert.Equal(AgU1816x.StatusEnum.HARDWARE_ERROR, unit.AutoCycling())
    End Sub

    <Fact>
    Public Sub ArgumentsOutOfRangeAreRefusedBeforeAnyConnection()
        Dim value As Integer
        ' Switch numbers just outside 1 to 2 are checked with no connection, and they return range
        ' statuses rather than throwing, so range checks come before the connection check.
        For Each switchNo As Integer In {0, 3}
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_NO, unit.RFPATH(switchNo, 1))
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_NO, unit.GetRFPath(switchNo, value))
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_NO, unit.GetRelayCount(switchNo, 1, value))
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_NO, unit.ClearRelayCount(switchNo))
        Next
        ' These are paths just outside 0 to 6.
        For Each pathNo As Integer In {-1, 7}
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_PATH, unit.RFPATH(1, pathNo))
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_PATH, unit.RFPATH2(pathNo, 1))
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_PATH, unit.RFPATH2(1, pathNo))
            Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_PATH, unit.GetRelayCount(1, pathNo, value))
        Next

        ' Path 0 has no relay count, yet RFPATH accepts it once connected.
        Assert.Equal(AgU1816x.StatusEnum.INVALID_SWITCH_PATH, unit.GetRelayCount(1, 0, value))
        Connect()
        Assert.Equal(AgU1816x.StatusEnum.STAT_SUCCESS, unit.RFPATH(1, 0))
    End Sub

End Class

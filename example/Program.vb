''' <summary>
''' Lists the attached units, connects to one and drives it.
''' Arguments: model, serial number, a path for switch 1, a path for switch 2.
''' </summary>
Module Program

    ''' <summary>
    ''' Arguments are read by position with no count check, and this happens before the Try. Fewer
    ''' than four arguments, or a non-numeric third or fourth one, throws an exception that the
    ''' handler below does not catch.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim unit As New AgU1816x
        Dim path1 As Integer = CInt(args(2))
        Dim path2 As Integer = CInt(args(3))
        Dim sw1Path As Integer
        Dim sw2Path As Integer
        Dim count As Integer

        ' The list is taken before Initialize, so enumeration does not need a connection.
        Console.WriteLine("Instruments: " & String.Join("; ", unit.InstrumentList()))
        Try
            unit.Initialize(args(0), args(1))
            ' Replies come back with their zero padding.
            Console.WriteLine("Model: " & unit.InstrumentModel().TrimEnd(ChrW(0)))
            Console.WriteLine("Serial number: " & unit.SerialNumber().TrimEnd(ChrW(0)))
            Console.WriteLine("Firmware revision: " & unit.InstrumentFirmwareRevision().TrimEnd(ChrW(0)))

            Report("RFPATH", unit.RFPATH(1, path1))
            Report("RFPATH2", unit.RFPATH2(path1, path2))
            ' This reads back what RFPATH and RFPATH2 set. GetRFPath2 then overwrites sw1Path, so
            ' the later print shows both switches as read together.
            Report("GetRFPath", unit.GetRFPath(1, sw1Path))
            Console.WriteLine("Switch 1 path: " & sw1Path)
            Report("GetRFPath2", unit.GetRFPath2(sw1Path, sw2Path))
            Console.WriteLine("Switch paths: " & sw1Path & "," & sw2Path)

            Report("GetRelayCount", unit.GetRelayCount(1, path1, count))
            Console.WriteLine("Relay count, switch 1 path " & path1 & ": " & count)
            ' Cycling is switched on first because AutoCycling reports a failure status while it
            ' is off.
            Report("CyclingControlState", unit.CyclingControlState(True))
            Console.WriteLine("Cycling: " & unit.GetCyclingControlState())
            Report("AutoCycling", unit.AutoCycling())
            Report("GetRelayCount", unit.GetRelayCount(1, path1, count))
            Console.WriteLine("Relay count after auto-cycling: " & count)
            Report("ClearRelayCount", unit.ClearRelayCount(1))
            Report("GetRelayCount", unit.GetRelayCount(1, path1, count))
            Console.WriteLine("Relay count after clearing: " & count)
            unit.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is printed on success; any other status is printed by its enum member name.
    ''' </summary>
    Private Sub Report(ByVal command As String, ByVal status As AgU1816x.StatusEnum)
        If status <> AgU1816x.StatusEnum.STAT_SUCCESS Then
            Console.WriteLine(command & ": " & status.ToString())
        End If
    End Sub

End Module
